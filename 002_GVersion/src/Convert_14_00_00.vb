''' <summary>
''' Brings databases up to level 14.0.0. Conversion_14_00_00 registers one service and then updates
''' GAccount, the local GGClient databases, GInvoicing, GDTA, GSDControl, GACDTA and GICSector, in
''' that order. A recurring change widens Voucher columns to varchar(64) through ExtendColumn. The
''' GAccount, GGClient, GInvoicing and GDTA updaters check IsUpdatable(VERSION) and stamp the
''' version. Of those, GGClient, GInvoicing and GDTA chain their steps through bRes, so a failure
''' skips the remaining steps and the stamp; GAccount stamps regardless. GSDControl, GACDTA and
''' GICSector apply their changes with no version check.
''' </summary>
Module Convert_14_00_00
    Private Const VERSION = "14.0.0"

    Public Sub Conversion_14_00_00()
        Trace("AddNewServices")
        AddNewServices()
        Trace("UpdateGAccount")
        UpdateGAccount()
        Trace("UpdateGGClient")
        UpdateGGClient()
        Trace("Update GInvoicing")
        UpdateGInvoicing()
        Trace("Update GDTA")
        UpdateGDTA()
        Trace("Update GSDControl")
        UpdateGSDControl()
        Trace("Update GACDTA")
        UpdateGACDTA()
        Trace("Update GICSector")
        UpdateGICSector()
    End Sub

    ''' <summary>
    ''' Registers one service with the EANSCompanyDefault option.
    ''' </summary>
    Private Sub AddNewServices()

        AddNewServiceCompanyAndUser("SSUnblock", "40000000000000000000040000000001", 277, GDeclaration.ECashDeskType.CDTLevel2R3, True, GDeclaration.EAddNewService.EANSCompanyDefault, "")

    End Sub

    ''' <summary>
    ''' The name defaults to "GICSector". There is no version check, and each step's result
    ''' overwrites bRes, so every statement is attempted whatever the previous one returned. Dispose
    ''' happens only after a successful Init.
    ''' </summary>
    Private Sub UpdateGICSector()
        Dim bRes As Boolean
        Dim oConfig As New GBasic.GConfig
        Dim DBName As String = ""
        Dim GICSector As New GVMDB

        oConfig.Init(GPath & "\INI\GICSector.ini")
        bRes = oConfig.ReadString("Database", "GICSector", "GICSector", DBName)

        If bRes Then bRes = GICSector.Init(DBName)

        If bRes Then
            ' The key (CompanyCode, Code, ItemType) lets the same code exist once per item type
            ' within a company.
            bRes = GICSector.CreateTable("CREATE TABLE GenericItem (CompanyCode Char(5) not null, Code varchar(32) not null, ItemType varchar(32) not null)")

            bRes = GICSector.ExecuteQuery("ALTER TABLE GenericItem ADD CONSTRAINT GenericItem_PK PRIMARY KEY (CompanyCode, Code, ItemType)")

            bRes = GICSector.ExecuteQuery("DROP TABLE AdvPriceGroup")
            bRes = GICSector.ExecuteQuery("DROP TABLE PriceGroup")

            bRes = GICSector.AddColumn("Config", "IgnoreMinValues", "bit not null", "0")
            GICSector.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Handles every database from GetGAccountDatabases(True). The version is stamped without
    ''' looking at the ExtendColumn results, and each database is disposed whether or not it was
    ''' updatable.
    ''' </summary>
    Private Sub UpdateGAccount()
        For Each gDatabase As GVMDB In GetGAccountDatabases(True)
            If gDatabase.IsUpdatable(VERSION) Then
                gDatabase.ExtendColumn("PaymentOperation", "Voucher", "varchar(64) null")
                gDatabase.ExtendColumn("SaleOperation", "Voucher", "varchar(64) null")
                gDatabase.ExtendColumn("OrderOperation", "Voucher", "varchar(64) null")

                gDatabase.SetVersionNumber(VERSION)
            End If
            gDatabase.Dispose()
        Next
    End Sub

    Private Sub UpdateGGClient()
        Dim oConfig As New GBasic.GConfig
        Dim DBName As String = ""
        Dim i As Short
        Dim bRes As Boolean
        ' The array holds indexes 0 to 2; only 1 and 2 are used, matching the loop bounds.
        Dim sLocalDbs(2) As String

        sLocalDbs(1) = "GGClient"
        sLocalDbs(2) = "GGClientLocal"

        oConfig.Init(GLocalPath & "\LocalIni\GGClient.ini")

        'GGClient local database
        For i = 1 To 2
            Dim gDatabase As New GVMDB

            ' Exit For below means that if GGClient cannot be read or opened, GGClientLocal is
            ' never tried.
            bRes = oConfig.ReadString("LocalDatabase", sLocalDbs(i), "", DBName)
            If bRes Then bRes = gDatabase.Init(DBName)
            If Not bRes Then Exit For

            If gDatabase.IsUpdatable(VERSION) Then
                bRes = gDatabase.ExtendColumn("ClientSaleOperation", "Voucher", "varchar (64) null")

                If bRes Then bRes = gDatabase.ExtendColumn("ClientPaymentOperation", "Voucher", "varchar (64) null")
                If bRes Then bRes = gDatabase.ExtendColumn("CurrentOrder", "Voucher", "varchar (64) null")
                If bRes Then bRes = gDatabase.ExtendColumn("CancelOrder", "Voucher", "varchar (64) null")
                If bRes Then bRes = gDatabase.ExtendColumn("EditOrder", "Voucher", "varchar (64) null")
                If bRes Then bRes = gDatabase.ExtendColumn("ArchiveOrder", "Voucher", "varchar (64) null")

                ' The four mailing flags are added as not null with "0" passed as the fourth
                ' argument.
                If bRes Then bRes = gDatabase.AddColumn("Client", "CommercialMailing", "bit not null", "0")
                If bRes Then bRes = gDatabase.AddColumn("Client", "ThirdPartMailing", "bit not null", "0")
                If bRes Then bRes = gDatabase.AddColumn("Family", "CommercialMailing", "bit not null", "0")
                If bRes Then bRes = gDatabase.AddColumn("Family", "ThirdPartMailing", "bit not null", "0")

                ' The version is stamped only when the whole chain completed.
                If bRes Then bRes = gDatabase.SetVersionNumber(VERSION)
            End If

            gDatabase.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Each invoicing database is disposed whether or not it was updatable.
    ''' </summary>
    Private Sub UpdateGInvoicing()
        Dim bRes As Boolean
        For Each GInvoicingDatabase As GVMDB In GetGInvoicingDatabases(True)
            If GInvoicingDatabase.IsUpdatable(VERSION) Then

                'Change key of InvoiceVoucher table.
                bRes = GInvoicingDatabase.ExtendColumn("InvoiceDetail", "Voucher", "varchar (64) null")
                If bRes Then bRes = GInvoicingDatabase.ExtendColumn("SalePaymentDetail", "Voucher", "varchar (64) null")
                If bRes Then bRes = GInvoicingDatabase.ExtendColumn("AdjustmentOperation", "Voucher", "varchar (64) null")
                If bRes Then bRes = GInvoicingDatabase.ExtendColumn("InformationDetail", "Voucher", "varchar (64) null")
                ' The key is dropped before Voucher is widened and is rebuilt afterwards on
                ' (CompanyCode, Invoice_Code, Voucher), so Voucher stays not null. A failure at any
                ' step skips the steps after it and the version.
                If bRes Then bRes = GInvoicingDatabase.ExecuteQuery("ALTER TABLE InvoiceVoucher DROP CONSTRAINT InvoiceVoucher_PK")
                If bRes Then bRes = GInvoicingDatabase.ExtendColumn("InvoiceVoucher", "Voucher", "varchar (64) not null")
                If bRes Then bRes = GInvoicingDatabase.ExecuteQuery("ALTER TABLE InvoiceVoucher ADD CONSTRAINT InvoiceVoucher_PK PRIMARY KEY (CompanyCode,Invoice_Code,Voucher)")

                If bRes Then bRes = GInvoicingDatabase.SetVersionNumber(VERSION)
            End If
            GInvoicingDatabase.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Changes apply only to an updatable SQL Server database; the name defaults to "GDTA". Dispose
    ''' runs on every path.
    ''' </summary>
    Private Sub UpdateGDTA()
        Dim bRes As Boolean
        Dim oConfig As New GBasic.GConfig
        Dim DBName As String = ""
        Dim gData As New GVMDB
        Dim SQL As String

        oConfig.Init(GPath & "\INI\GDTA.ini")
        bRes = oConfig.ReadString("Database", "GDTA", "GDTA", DBName)

        If bRes Then bRes = gData.Init(DBName)
        If bRes AndAlso gData.IsUpdatable(VERSION) AndAlso gData.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then

            ' Together with the next two steps this moves ExternalContactId into DTAContactId. The
            ' AddColumn result is overwritten by the UPDATE's, so only a successful copy lets the
            ' old column be dropped.
            bRes = gData.AddColumn("Contact", "DTAContactId", "varchar(36) null", Nothing)

            SQL = "UPDATE Contact set DTAContactId = ExternalContactId"
            bRes = gData.ExecuteQuery(SQL)

            If bRes Then bRes = gData.DropColumn("Contact", "ExternalContactId")

            ' Contractor and its keys are created, and the version stamped, only if every earlier
            ' step succeeded. The foreign keys need Contract and Partner to be keyed on
            ' (CompanyCode, Code).
            SQL = "CREATE TABLE Contractor(Partner_CompanyCode char(5) not null,Partner_Code char(5) not null,Contract_CompanyCode char(5) not null,Contract_Code char(5) not null,InsertDate datetime null,Contractor ntext not null)"
            If bRes Then bRes = gData.CreateTable(SQL)
            SQL = "ALTER TABLE Contractor ADD CONSTRAINT Contractor_PK PRIMARY KEY (Partner_CompanyCode, Partner_Code, Contract_CompanyCode, Contract_Code)"
            If bRes Then bRes = gData.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Contractor ADD CONSTRAINT Contractor1_FK FOREIGN KEY (Contract_CompanyCode, Contract_Code) REFERENCES Contract(CompanyCode, Code)"
            If bRes Then bRes = gData.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Contractor ADD CONSTRAINT Contractor2_FK FOREIGN KEY (Partner_CompanyCode, Partner_Code) REFERENCES Partner(CompanyCode, Code)"
            If bRes Then bRes = gData.ExecuteQuery(SQL)

            If bRes Then gData.SetVersionNumber(VERSION)
        End If

        gData.Dispose()
    End Sub

    ''' <summary>
    ''' Adds two nullable Config columns with no version check; the database is disposed only when
    ''' Init succeeded.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim oConfig As New GBasic.GConfig
        Dim DBName As String = String.Empty
        Dim GSDControl As New GVMDB
        Dim bRes As Boolean

        oConfig.Init(GPath & "\Ini\GSDControl.ini")
        bRes = oConfig.ReadString("Database", "GSDControl", "", DBName)

        If bRes Then
            bRes = GSDControl.Init(DBName)
            If bRes Then
                bRes = GSDControl.AddColumn("Config", "SqlPassword", "varchar(255) null", Nothing)
                bRes = GSDControl.AddColumn("Config", "BlockingDAZ", "int null", Nothing)
                GSDControl.Dispose()
            End If
        End If
    End Sub

    Private Sub UpdateGACDTA()
        Dim bRes As Boolean
        Dim GACDTA As New GVMDB

        ' The database name is passed directly rather than read from an INI file. Dispose runs
        ' only when Init succeeded.
        bRes = GACDTA.Init("GACDTA")
        If bRes Then
            bRes = GACDTA.AddColumn("Config", "WorkingClient", "varchar(64) null", Nothing)
            GACDTA.Dispose()
        End If
    End Sub


End Module
