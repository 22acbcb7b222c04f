''' <summary>
''' Carries the databases to 16.0.0. Conversion_16_00_00 runs the steps in a fixed order, and each
''' step opens its database as a GVMDB, either from an INI entry or from a database list, then
''' disposes it. The GAccount, GGClient and GInvoicing steps check IsUpdatable and stamp the new
''' version, while the GSafe and GData steps run on each call.
''' </summary>
Module Convert_16_00_00
    Const VERSION As String = "16.0.0"
    ''' <summary>
    ''' Update from 15.0.0 to 16.0.0
    ''' </summary>
    Public Sub Conversion_16_00_00()
        Trace("AddNewServices")
        UpdateGsafe()
        Trace("UpdateGAccount")
        UpdateGAccount()
        Trace("UpdateGGClient")
        UpdateGGClient()
        Trace("InstallGTSKOrder")
        InstallGTSKOrder()
        Trace("Update GData")
        UpdateGData()
        Trace("Update GInvoicing")
        UpdateGInvoicing()
    End Sub

    Private Sub InstallGTSKOrder()
        CopyModel("INI", "GTSKOrder.ini")
    End Sub

    Private Sub UpdateGsafe()
        ' Registers SDeviceConfigurationUpd for remote devices with the user-default option. In
        ' GSafe, SSUnblock is linked to profile 4-CDK only when a lookup finds no such link, so a
        ' rerun adds no second row. A failing lookup also skips the insert.
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = String.Empty, vmdb As New GVMDB, rs As GBasic.GMDBResultSet = Nothing, iNbr As Integer, sSQL As String, bOk As Boolean

        'Update Service SSUnblock to add dektop 63
        AddNewServiceCompanyAndUser("SDeviceConfigurationUpd", "20000000000000000000000000000300", 279, GDeclaration.ECashDeskType.ECDTRemoteDevices, True, GDeclaration.EAddNewService.EANSUserDefault, "")

        gconfig.Init(GPath & "\Ini\GSafe.ini")
        'ReadString return True if and only if DatabaseName contained something, even if Init return False because connexion to database failed 
        If gconfig.ReadString("Database", "GSafe", "", sDatabaseName, False) Then
            If vmdb.Init(sDatabaseName) Then
                sSQL = "SELECT * FROM ProfileService WHERE Profile_Code = '4-CDK' AND Service_Code = 'SSUnblock'"

                bOk = vmdb.ExecuteQueryWithResult(sSQL, rs, iNbr)
                If rs IsNot Nothing Then rs.Close()
                If bOk And iNbr = 0 Then
                    sSQL = "INSERT INTO ProfileService(Profile_CompanyCode,Profile_Code,Service_Code) VALUES('CashDeskType','4-CDK','SSUnblock')"
                    vmdb.ExecuteQuery(sSQL)
                End If
                vmdb.Dispose()

            End If
        End If
    End Sub

    Private Sub UpdateGAccount()
        For Each vmdb As GVMDB In GetGAccountDatabases(True)
            If vmdb.IsUpdatable(VERSION) Then
                Dim sSQL As String, bOk As Boolean
                ' Creates the table first, and each later step runs only while the one before
                ' succeeded: the primary key, then ExternalRef on the three operation tables.
                ' SetVersionNumber runs regardless.
                sSQL = "CREATE TABLE TransactionOpe (CompanyCode char(5) not null, CashState_InternalRef char(39) not null, InternalRef float not null, CashDeskCode char(5) null, CashDeskModelCode char(5) null," &
                " UserCode char(5) null,TransactionCode integer not null, OperationDate datetime not null, MainCurrencyCode char(5) null, Amount float not null, Difference float not null, ContractCustomerCompanyCode char(5) null, ContractCustomerCode char(5)  null," &
                " Voucher varchar(64) null, ClientCompanyCode char(5) null, ClientCode char(9) null, NumControlTicket integer null, ExternalRef varchar(255) null)"

                bOk = vmdb.CreateTable(sSQL)
                If bOk Then bOk = vmdb.ExecuteQuery("ALTER TABLE TransactionOpe ADD CONSTRAINT TransactionOpe_PK PRIMARY KEY (CompanyCode, CashState_InternalRef,InternalRef)")
                If bOk Then bOk = vmdb.AddColumn("PaymentOperation", "ExternalRef", "varchar(255) null", Nothing, Nothing)
                If bOk Then bOk = vmdb.AddColumn("SaleOperation", "ExternalRef", "varchar(255) null", Nothing, Nothing)
                If bOk Then bOk = vmdb.AddColumn("OrderOperation ", "ExternalRef", "varchar(255) null", Nothing, Nothing)

                vmdb.SetVersionNumber(VERSION)
            End If
            vmdb.Dispose()
        Next
    End Sub

    Private Sub UpdateGGClient()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As GVMDB, bOk As Boolean
        ' Slots 1 and 2 hold the two key names read from the LocalDatabase section. If the first
        ' database cannot be read or opened, the loop ends and the second is never tried.
        Dim base(2) As String
        base(1) = "GGClient"
        base(2) = "GGClientLocal"

        gconfig.Init(GLocalPath & "\LocalIni\GGClient.ini")
        For i As Short = 1 To 2
            vmdb = New GVMDB

            bOk = gconfig.ReadString("LocalDatabase", base(i), "", sDatabaseName, False)
            If bOk Then bOk = vmdb.Init(sDatabaseName)
            If Not bOk Then vmdb.Dispose() : Exit For
            If vmdb.IsUpdatable(VERSION) Then
                bOk = vmdb.AddColumn("Config", "OSourceForQueue", "char(5) null", Nothing, Nothing)
                bOk = vmdb.AddColumn("Config", "OrderInvoiceTitle", "varchar(32) null", Nothing, Nothing)

                bOk = vmdb.SetVersionNumber(VERSION)
            End If
            vmdb.Dispose()
        Next
    End Sub

    Private Sub UpdateGData()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As New GVMDB, bOk As Boolean
        gconfig.Init(GPath & "\Ini\GData.ini")
        bOk = gconfig.ReadString("Database", "GData", "", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)
        If bOk Then
            bOk = vmdb.ExtendColumn("ContractCustomer", "Mail", "varchar(128) null")
            bOk = vmdb.ExtendColumn("ContractCustomer", "BMail", "varchar(128) null")
            ' The not-null UsedForStock column passes "0" in the argument that nullable columns
            ' leave as Nothing.
            bOk = vmdb.AddColumn("Ticket", "UsedForStock", "bit not null", "0", Nothing)
            vmdb.Dispose() : vmdb = Nothing
        End If
    End Sub

    Private Sub UpdateGInvoicing()
        ' Widens B2BMail on each GInvoicing database that reports IsUpdatable, and disposes every
        ' listed database.
        For Each vmdb As GVMDB In GetGInvoicingDatabases(True)
            If vmdb.IsUpdatable(VERSION) Then
                vmdb.ExtendColumn("Letter", "B2BMail", "varchar(128) null")
                vmdb.SetVersionNumber(VERSION)
            End If
            vmdb.Dispose()
        Next
    End Sub

End Module
