' Applies the 11.1.0 changes to several databases and to the local install, one step after
' another. Each Update step makes its own GVMDB from a connection string read from an ini file,
' changes the schema or data, and disposes it. Most statement results go into bRes and are then
' overwritten, so one failing statement does not stop the ones after it. IsUpdatable(VERSION)
' gates the GGClient and GStock changes, and UpdateGStock also records the version with
' SetVersionNumber. Service registration goes through AddNewServiceCompanyAndUser.
Imports GBasic
Imports GUI


Module Convert_11_01_00

    ''' <summary>
    ''' Compared by IsUpdatable and written by SetVersionNumber, so the GGClient and GStock steps
    ''' key on this exact string.
    ''' </summary>
    Private Const VERSION As String = "11.1.0"

    ''' <summary>
    ''' Runs GData first, then services, GGClient, GStock and GDevice; each Trace call names the
    ''' step just before it runs.
    ''' </summary>
    Public Sub Conversion_11_01_00()

        Trace("UpdateGData")
        UpdateGData()

        Trace("AddNewServices")
        AddNewServices()

        Trace("UpdateGGClient")
        UpdateGGClient()

        Trace("UpdateGStock")
        UpdateGStock()

        Trace("UpdateGDevice")
        UpdateGDevice()

        CopyModel("INI", "GReportClient.INI")

        ' Any exception here is swallowed, so the conversion ends normally even if the folder
        ' cannot be made; CreateDirectory does nothing when the folder already exists.
        Try
            System.IO.Directory.CreateDirectory(GBasicCS.GG7.GetServicePackFolder())

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' EMIPNone is the first member, so its value is 0; the MoreInfo insert concatenates it as the
    ''' ProcessType value, where it appears as 0.
    ''' </summary>
    Private Enum EMoreInfoProcess
        EMIPNone
    End Enum

    ''' <summary>
    ''' Registers eight services with fixed codes and numbers; only the two SiteProfile services
    ''' pass EANSCompanyDefault, and all the others pass EANSNone.
    ''' </summary>
    Private Sub AddNewServices()

        AddNewServiceCompanyAndUser("SGDSiteProfile", "80000000000000002000000000000000", 267, ECashDeskType.ECDTCS, True, EAddNewService.EANSCompanyDefault, "")
        AddNewServiceCompanyAndUser("SGDSiteProfileUpd", "80000000000000002000000000000001", 0, ECashDeskType.ECDTLiner, True, EAddNewService.EANSCompanyDefault, "")
        AddNewServiceCompanyAndUser("SEPLoyaltyMilesCard", "01000000000000000000000000000264", 266, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SCRMManualMilesManagement", "00100000000000000000000000001000", 268, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SCRMMMUpdate", "00100000000000000000000000001001", 0, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SCRMMMReset", "00100000000000000000000000001002", 269, ECashDeskType.ECDTPAD, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SSTKQuota", "00001000000000000000000000000800", 270, ECashDeskType.ECDTFBOCP, True, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SSTKQuotaUpdate", "00001000000000000000000000000810", 271, ECashDeskType.ECDTLiner, True, EAddNewService.EANSNone, "")

    End Sub

    ''' <summary>
    ''' Uses the connection string from GData.ini and runs only when both the read and Init succeed.
    ''' It then adds a MoreInfo row for the first company, makes sure group type CNTGT is exclusive,
    ''' creates the SiteProfile tables and links CashDesk to them.
    ''' </summary>
    Private Sub UpdateGData()

        Dim oGConfig As GConfig
        Dim bRes As Boolean
        Dim sConnect As String = ""
        Dim oGVMDB As GVMDB
        oGVMDB = New GVMDB
        Dim sSQLQuery As String
        Dim rs As GMDBResultSet
        Dim iCount As Integer = 0

        oGConfig = New GConfig
        oGConfig.Init(GPath & "\Ini\GData.ini")

        bRes = oGConfig.ReadString("Database", "GData", "", sConnect)

        If bRes Then
            bRes = oGVMDB.Init(sConnect)
        End If

        If bRes Then
            Dim bvCompanyCode As GBasic.GBString = New GBasic.GBString
            rs = Nothing

            sSQLQuery = "SELECT Code FROM Company"
            bRes = oGVMDB.ExecuteQueryWithResult(sSQLQuery, rs, iCount)

            ' Only the first row's Code is read; if the query fails or returns no rows,
            ' bvCompanyCode stays as newly constructed and that value is inserted.
            If bRes AndAlso rs IsNot Nothing AndAlso iCount > 0 Then
                bvCompanyCode.SQLToVB(rs.rdoColumns("Code").Value)
            End If
            Dim oGVMDBDAO As New GVMDBDAO
            Dim oConfig As New GConfig
            Dim Language As String = String.Empty

            oConfig.Init(GPath & "\INI\GBasic.ini")
            ' "French" is passed as the default, used when the Language key is absent.
            oConfig.ReadString("Database", "Language", "French", Language)

            ' Opened only so GetMessage can read the label text (52, 33) in the configured
            ' language; it is disposed right after the insert.
            oGVMDBDAO.Init(G7Path & "\Message\GMGData.mdb")


            ' The value list must follow this column order: first company's code, "LMCRD",
            ' MinLength 0, MaxLength 128, Type 2, FreeEdit and MultiLine false, ProcessType 0,
            ' InfoSys and Visible true, two timestamps from Now, and the label from the message
            ' file.
            sSQLQuery = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,MinLength,MaxLength,Format,Type,FreeEdit,"
            sSQLQuery &= " MultiLine,ProcessType,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate,"
            sSQLQuery &= " InfoList_CompanyCode,ExternalRef,Label,MinValue,MaxValue,RegExp)"
            sSQLQuery &= " VALUES (" & bvCompanyCode.VBtoSQL
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("LMCRD")
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & 0
            sSQLQuery &= "," & 128
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & 2
            ' Booleans and dates are rendered through oGVMDB.BaseType so the literals suit the
            ' engine behind the connection.
            sSQLQuery &= "," & (New GBasic.GBBoolean(False).VBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & (New GBasic.GBBoolean(False).VBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & EMoreInfoProcess.EMIPNone
            sSQLQuery &= "," & (New GBasic.GBBoolean(True).VBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & (New GBasic.GBBoolean(True).VBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & (New GBasic.GBDate(Now).DateTimeVBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & (New GBasic.GBDate(Now).DateTimeVBtoSQL(oGVMDB.BaseType))
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL(GetMessage(oGVMDBDAO, 52, 33, Language))
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= "," & GBasic.GBString.VBtoSQL("")
            sSQLQuery &= ")"
            bRes = oGVMDB.ExecuteQuery(sSQLQuery)

            oGVMDBDAO.Dispose()

            ' The insert and update pair acts as an upsert: if the insert fails, the update still
            ' leaves CNTGT with Exclusive set to True.
            sSQLQuery = "INSERT INTO GroupType (Code,Label,Exclusive) VALUES  ('CNTGT','Contingent',True)"
            bRes = oGVMDB.ExecuteQuery(sSQLQuery)
            If Not bRes Then
                sSQLQuery = "UPDATE GroupType SET Exclusive=True WHERE Code ='CNTGT'"
                bRes = oGVMDB.ExecuteQuery(sSQLQuery)
            End If

            ' The primary key is added only when CreateTable reports success, so a failed create
            ' does not lead to key changes on whatever table is there.
            sSQLQuery = "CREATE TABLE SiteProfile( Code CHAR(5) NOT NULL, Label VARCHAR(128) NOT NULL, CRMPhotoPath VARCHAR(128) NULL, SharedDataPath VARCHAR(128) NULL)"
            bRes = oGVMDB.CreateTable(sSQLQuery)

            If bRes Then
                sSQLQuery = "ALTER TABLE SiteProfile ADD CONSTRAINT SiteProfile_PK PRIMARY KEY (Code)"
                bRes = oGVMDB.ExecuteQuery(sSQLQuery)
            End If

            ' The vbTab pieces only separate column names from their types inside the DDL.
            sSQLQuery = "CREATE TABLE SiteProfileItem( SiteProfileCode CHAR(5) NOT NULL, ItemType" & vbTab & "  int not null, Enabled" & vbTab & "  bit not null, DatabaseType int not null, ServerName varchar(128))"
            bRes = oGVMDB.CreateTable(sSQLQuery)

            ' The foreign key needs SiteProfile and its primary key, which is why SiteProfile is
            ' created first.
            If bRes Then
                sSQLQuery = "ALTER TABLE SiteProfileItem ADD CONSTRAINT SiteProfileItem_PK PRIMARY KEY (SiteProfileCode,ItemType)"
                bRes = oGVMDB.ExecuteQuery(sSQLQuery)
                sSQLQuery = "ALTER TABLE SiteProfileItem ADD CONSTRAINT SiteProfileItem1_FK FOREIGN KEY (SiteProfileCode) REFERENCES SiteProfile(Code)"
                bRes = oGVMDB.ExecuteQuery(sSQLQuery)
            End If

            ' Both new CashDesk columns are nullable, so existing rows need no value.
            bRes = oGVMDB.AddColumn("CashDesk", "NetworkPath", "varchar(128) null")

            bRes = oGVMDB.AddColumn("CashDesk", "SiteProfileCode", "char(5) null")


            ' The constraint is dropped and then re-added under the same name, now on LockKey
            ' alone; the drop must come first or the add would clash with the existing name.
            sSQLQuery = "ALTER TABLE CashDesk DROP CONSTRAINT CashDesk_UK"
            bRes = oGVMDB.ExecuteQuery(sSQLQuery)

            sSQLQuery = "ALTER TABLE CashDesk ADD CONSTRAINT CashDesk_UK UNIQUE ( LockKey)"
            bRes = oGVMDB.ExecuteQuery(sSQLQuery)

            ' Depends on the SiteProfileCode column added above and on SiteProfile_PK.
            sSQLQuery = "ALTER TABLE CashDesk ADD CONSTRAINT CashDesk4_FK FOREIGN KEY (SiteProfileCode) REFERENCES SiteProfile (Code)"
            bRes = oGVMDB.ExecuteQuery(sSQLQuery)

            oGVMDB.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Applies the same change to the two GGClient databases named in GGClient.ini.
    ''' </summary>
    Private Sub UpdateGGClient()

        Dim oGConfig As GConfig
        Dim bRes As Boolean
        Dim sConnect As String = ""

        Dim iSite As Integer
        ' Index 0 is unused; the loop reads entries 1 and 2.
        Dim aDatabases(2) As String
        aDatabases(1) = "GGClient"
        aDatabases(2) = "GGClientLocal"

        Dim oGVMDB As GVMDB

        oGConfig = New GConfig
        oGConfig.Init(GLocalPath & "\LocalIni\GGClient.ini")

        For iSite = 1 To 2
            oGVMDB = New GVMDB

            bRes = oGConfig.ReadString("LocalDatabase", aDatabases(iSite), "", sConnect)

            If bRes Then
                bRes = oGVMDB.Init(sConnect)
            End If

            ' A missing entry or a failed Init ends the loop, so a failure on GGClient also skips
            ' GGClientLocal.
            If Not bRes Then
                Exit For
            End If

            If oGVMDB.IsUpdatable(VERSION) Then
                ' The fourth argument gives existing rows a value for the new not-null column,
                ' here the SQL form of a default GBDate.
                bRes = oGVMDB.AddColumn("MileHisto", "OperationDate", "datetime not null", (New GBasic.GBDate).DateTimeVBtoSQL(oGVMDB.BaseType))

                bRes = oGVMDB.ExtendColumn("Report", "Label", "varchar(64) not null")
                bRes = oGVMDB.ExtendColumn("Limit", "Label", "varchar(64) not null")
                bRes = oGVMDB.ExtendColumn("Family", "Label", "varchar(64) null")
            End If

            ' Disposed on each pass; the next pass builds a fresh GVMDB for the other database.
            oGVMDB.Dispose()
            oGVMDB = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Creates the Contingent and Capacity tables in the GStock database, then records 11.1.0.
    ''' </summary>
    Private Sub UpdateGStock()
        Dim oGConfig As GConfig
        Dim bRes As Boolean
        Dim sSQLQuery As String
        Dim sConnect As String = ""
        Dim oGVMDB As GVMDB
        oGVMDB = New GVMDB
        oGConfig = New GConfig

        oGConfig.Init(GPath & "\Ini\GStock.ini")

        ' Unlike GData, the default here is "GStock", used when the key is absent.
        bRes = oGConfig.ReadString("Database", "GStock", "GStock", sConnect)

        If bRes Then
            bRes = oGVMDB.Init(sConnect)
        End If

        If bRes AndAlso oGVMDB.IsUpdatable(VERSION) Then

            sSQLQuery = "CREATE TABLE Contingent (CompanyCode char(5) not null,Code char(5) not null,"
            sSQLQuery &= "Label varchar(32) not null,PriceCategoryCompanyCode char(5) null,PriceCategoryCode char(5)null,"
            sSQLQuery &= "B2BCompanyCode char(5) null,B2BCode char(5) null,GroupCompanyCode char(5) null,"
            sSQLQuery &= "GroupCode char(5) null,GroupType char(5) null,CalendarCompanyCode char(5) null,"
            sSQLQuery &= "CalendarCode char(5) null,CalendarType byte null,PeriodTypeCode char(5) null,"
            sSQLQuery &= "Quantity int not null) "
            bRes = oGVMDB.CreateTable(sSQLQuery)

            If bRes Then

                ' The key and the select grant are applied only when the table was just created.
                bRes = oGVMDB.ExecuteQuery("ALTER TABLE Contingent ADD CONSTRAINT Contingent_PK PRIMARY KEY (CompanyCode,Code)")
                bRes = oGVMDB.GrantSelectGUserOnTable("Contingent")
            End If

            ' Capacity refers to Contingent's key, so it must be created after Contingent.
            sSQLQuery = "CREATE TABLE Capacity (CompanyCode char(5) not null,InternalRef float not null,"
            sSQLQuery &= "ContingentCompanyCode char(5) not null,ContingentCode char(5) not null,FlowDate datetime not null,"
            sSQLQuery &= "Quantity int not null,InsertUserCode char(5) null,InsertCashDeskCompanyCode char(5) null,"
            sSQLQuery &= "InsertCashDeskCode char(2) null,InsertCashDeskModelCompanyCode char(5) null,"
            sSQLQuery &= "InsertCashDeskModelCode char(5) null,InsertCompanyCode char(5) null,InsertDate datetime not null) "

            bRes = oGVMDB.CreateTable(sSQLQuery)

            If bRes Then
                bRes = oGVMDB.ExecuteQuery("ALTER TABLE Capacity ADD CONSTRAINT Capacity_PK PRIMARY KEY (CompanyCode,internalRef)")
                bRes = oGVMDB.ExecuteQuery("ALTER TABLE Capacity ADD CONSTRAINT Capacity1_FK FOREIGN KEY (ContingentCompanyCode,ContingentCode) REFERENCES Contingent(CompanyCode,Code)")
                bRes = oGVMDB.GrantSelectGUserOnTable("Capacity")

            End If

            ' Runs whether or not the tables were created, so after this the IsUpdatable check
            ' will not run these steps again.
            bRes = oGVMDB.SetVersionNumber(VERSION)

        End If

        oGVMDB.Dispose()

    End Sub

    ''' <summary>
    ''' Drops ReaderType from the GDevice database; the ReadString result is ignored, and only a
    ''' successful Init leads to the drop and Dispose.
    ''' </summary>
    Private Sub UpdateGDevice()

        Dim oGConfig As GConfig
        Dim sConnect As String = ""
        Dim oGVMDB As GVMDB
        oGVMDB = New GVMDB
        oGConfig = New GConfig

        oGConfig.Init(GLocalPath & "\LocalIni\GDevice.ini")

        oGConfig.ReadString("Database", "GDevice", "GDevice", sConnect)
        If oGVMDB.Init(sConnect) Then
            oGVMDB.ExecuteQuery("DROP TABLE ReaderType")
            oGVMDB.Dispose()
        End If

    End Sub

End Module
