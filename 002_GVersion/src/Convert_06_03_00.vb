' Upgrades the application's databases and files to version 6.3.0, with Conversion_06_03_00 as the
' entry point that runs six steps in a fixed order and traces each step's name before it runs.
' Paths start from the shared gpath and GLocalPath values. Database locations are either fixed
' .mdb paths or connection strings read from ini files. Each step opens its own GVMDB or GVMDBDAO
' helper, runs schema and data statements through it, and disposes it. Most statements run
' whatever happened to the ones before them, but the column round trips and the HS2LastID move
' depend on earlier steps succeeding.
Imports GVersion.MainGVersion

Module Convert_06_03_00

    ''' <summary>
    ''' Target version passed to IsUpdatable and SetVersionNumber, which UpdateGGClient alone uses.
    ''' </summary>
    Const VERSION As String = "6.3.0"

    ''' <summary>
    ''' MoveHS2LastID runs last, after UpdateGSDControl has already altered the GSDControl database
    ''' that it reads from.
    ''' </summary>
    Public Sub Conversion_06_03_00()
        Trace("UpdateGdata")
        UpdateGData()
        Trace("InstallGIEI")
        InstallGIEI()
        Trace("UpdateGSDControl")
        UpdateGSDControl()
        Trace("UpdateGGClient")
        UpdateGGClient()
        Trace("UpdateGGImport")
        UpdateGGImport()
        Trace("MoveHS2LastID")
        MoveHS2LastID()
    End Sub

    ''' <summary>
    ''' Moves the HS2LastID table from the GSDControl database into the GSharedData database. It
    ''' creates the table and key in the target, copies each source row with an INSERT, and then
    ''' drops the source table.
    ''' </summary>
    Private Sub MoveHS2LastID()
        Dim sVersionNumber As String
        Dim sQuery As String
        Dim lRows As Integer
        Dim rs As GBasic.GMDBResultSet
        Dim bRet As Boolean
        Dim sDB As String
        Dim GV1 As GVersion.GVMDB
        Dim GV2 As GVersion.GVMDB

        GV1 = New GVersion.GVMDB
        GV2 = New GVersion.GVMDB

        sVersionNumber = ""
        rs = Nothing

        Dim GCfg1 As New GBasic.GConfig

        ' Database initialization
        GCfg1.Init(gpath & "\Ini\GSDControl.ini")
        bRet = GCfg1.ReadString("Database", "GSDControl", "", sDB, False)
        If bRet Then
            bRet = GV1.Init(sDB)
        End If
        If bRet Then
            bRet = GV1.GetVersionNumber(sVersionNumber)
        End If

        ' When the source database cannot be opened or read, the method returns before GV2 or the
        ' target is touched.
        If Not bRet Then
            GV1.Dispose()
            Return
        End If

        ' Database initialization
        GCfg1.Init(gpath & "\Ini\GSharedData.ini")
        bRet = GCfg1.ReadString("Database", "GSharedData", "", sDB, False)
        If bRet Then
            bRet = GV2.Init(sDB)
        End If
        If bRet Then
            bRet = GV2.GetVersionNumber(sVersionNumber)
        End If

        If Not bRet Then
            GV1.Dispose()
            GV2.Dispose()
            Return
        End If

        sQuery = "CREATE TABLE HS2LastID ("
        sQuery = sQuery & " CompanyCode CHAR(5) NOT NULL,"
        sQuery = sQuery & " CashdeskCode CHAR(2) NOT NULL,"
        sQuery = sQuery & " LastDate DATE NOT NULL,"
        sQuery = sQuery & " LastID LONG NOT NULL)"

        ' The CREATE and ALTER results are overwritten by the SELECT below, so the copy still runs
        ' when the table already exists in the target.
        bRet = GV2.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE HS2LastID ADD "
        sQuery = sQuery & " CONSTRAINT HS2LastID_PK PRIMARY KEY (CompanyCode, CashdeskCode, LastDate)"

        bRet = GV2.ExecuteQuery(sQuery)

        sQuery = "SELECT * FROM HS2LastID"
        bRet = GV1.ExecuteQueryWithResult(sQuery, rs, lRows)

        ' With zero rows the loop is skipped, and the drop below still runs as long as the SELECT
        ' itself succeeded.
        If bRet And lRows > 0 Then

            rs.MoveFirst()

            While Not rs.EOF

                sQuery = "INSERT INTO HS2LastID (CompanyCode, CashdeskCode, LastDate, LastID) VALUES ("

                ' Text keys are trimmed and their single quotes doubled. For example, a
                ' CompanyCode of "O'Br  " becomes 'O''Br' in the statement.
                sQuery = sQuery & "'" & Replace(Trim(rs.rdoColumns("CompanyCode").Value), "'", "''") & "',"
                sQuery = sQuery & "'" & Replace(Trim(rs.rdoColumns("CashdeskCode").Value), "'", "''") & "',"
                ' LastDate is quoted in the default string form of its value, and LastID is
                ' written unquoted as a number.
                sQuery = sQuery & "'" & rs.rdoColumns("LastDate").Value & "' ,"
                sQuery = sQuery & rs.rdoColumns("LastID").Value & ")"

                bRet = GV2.ExecuteQuery(sQuery)

                ' A failed insert leaves bRet False, which ends the loop and keeps the source
                ' table from being dropped.
                If Not bRet Then Exit While

                rs.MoveNext()

            End While

        End If

        If rs IsNot Nothing Then rs.Close()

        ' bRet here holds the result of the last insert, or of the SELECT when there were no rows
        ' or the SELECT failed.
        If bRet Then
            sQuery = "DROP TABLE HS2LastID"
            bRet = GV1.ExecuteQuery(sQuery)
        End If

        GV1.Dispose()
        GV2.Dispose()

    End Sub

    ''' <summary>
    ''' Adds a non-null Reported bit column to ColImp in GGImport.mdb, then sets any NULL Reported
    ''' to FALSE. The AddColumn result is overwritten, so the UPDATE runs even when the column was
    ''' not added.
    ''' </summary>
    Private Sub UpdateGGImport()
        Dim bRet As Boolean = True
        Dim sQuery As String
        Dim GV As New GVersion.GVMDBDAO
        bRet = GV.Init(gpath & "\DB\GGImport.mdb")
        If bRet Then
            bRet = GV.AddColumn("ColImp", "Reported", "bit not null")
            sQuery = "UPDATE ColImp SET Reported=FALSE WHERE Reported IS NULL"
            bRet = GV.ExecuteQuery(sQuery)
        End If
        GV.Dispose()

    End Sub

    ''' <summary>
    ''' Updates GDATA.MDB. It adds columns, creates CompanyLabel with its key and a foreign key to
    ''' Company, rebuilds TicketLabel.Label, inserts a RELOA group type labelled in the configured
    ''' language, and adds three ParamTicket columns.
    ''' </summary>
    Private Sub UpdateGData()

        Dim sQuery, sLanguage As String
        Dim bRet As Boolean
        Dim GCfg As New GBasic.GConfig
        Dim GV As GVersion.GVMDBDAO

        sLanguage = ""

        GCfg.Init(gpath & "\Ini\GBasic.ini")
        ' Language defaults to French when GBasic.ini has no entry. In this method the value only
        ' picks the RELOA label.
        bRet = GCfg.ReadString("Database", "Language", "French", sLanguage, False)

        GV = New GVersion.GVMDBDAO
        bRet = GV.Init(gpath & "\DB\GDATA.MDB")

        ' If the database cannot be opened, nothing is changed.
        If Not bRet Then Return

        ' Outside the TicketLabel round trip below, every ExecuteQuery and AddColumn result here is
        ' overwritten. A failing step does not stop the ones after it.
        bRet = GV.AddColumn("TCurrency", "CodeIso", "CHAR(3) NULL")
        bRet = GV.AddColumn("TicketLabel", "ProductLabel", "VARCHAR(64) NULL")

        sQuery = "CREATE TABLE CompanyLabel ("
        sQuery = sQuery & " CompanyCode CHAR(5) NOT NULL,"
        sQuery = sQuery & " Language SMALLINT NOT NULL,"
        sQuery = sQuery & " Label VARCHAR(64) NOT NULL)"

        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE CompanyLabel ADD CONSTRAINT CompanyLabel_PK PRIMARY KEY (CompanyCode,Language)"

        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE CompanyLabel ADD CONSTRAINT CompanyLabel1_FK FOREIGN KEY (CompanyCode) REFERENCES Company(Code)"

        bRet = GV.ExecuteQuery(sQuery)


        ' Inside TicketLabel, Label => ProductLabel

        sQuery = "UPDATE TicketLabel SET ProductLabel = Label"
        ' The order matters. Label must be copied into ProductLabel before it is dropped, or its
        ' values are lost, so each later step of this round trip runs only when the one before it
        ' succeeded. The net effect keeps the Label values, moves the column to the end, and leaves
        ' ProductLabel set to ''.
        bRet = GV.ExecuteQuery(sQuery)

        If bRet Then bRet = GV.DropColumn("TicketLabel", "Label")

        If bRet Then bRet = GV.AddColumn("TicketLabel", "Label", "VARCHAR(64) NULL")

        ' And Label in GroupType + Reloading

        sQuery = "UPDATE TicketLabel SET Label = ProductLabel"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)

        sQuery = "UPDATE TicketLabel SET ProductLabel = ''"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)

        sQuery = "INSERT INTO GroupType (Code,Label,Exclusive) VALUES"
        ' LCase makes the match case-insensitive, so "English" and "ENGLISH" both give
        ' 'Reloading'. Any other value, including the French default, gives 'Rechargement'.
        Select Case LCase(sLanguage)
            Case "spanish" : sQuery = sQuery & " ('RELOA','Recarga',False)"
            Case "english" : sQuery = sQuery & " ('RELOA','Reloading',False)"
            Case Else : sQuery = sQuery & " ('RELOA','Rechargement',False)"
        End Select
        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE ParamTicket ADD COLUMN ReloadGroupTicket_Code CHAR(5) NULL"
        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE ParamTicket ADD COLUMN PermissionType BYTE NULL"
        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE ParamTicket ADD COLUMN PermissionNumberOfUnits LONG NULL"
        bRet = GV.ExecuteQuery(sQuery)

        GV.Dispose()

    End Sub


    Private Sub InstallGIEI()  ' Add ini and  db file
        ' Copy the database model
        CopyModel("DB", "GIEI.mdb")

        ' Copy the model configuration file
        CopyModel("INI", "GIEI.ini")
    End Sub

    ''' <summary>
    ''' Extends the GSDControl database named in GSDControl.ini. It creates ACSkiSupportedChipType
    ''' with its key and a foreign key to ACSkiDomain, rebuilds HS2TransmitServerPort, adds
    ''' HS2IssuerID and HS2ReceiverID set to 1, and drops HS2CancelAuto.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim bRet As Boolean
        Dim sVersionNumber, sChipIdDatatype, sQuery, sDB As String
        Dim GV As GVersion.GVMDB
        Dim GCfg1 As New GBasic.GConfig

        sVersionNumber = ""
        sDB = ""

        ' Database initialization
        GCfg1.Init(gpath & "\Ini\GSDControl.ini")
        bRet = GCfg1.ReadString("Database", "GSDControl", "", sDB, False)
        GV = New GVersion.GVMDB
        If bRet Then
            bRet = GV.Init(sDB)
        End If
        If bRet Then
            bRet = GV.GetVersionNumber(sVersionNumber)
        End If

        If Not bRet Then
            GV.Dispose()
            Return
        End If

        ' The type of ChipId depends on the driver: a Jet database gets byte, and any other driver
        ' gets tinyint.
        Select Case GV.BaseType
            Case GBasic.GDeclaration.EDBDriverType.EDBJet
                sChipIdDatatype = "byte"
            Case Else
                sChipIdDatatype = "tinyint"
        End Select

        sQuery = "CREATE TABLE ACSkiSupportedChipType (SDDomain smallint not null,"
        sQuery = sQuery & " ChipId " & sChipIdDatatype & " not null, ChipName VarChar(50) NOT NULL )"

        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE ACSkiSupportedChipType ADD CONSTRAINT ACSkiSupportedChipType_PK PRIMARY KEY (SDDomain, ChipId)"

        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE ACSkiSupportedChipType ADD CONSTRAINT ACSkiSupportedChipType1_FK FOREIGN KEY (SDDomain) REFERENCES ACSkiDomain (SDDomainCode)"

        bRet = GV.ExecuteQuery(sQuery)

        ' This round trip through HS2TransmitServerPort2 recreates the port column at the end of
        ' the table and keeps its values. Each copy must run before its drop, so each step after
        ' the first copy runs only when the one before it succeeded.
        sQuery = "ALTER TABLE HS2Config ADD COLUMN HS2TransmitServerPort2 INT NULL"
        bRet = GV.ExecuteQuery(sQuery)
        sQuery = "UPDATE HS2Config SET HS2TransmitServerPort2 = HS2TransmitServerPort"
        bRet = GV.ExecuteQuery(sQuery)
        sQuery = "ALTER TABLE HS2Config DROP COLUMN HS2TransmitServerPort"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)
        sQuery = "ALTER TABLE HS2Config ADD COLUMN HS2TransmitServerPort INT NULL"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)
        sQuery = "UPDATE HS2Config SET HS2TransmitServerPort = HS2TransmitServerPort2"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)
        sQuery = "ALTER TABLE HS2Config DROP COLUMN HS2TransmitServerPort2"
        If bRet Then bRet = GV.ExecuteQuery(sQuery)

        ' Both new columns are declared NOT NULL and then set to 1 in every existing row. Each
        ' statement's result is overwritten by the next.
        sQuery = "ALTER TABLE HS2Config ADD COLUMN HS2IssuerID SMALLINT NOT NULL, HS2ReceiverID SMALLINT NOT NULL"
        bRet = GV.ExecuteQuery(sQuery)
        sQuery = "UPDATE HS2Config SET HS2IssuerID=1, HS2ReceiverID=1"
        bRet = GV.ExecuteQuery(sQuery)

        sQuery = "ALTER TABLE HS2Config DROP COLUMN HS2CancelAuto"
        bRet = GV.ExecuteQuery(sQuery)

        GV.Dispose()

    End Sub

    ''' <summary>
    ''' Adds the OrderCompanyCode and OrderCode columns to ClientSaleOperation in the two client
    ''' databases named in GGClient.ini, local first, and stamps each database with 6.3.0.
    ''' </summary>
    Private Sub UpdateGGClient()
        Dim bRet As Boolean
        Dim sDB As String
        Dim GV As GVersion.GVMDB
        Dim GCfg As GBasic.GConfig = New GBasic.GConfig
        Dim iCount As Short
        Dim asDB() As String

        sDB = ""
        ' ReDim asDB(2) gives indexes 0 to 2, and the loop uses only 1 and 2.
        ReDim asDB(2)
        asDB(1) = "GGClientLocal"
        asDB(2) = "GGClient"


        GCfg.Init(GLocalPath & "\LocalIni\GGClient.ini")

        For iCount = 1 To 2

            GV = New GVersion.GVMDB
            bRet = GCfg.ReadString("LocalDatabase", asDB(iCount), "", sDB, False)

            If bRet Then
                bRet = GV.Init(sDB)
            End If

            ' A missing ini entry or a failed Init ends the loop. A failure on GGClientLocal
            ' therefore leaves GGClient unchanged as well.
            If Not bRet Then Exit For

            ' The columns and the version stamp are applied only when IsUpdatable accepts 6.3.0. A
            ' failed AddColumn does not stop SetVersionNumber.
            If GV.IsUpdatable(VERSION) Then
                bRet = GV.AddColumn("ClientSaleOperation", "OrderCompanyCode", "char(5) null")
                bRet = GV.AddColumn("ClientSaleOperation", "OrderCode", "char(14) null")
                bRet = GV.SetVersionNumber(VERSION)
            End If

            GV.Dispose()

        Next

    End Sub

End Module
