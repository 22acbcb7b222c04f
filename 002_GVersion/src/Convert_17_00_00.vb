''' <summary>
''' Applies the 17.0.0 schema and data changes. Conversion_17_00_00 calls the steps in a fixed
''' order, and the SQL Server rename of the GAccount and GInvoicing databases runs before
''' UpdateGInvoicing opens the invoicing databases. Most steps read a database name from an INI file
''' under GPath, open it as a GVMDB and dispose it; the service cleanup instead opens GSAFE.MDB
''' through GVMDBDAO. Only the GInvoicing, GDTA and GGClient steps check IsUpdatable, and of those
''' only GInvoicing and GGClient store the new version.
''' </summary>
Module Convert_17_00_00
    Const VERSION As String = "17.0.0"
    ''' <summary>
    ''' Update from 16.0.3 to 17.0.0
    ''' </summary>
    Public Sub Conversion_17_00_00()
        Trace("UpdateServices")
        UpdateServices()
        Trace("Update GSDControl")
        UpdateGSDControl()
        Trace("Update GData")
        UpdateGData()
        Trace("RenameSqlDatabaseAccountInvoicing")
        RenameSqlDatabaseAccountInvoicing()
        Trace("Update GInvoicing")
        UpdateGInvoicing()
        Trace("UpdateGGExport")
        UpdateGGExport()
        Trace("Update GDTA")
        UpdateGDta()
        Trace("UpdateGGClient")
        UpdateGGClient()
    End Sub

    Private Sub UpdateServices()
        ' Removes the seven listed services from the CashDeskType profiles 2-INT and 3-AIC; other
        ' profiles keep them. A link already gone matches no row, so a rerun deletes nothing more.
        Dim vmdbDAO As New GVMDBDAO, sSQL As String
        If vmdbDAO.Init(GPath & "\DB\GSAFE.MDB", False) = True Then
            Dim SuppressedService As String() = {"SCashDeskInventory", "SCDIDataPresentation", "SCDIDataPresentationUpdate", "SCDIActionPad", "SCDIActionPadUpdate", "SCDIPreference", "SCDIPreferenceUpdate"}
            For Each sServiceCode As String In SuppressedService
                sSQL = "DELETE FROM ProfileService  WHERE Profile_CompanyCode='CashDeskType' AND Service_Code='" & sServiceCode & "' AND (Profile_Code='2-INT' OR Profile_Code='3-AIC')"
                vmdbDAO.ExecuteQuery(sSQL)
            Next
            vmdbDAO.Dispose()
        End If
    End Sub

    Private Sub UpdateGSDControl()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = String.Empty, vmdb As New GVMDB
        gconfig.Init(GPath & "\Ini\GSDControl.ini")
        If gconfig.ReadString("Database", "GSDControl", "", sDatabaseName, False) Then
            If vmdb.Init(sDatabaseName) Then
                ' Runs with no version check; on a later run the rows are already gone, so nothing
                ' more is deleted.
                vmdb.ExecuteQuery("DELETE FROM SupportedChipType WHERE ChipType=14 or ChipType=31")

                vmdb.Dispose()
            End If
        End If
    End Sub

    Private Sub UpdateGData()
        ' Adds the new columns with no version check. Not-null columns pass a value in the fourth
        ' argument ("0", or "-1" for TermPaymentForInternet), while nullable ones pass Nothing.
        ' Each result overwrites bOk, so every column is attempted.
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As New GVMDB, bOk As Boolean
        gconfig.Init(GPath & "\Ini\GData.ini")
        bOk = gconfig.ReadString("Database", "GData", "", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)
        If bOk Then
            bOk = vmdb.AddColumn("ParamTicket", "DepositRequired", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("Config", "SaleProfileWithInventory", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("ContractCustomer", "RideContract_Code", "char(5) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("ContractCustomer", "RideContract_CompanyCode", "char(5) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("ContractCustomer", "TermPaymentForInternet", "bit not null", "-1", Nothing)
            bOk = vmdb.AddColumn("Cashier", "MailAdvertExport", "byte not null", "0", Nothing)
            bOk = vmdb.AddColumn("Cashier", "MailAdvertDTA", "byte not null", "0", Nothing)
            bOk = vmdb.AddColumn("Cashier", "MailAdvertCompta", "byte not null", "0", Nothing)
            bOk = vmdb.AddColumn("Cashier", "MailAdvertRide", "byte not null", "0", Nothing)
            bOk = vmdb.AddColumn("CashDesk", "AutoReceiveInventory", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("CashDesk", "AutoSendShift", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("CashDesk", "UseFtp", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("Company", "FtpEnabled", "bit not null", "0", Nothing)
            bOk = vmdb.AddColumn("Company", "FtpHost", "varchar(128) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("Company", "FtpUser", "varchar(50) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("Company", "FtpPassword", "varchar(50) null", Nothing, Nothing)

            vmdb.Dispose() : vmdb = Nothing
        End If
    End Sub

    'This update is related to Season upate
    '3 tasks :
    '1. Rename the current Season database name to ommit the SeasonCode
    '2. Make an INI file for the new database
    '3. Perform the conversion of the database
    Private Sub RenameSqlDatabaseAccountInvoicing()
        ' Nothing is renamed unless the active season is the current one; otherwise both GAccount
        ' and GInvoicing are handled for every company code.
        If Not GB.IsSeasonCurrent Then
            WriteLog("RenameSqlBase - Do nothing because active season is not current")
            Exit Sub
        End If

        For Each comp As String In GetAllCompanyCodes()
            RenameSqlBase(comp, "GAccount")
            RenameSqlBase(comp, "GInvoicing")
        Next

    End Sub

    ''' <summary>
    ''' Renames the season-suffixed SQL Server copy of a company database to the plain name, keeping
    ''' the INI entry pointed at whichever name exists. For GAccount, company "ABC" and season "S1",
    ''' the entry GAccountABC first points at GAccountABC_S1 and is opened as a check. The database
    ''' is then renamed to GAccountABC, and the entry is pointed there.
    ''' </summary>
    Private Sub RenameSqlBase(companyCode As String, baseName As String)
        Dim sServerName As String = "", sDriverType As String = ""

        'Check Database Type Sql
        Dim gconfig As New GBasic.GConfig
        gconfig.Init(GPath & "\Ini\" & baseName & ".ini")
        gconfig.ReadString("Database", "DriverType", "ACCESS", sDriverType, False)
        gconfig.ReadString("Database", "Server", "(local)", sServerName, False)
        ' Only DriverType "SQL" with a non-blank server goes on. The fallbacks "ACCESS" and
        ' "(local)" apply when a key is missing, so a missing DriverType skips the base.
        If sDriverType <> "SQL" Or String.IsNullOrWhiteSpace(sServerName) Then
            WriteLog("RenameSqlBase - Skip <{0}> - Access database", baseName)
            Exit Sub
        End If

        Dim dbOldName As String = baseName & companyCode
        Dim dbNewName As String = baseName & companyCode & "_" & SeasonCode
        Dim dbFinalName As String = baseName & companyCode

        '1. Rename Base
        '==============
        'Set the correct dbName into the INI file
        Dim sline As New GBasic.GDsn
        ' dbOldName serves as the entry name here and in vmdb.Init below, so opening it checks
        ' that the suffixed database is reachable before any rename.
        sline.InitSQLServer(dbOldName, sServerName, dbNewName)
        sline.Save(False)

        'Open the database for necessary adjustment after the rename
        Dim vmdb As New GVMDB
        If Not vmdb.Init(dbOldName) Then
            WriteLog("RenameSqlBase - cannot Init Database <{0}> on server <{1}> : {2}", dbNewName, sServerName, GB.Error.ToString)
            Exit Sub
        End If
        vmdb.Dispose()

        'Rename Database
        Dim MySqlServer As New GBasic.GSQLServer

        ' The rename uses a separate server connection made with the GB user name and password.
        If Not MySqlServer.Connect(sServerName, GB.UserName, GB.Password) Then
            WriteLog("RenameSqlBase - Connection to server {0} failed : {1}", sServerName, GB.Error.ToString)
            Exit Sub
        End If

        ' If the suffixed database is missing, the step ends with the entry still naming it and no
        ' rename is tried.
        If Not MySqlServer.IsExistDatabase(dbNewName) Then
            WriteLog("RenameSqlBase <{0}> on server <{1}> : Database does not exist", dbNewName, sServerName)
            Exit Sub
        End If

        ' On failure the suffixed database stays in place and the entry still names it.
        If Not MySqlServer.RenameDatabase(dbNewName, dbFinalName) Then
            WriteLog("RenameSqlBase <{0}> to <{1}> on server <{2}> failed: {3}", dbNewName, dbFinalName, sServerName, GB.Error.ToString)
            Exit Sub
        End If

        WriteLog("RenameSqlBase <{0}> to <{1}> on server <{2}> : Success", dbNewName, dbFinalName, sServerName)
        ' The entry now points to the final name.
        sline.InitSQLServer(dbOldName, sServerName, dbFinalName)
        sline.Save(False)
    End Sub

    Private Sub UpdateGInvoicing()
        ' Each table's key is added only when CreateTable succeeded, so a database where the table
        ' already exists gets no second key attempt. The column additions and the version stamp
        ' run regardless.
        For Each vmdb As GVMDB In GetGInvoicingDatabases(False)
            If vmdb.IsUpdatable(VERSION) Then
                Dim sSQL As String
                sSQL = "CREATE TABLE InvoiceMail (CompanyCode char(5) not null, InvoiceCode char(32) not null, ContractCustomerCompanyCode char(5) not null, "
                sSQL &= "ContractCustomerCode Char(5) not null, InvoiceDate datetime not null, MailDate datetime not null, MailTo varchar(128) not null)"
                If vmdb.CreateTable(sSQL) Then
                    vmdb.ExecuteQuery("ALTER TABLE InvoiceMail  ADD CONSTRAINT InvoiceMail_PK PRIMARY KEY (CompanyCode,InvoiceCode,MailDate)")
                End If
                sSQL = "CREATE TABLE ShiftMakerFollowUp (ContractCustomer_CompanyCode char(5) not null, ContractCustomer_Code Char(5) not null, LastShiftDate datetime not null)"
                If vmdb.CreateTable(sSQL) Then
                    vmdb.ExecuteQuery("ALTER TABLE ShiftMakerFollowUp ADD CONSTRAINT ShiftMakerFollowUp_PK PRIMARY KEY (ContractCustomer_CompanyCode,ContractCustomer_Code)")
                End If
                vmdb.AddColumn("Config", "StoreInvoice", "bit not null", "0", Nothing)
                vmdb.AddColumn("Config", "StoreFolder", "varchar(128) null", Nothing, Nothing)
                vmdb.SetVersionNumber(VERSION)
            End If

            vmdb.Dispose()
        Next

    End Sub
    Private Sub UpdateGGExport()

        ' Adds MailAlert to Batch and creates MailConfig. Both the primary key and the foreign key
        ' to Batch(CompanyCode, Code) are tried only after the table is created, and the foreign
        ' key is tried even if the primary key fails.
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = String.Empty, vmdb As New GVMDB, bOk As Boolean
        gconfig.Init(GPath & "\Ini\GGExport.ini")
        bOk = gconfig.ReadString("Database", "GGExport", "", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)
        If bOk Then
            bOk = vmdb.AddColumn("Batch", "MailAlert", "Bit not null", "0", Nothing)
            bOk = vmdb.CreateTable("CREATE TABLE MailConfig (CompanyCode Char(5) not null, ExportCode Char(5) not null, UserCode Char(5) not null, MailUsage Byte not null)")
            If bOk Then
                bOk = vmdb.ExecuteQuery("ALTER TABLE MailConfig ADD CONSTRAINT MailConfig_PK PRIMARY KEY(CompanyCode,ExportCode,UserCode)")
                bOk = vmdb.ExecuteQuery("ALTER TABLE MailConfig ADD CONSTRAINT MailConfig_FK1 FOREIGN KEY(CompanyCode, ExportCode) REFERENCES Batch (CompanyCode,Code)")
            End If
        End If
        vmdb.Dispose()

    End Sub

    Private Sub UpdateGDta()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As New GVMDB, bOk As Boolean
        gconfig.Init(GPath & "\INI\GDTA.ini")
        bOk = gconfig.ReadString("Database", "GDTA", "GDTA", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)

        ' Drops PayOnCredit from both B2B tables and drops SupportedChipType, each attempted
        ' whatever the previous result.
        If bOk And vmdb.IsUpdatable(VERSION) Then
            bOk = vmdb.DropColumn("PartnerB2B", "PayOnCredit")
            bOk = vmdb.DropColumn("B2B_Contact", "PayOnCredit")
            bOk = vmdb.ExecuteQuery("DROP TABLE SupportedChipType")
        End If
        vmdb.Dispose()
    End Sub

    Private Sub UpdateGGClient()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As GVMDB, bOk As Boolean
        ' Handles the GGClient and GGClientLocal entries in turn. The first one that cannot be
        ' read or opened ends the loop, so the second is skipped when the first fails.
        Dim base(2) As String
        base(1) = "GGClient"
        base(2) = "GGClientLocal"

        gconfig.Init(GLocalPath & "\LocalIni\GGClient.ini")
        For i As Short = 1 To 2
            vmdb = New GVMDB

            bOk = gconfig.ReadString("LocalDatabase", base(i), "", sDatabaseName, False)
            If bOk Then bOk = vmdb.Init(sDatabaseName)
            If Not bOk Then Exit For
            If vmdb.IsUpdatable(VERSION) Then
                ' MandatoryFields starts at "1", and IsQuote starts at "0" on each of the four
                ' order tables.
                bOk = vmdb.AddColumn("Config", "MandatoryFields", "int not null", "1", Nothing)
                bOk = vmdb.AddColumn("Config", "QuoteInvoiceTitle", "varchar(32) null", Nothing, Nothing)
                bOk = vmdb.AddColumn("CurrentOrder", "IsQuote", "bit not null", "0", Nothing)
                bOk = vmdb.AddColumn("EditOrder", "IsQuote", "bit not null", "0", Nothing)
                bOk = vmdb.AddColumn("CancelOrder", "IsQuote", "bit not null", "0", Nothing)
                bOk = vmdb.AddColumn("ArchiveOrder", "IsQuote", "bit not null", "0", Nothing)
                bOk = vmdb.SetVersionNumber(VERSION)
            End If
            vmdb.Dispose()
        Next
    End Sub

End Module
