' Brings an installation's databases, INI files and model files up to schema level 10.0.0.
' Conversion_10_00_00 is the single public entry: it calls the private steps in a fixed sequence
' and traces each step's name first. Most steps share one pattern: read a DSN from an INI file
' with GConfig, open it with GVMDB (or open an .mdb path with GVMDBDAO), run ALTER, CREATE, UPDATE
' and DROP statements one after another, then dispose the connection. Statement results go into
' lOk, but in many places a False result does not stop the statements that follow. Some steps are
' gated by IsUpdatable(VERSION) and end with SetVersionNumber(VERSION); the others run
' unconditionally, and all of them locate their files through the path globals GPath, GLocalPath,
' G7Path and GSharedPath.
Imports GBasic
Imports GBasicCS
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Generic

#If LANG ="us" Then
Imports GUI.CommandBarsConst_050
#ElseIf LANG ="fr" Then
Imports GUI.CommandBarsConst_033
#End If

''' <summary>
''' The module keeps no fields besides two constants, and the steps pass no results to each other,
''' so they share data only through the databases and files they change.
''' </summary>
Module Convert_10_00_00
    ''' <summary>
    ''' Target schema level: passed to IsUpdatable to decide whether a gated step runs, and written
    ''' back with SetVersionNumber once a gated step has run its statements.
    ''' </summary>
    Private Const VERSION As String = "10.0.0"
    ''' <summary>
    ''' Placeholder that UpdateSystemActionPads replaces, in the text of each ActionPad template
    ''' file, with the company code of the row being written, so one template file serves every
    ''' company.
    ''' </summary>
    Private Const cCompanyIdMacro As String = "$CompanyId$"

    ''' <summary>
    ''' Runs every step unconditionally. Each step is a Sub that returns no status, so a failure
    ''' inside one step is at most logged and the next step still runs. CleanDB runs first, so the
    ''' obsolete .MDB files are deleted before any database step starts. The Trace call before each
    ''' step names it, which shows in the trace where a run stopped if an exception escapes a step.
    ''' </summary>
    Public Sub Conversion_10_00_00()
        Trace("CleanDB")
        CleanDB()

        Trace("UpdateGUIDataINI")
        UpdateGUIDataINI()
        Trace("UpdateGDTA")
        UpdateGDTA()

        Trace("AddNewServices")
        'Insert new service
        AddNewServices()
        Trace("DeleteServices")
        DeleteServices()
        Trace("UpdateGData")
        UpdateGData()
        Trace("UpdateGGClient")
        UpdateGGClient()
        Trace("UpdateGACDTA")
        UpdateGACDTA()
        Trace("UpdateGSale")
        ' UpdateGSale converts the matching databases in this folder and then calls itself for
        ' every subfolder, so sale databases kept in nested folders are converted too.
        Dim gSaleRoot As String = GPath & "\DB"
        UpdateGSale(gSaleRoot)

        Trace("UpdateGUIAccount")
        UpdateGUIAccount()
        Trace("UpdateGAccount")
        UpdateGAccount()
        Trace("UpdateGInvoicing")
        UpdateGInvoicing()
        Trace("UpdateGCMQ")
        UpdateGCMQ()
        Trace("UpdateGDCBedDay")
        UpdateGDCBedDay()
        Trace("UpdateGGArticle")
        UpdateGGArticle()
        Trace("UpdateGSharedData")
        UpdateGSharedData()
        Trace("UpdateGStock")
        UpdateGStock()
        Trace("UpdateGTempo")
        UpdateGTempo()
        Trace("UpdateGHobbies")
        UpdateGHobbies()
        Trace("UpdateGAction")
        UpdateGAction()
        Trace("UpdateGDCRide")
        UpdateGDCRide()
        Trace("UpdateGDCBlock")
        UpdateGDCBlock()
        Trace("UpdateGSDControl")
        UpdateGSDControl()
        Trace("UpdateGDevice")
        UpdateGDevice()
        Trace("UpdateGState")
        UpdateGState()

        Trace("UpdateGGExport")
        UpdateGGExport()
        Trace("UpdateGSafe")
        UpdateGSafe()
    End Sub

    ''' <summary>
    ''' Widens ColExp.Val to Varchar(64) in the export database. Init runs only when ReadString
    ''' reports success, and ExtendColumn runs only when Init succeeded.
    ''' </summary>
    Private Sub UpdateGGExport()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\Ini\GGExport.ini")
        lOk = lConfig.ReadString("Database", "GGExport", "", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            lOk = lGVMDB.ExtendColumn("ColExp", "Val", "Varchar(64) null")
        End If
        ' Dispose runs on every path, including when Init was skipped or failed.
        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces GState.mdb with the model copy only when three conditions hold together: the DAO
    ''' open succeeds, the database carries no version number yet, and no DB\59 folder exists. All
    ''' three operands are evaluated because And does not short-circuit.
    ''' </summary>
    Private Sub UpdateGState()
        Dim lOk As Boolean

        Dim lGVMDBDAO As New GVMDBDAO

        lOk = True

        lOk = lGVMDBDAO.Init(GPath & "\DB\GState.mdb") And String.IsNullOrEmpty(lGVMDBDAO.GetVersionNumber()) And Not System.IO.Directory.Exists(GPath & "\DB\59")
        ' The DAO handle is released before CopyModel runs, so this method no longer holds
        ' GState.mdb open when the model file is copied.
        lGVMDBDAO.Dispose()

        If lOk Then
            CopyModel("DB", "GState.mdb")
        End If
    End Sub

    ''' <summary>
    ''' Widens Service.Label to varchar(128) not null. The ReadString result is overwritten by the
    ''' Init result, so Init is attempted with whatever lDSN holds, and the method returns at once
    ''' when Init fails.
    ''' </summary>
    Private Sub UpdateGSafe()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\Ini\GSafe.ini")
        lOk = lConfig.ReadString("Database", "GSafe", "", lDSN, False)
        lOk = lGVMDB.Init(lDSN)
        If Not lOk Then
            Exit Sub
        End If

        lOk = lGVMDB.ExtendColumn("Service", "Label", "varchar(128) not null")

        lGVMDB.Dispose()
    End Sub


    ''' <summary>
    ''' Removes four device-type tables from the GDevice database, which is found through the
    ''' machine-local INI under GLocalPath rather than under GPath. ReadString gets GDevice as its
    ''' default DSN name and its result is not tested, so Init is always attempted.
    ''' </summary>
    Private Sub UpdateGDevice()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GLocalPath & "\LocalIni\GDevice.ini")
        lConfig.ReadString("Database", "GDevice", "GDevice", lDSN, False)
        lOk = lGVMDB.Init(lDSN)
        If Not lOk Then
            Exit Sub
        End If

        ' Each DROP runs on its own. A table that is already gone only makes that query return
        ' False, and the next DROP still runs.
        lOk = lGVMDB.ExecuteQuery("DROP TABLE DisplayType")
        lOk = lGVMDB.ExecuteQuery("DROP TABLE PrinterTypePaperSource")
        lOk = lGVMDB.ExecuteQuery("DROP TABLE PrinterType")
        lOk = lGVMDB.ExecuteQuery("DROP TABLE PTType")

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes obsolete Access files from the DB folder under GPath. None of these names is opened
    ''' again later in this module.
    ''' </summary>
    Private Sub CleanDB()
        'Delete .MDB
        Dim lFile As String
        ' On Error Resume Next lets the remaining deletions run when one file is locked or cannot
        ' be removed. File.Delete itself raises no error for a file that does not exist.
        On Error Resume Next

        lFile = GPath & "\DB\GAccess.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GHAccess.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GHistoAccess.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GApplication.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GAccount.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GInvoicing.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GImportExport.MDB"
        System.IO.File.Delete(lFile)

        lFile = GPath & "\DB\GPrivat.MDB"
        System.IO.File.Delete(lFile)
    End Sub

    ''' <summary>
    ''' Registers the new services through AddNewServiceCompanyAndUser. Each call passes a service
    ''' code name, a 32-character code string, an ordinal, a cash-desk type, a flag, an
    ''' EAddNewService mode and a filter. The filter is empty with EANSNone and names an existing
    ''' Service_Code with EANSCompanyDefault and EANSUserDefault.
    ''' </summary>
    Private Sub AddNewServices()
        ' SCRMOMMassOrder is the only entry in this list that uses EANSCompanyDefault; its filter
        ' names SCRMOrderManagement.
        AddNewServiceCompanyAndUser("SCRMOMMassOrder", "00100000000000000000000000000218", 250, ECashDeskType.Automat, False, EAddNewService.EANSCompanyDefault, "Service_Code = 'SCRMOrderManagement'")

        'Add new lines
        AddNewServiceCompanyAndUser("SDCVirtualDTAPrinter", "20000000000000000000000000000200", 251, ECashDeskType.Automat, False, EAddNewService.EANSNone, "")

        AddNewServiceCompanyAndUser("SDTAControl", "00000800000000000000000000000000", 253, ECashDeskType.Automat, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SGDSupportType", "80000000000000000200000000000000", 254, ECashDeskType.AutomatPaylater, False, EAddNewService.EANSUserDefault, "Service_Code = 'SGDSupport'")
        ' Entries whose name ends in Upd pass 0 as ordinal and ECashDeskType.HomeDevice. Their
        ' code string matches the base entry's except for the final character, which is 1 instead
        ' of 0.
        AddNewServiceCompanyAndUser("SGDSupportTypeUpd", "80000000000000000200000000000001", 0, ECashDeskType.HomeDevice, False, EAddNewService.EANSUserDefault, "Service_Code = 'SGDSupportUpd'")

        AddNewServiceCompanyAndUser("SGDPaylaterLinear", "80000000000000000400000000000000", 255, ECashDeskType.AutomatPaylater, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SGDPaylaterLinearUpd", "80000000000000000400000000000001", 0, ECashDeskType.HomeDevice, False, EAddNewService.EANSNone, "")

        AddNewServiceCompanyAndUser("SGDPaylaterNoLinear", "80000000000000000800000000000000", 256, ECashDeskType.AutomatPaylater, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SGDPaylaterNoLinearUpd", "80000000000000000800000000000001", 0, ECashDeskType.HomeDevice, False, EAddNewService.EANSNone, "")

        AddNewServiceCompanyAndUser("SSPaylater", "40000000000000000000000200000000", 257, ECashDeskType.Automat, False, EAddNewService.EANSNone, "")

        'Special
        AddNewServiceCompanyAndUser("SSRecyclePermission", "40000000000000000000010000000000", 258, ECashDeskType.Automat, False, EAddNewService.EANSUserDefault, "Service_Code = 'SSEraseRecycle'")
    End Sub

    ''' <summary>
    ''' Removes retired services by code name and passes False as the second argument in every call.
    ''' Most entries come as a base name followed by its Upd variant.
    ''' </summary>
    Private Sub DeleteServices()
        'Delete services
        DeleteService("STExport", False)
        DeleteService("STImport", False)
        DeleteService("SAccessSupervisor", False)
        DeleteService("SASConfig", False)
        DeleteService("SASNetwork", False)
        DeleteService("SASNetworkUpd", False)
        DeleteService("SASEquipment", False)
        DeleteService("SASEquipmentUpd", False)
        DeleteService("SASLane", False)
        DeleteService("SASLaneUpd", False)
        DeleteService("SASGate", False)
        DeleteService("SASGateUpd", False)
        DeleteService("SASSector", False)
        DeleteService("SASSectorUpd", False)
        DeleteService("SASEventType", False)
        DeleteService("SASEventTypeUpd", False)
        DeleteService("SASEvent", False)
        DeleteService("SASEventUpd", False)
        DeleteService("SASSupervision", False)
        DeleteService("SASSupervisionActivation", False)
        DeleteService("SASSupervisionDeactivation", False)
        DeleteService("SASSupervisionReset", False)
        DeleteService("SASSupervisionControl", False)
        DeleteService("SGResource", False)
        DeleteService("SFReservation", False)
        DeleteService("SGDReservationContract", False)
        DeleteService("SGDReservationContractUpd", False)
        DeleteService("SSSaleToOtherCompany", False)
        DeleteService("SGDWeatherCalendar", False)
        DeleteService("SGDWeatherCalendarUpd", False)
        DeleteService("SGDPackage", False)
        DeleteService("SGDPackageUpd", False)
    End Sub

    ''' <summary>
    ''' Widens Report.Label to char(64) and adds a nullable ReportCriteria.Label. Each step runs
    ''' only when the one before it succeeded, so a failed ExtendColumn also skips the AddColumn.
    ''' </summary>
    Private Sub UpdateGUIAccount()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GUIAccount.ini")
        lOk = lConfig.ReadString("Database", "GUIAccount", "GUIAccount", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            lOk = lGVMDB.ExtendColumn("Report", "Label", "char(64) not null")
        End If

        If lOk Then
            lOk = lGVMDB.AddColumn("ReportCriteria", "Label", "char(64) null", Nothing, Nothing)
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Registers the report files for the two paylater contract lists in GUIData.ini, each in its
    ''' own section under the key Report. The second write is attempted only after the first one
    ''' succeeded.
    ''' </summary>
    Private Sub UpdateGUIDataINI()
        Dim lConfig As New GConfig
        Dim lOk As Boolean

        lConfig.Init(GPath & "\INI\GUIData.ini")
        lOk = lConfig.WriteString("PaylaterLinearContractList", "Report", "DesignReport\PaylaterLinearContractList.rpt")
        If lOk Then
            lOk = lConfig.WriteString("PaylaterNoLinearContractList", "Report", "DesignReport\PaylaterNoLinearContractList.rpt")
        End If
    End Sub

    ''' <summary>
    ''' Converts the GDTA database when IsUpdatable(VERSION) allows it, then stamps VERSION. It
    ''' splits the person data of Contact into the new B2C_Contact and B2B_Contact tables, turns
    ''' OrderItem.ErrorCode into an int, moves per-ticket columns of OrderItem into the new
    ''' TicketItem table, and replaces [Order].CanceledInternalRef with CanceledOrderId. Data is
    ''' copied between tables only on SQL Server, while the column drops that follow run for every
    ''' driver.
    ''' </summary>
    Private Sub UpdateGDTA()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGDTAGVMDB As New GVMDB
        Dim lSQL As String
        Dim i As Integer

        lConfig.Init(GPath & "\INI\GDTA.ini")
        lOk = lConfig.ReadString("Database", "GDTA", "GDTA", lDSN, False)

        If lOk Then
            lOk = lGDTAGVMDB.Init(lDSN)
        End If
        ' The gate disposes the connection itself before leaving, as the normal path does at the
        ' end of the method.
        If Not lOk OrElse Not lGDTAGVMDB.IsUpdatable(VERSION) Then
            lGDTAGVMDB.Dispose()
            Exit Sub
        End If

        ' Later statements keep assigning lOk without testing it, so a failing ALTER does not stop
        ' the conversion. Only the explicit If lOk chains depend on earlier results.
        lOk = lGDTAGVMDB.AddColumn("Partner", "LocalDTA", "bit not null", "0", Nothing)

        'correction generique de MantisID:0009011
        lOk = lGDTAGVMDB.ExtendColumn("PublishedTicket", "TicketCode", "char(5) not null")

        ' B2C_Contact receives the person columns that are later dropped from Contact and is keyed
        ' like Contact by CompanyCode and ContactID. The Photo column is added only for SQL
        ' Server, which matches the copy below that also runs only there.
        lSQL = "CREATE TABLE B2C_Contact (CompanyCode char(5) not null,"
        lSQL = lSQL & "ContactID char(64) not null,Title varchar(15) null,"
        lSQL = lSQL & "FirstName varchar(50) null,MiddleName varchar(50) null,"
        lSQL = lSQL & "LastName varchar(50) null,AdditionalFirstName varchar(50) null,"
        lSQL = lSQL & "AdditionalLastName varchar(50) null,Gender int null,"
        lSQL = lSQL & "BirthDate datetime not null,Nationality varchar(50) null,"
        lSQL = lSQL & "AcceptsMailing bit not null,ClientCode char(9) null,"
        If lGDTAGVMDB.BaseType = EDBDriverType.EDBDriverTypeSQLServer Then
            lSQL = lSQL & "Photo image null,"
        End If
        lSQL = lSQL & "ClientToUpdate bit not null)"
        lOk = lGDTAGVMDB.ExecuteQuery(lSQL)

        ' The primary key is added only when the CREATE TABLE succeeded, so a failed creation
        ' skips the key as well.
        If lOk Then
            lSQL = "ALTER TABLE B2C_Contact " &
                    "ADD CONSTRAINT B2C_Contact_PK PRIMARY KEY (CompanyCode, ContactID)"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If

        ' B2B_Contact uses the same key as B2C_Contact, but this conversion copies no data into
        ' it.
        lSQL = "CREATE TABLE B2B_Contact (CompanyCode char(5) not null,"
        lSQL = lSQL & "ContactID char(64) not null,Name varchar(50) null,"
        lSQL = lSQL & "AdditionalName varchar(50) null,Iban varchar(50) null,"
        lSQL = lSQL & "Unique_Id varchar(32) null, ContractCustomer_CompanyCode char(5) null,"
        lSQL = lSQL & "ContractCustomer_Code char(5) null,ClientToUpdate bit not null)"
        lOk = lGDTAGVMDB.ExecuteQuery(lSQL)

        If lOk Then
            lSQL = "ALTER TABLE B2B_Contact " &
                    "ADD CONSTRAINT B2B_Contact_PK PRIMARY KEY (CompanyCode, ContactID)"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If

        ' Copies the person fields of every Contact row into B2C_Contact. This copy has to run
        ' before the DropColumn calls below, because after them the source columns no longer
        ' exist.
        If lGDTAGVMDB.BaseType = EDBDriverType.EDBDriverTypeSQLServer Then
            lSQL = "INSERT INTO B2C_Contact (CompanyCode,ContactID,Title,FirstName,MiddleName,LastName,AdditionalFirstName,AdditionalLastName," &
                    "Gender,BirthDate,Nationality,AcceptsMailing,ClientCode,Photo,ClientToUpdate) SELECT CompanyCode,ContactID,Title,FirstName,MiddleName," &
                    "LastName,AdditionalFirstName,AdditionalLastName,Gender,BirthDate,Nationality,AcceptsMailing,ClientCode,Photo,ClientToUpdate FROM Contact"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If

        ' The person columns are dropped from Contact for every driver type, and the result of
        ' each DropColumn is ignored.
        lGDTAGVMDB.DropColumn("Contact", "Title")
        lGDTAGVMDB.DropColumn("Contact", "FirstName")
        lGDTAGVMDB.DropColumn("Contact", "MiddleName")
        lGDTAGVMDB.DropColumn("Contact", "LastName")
        lGDTAGVMDB.DropColumn("Contact", "AdditionalFirstName")
        lGDTAGVMDB.DropColumn("Contact", "AdditionalLastName")
        lGDTAGVMDB.DropColumn("Contact", "Gender")
        lGDTAGVMDB.DropColumn("Contact", "BirthDate")
        lGDTAGVMDB.DropColumn("Contact", "Nationality")
        lGDTAGVMDB.DropColumn("Contact", "AcceptsMailing")
        lGDTAGVMDB.DropColumn("Contact", "ClientCode")
        lGDTAGVMDB.DropColumn("Contact", "Photo")
        lGDTAGVMDB.DropColumn("Contact", "ClientToUpdate")

        lOk = lGDTAGVMDB.AddColumn("Contact", "ContactType", "int not null", "1", Nothing)

        ' ErrorCode changes from text to int through a temporary column: add tmpErrCode, map the
        ' texts '0' to '5' onto it, drop ErrorCode and re-create it as int, copy the numbers back,
        ' then drop tmpErrCode. Each step after the loop runs only when the previous one
        ' succeeded, so ErrorCode is never dropped before tmpErrCode exists.
        lOk = lGDTAGVMDB.AddColumn("OrderItem", "tmpErrCode", "int null", "0", Nothing)

        If lOk Then
            ' The same number fills both placeholders; for i = 3 the statement is UPDATE OrderItem
            ' SET tmpErrCode=3 WHERE ErrorCode='3'. The loop does not touch rows holding any other
            ' text, and the result of each UPDATE is ignored.
            For i = 0 To 5
                lGDTAGVMDB.ExecuteQuery(String.Format("UPDATE OrderItem SET tmpErrCode={0} WHERE ErrorCode='{0}'", i))
            Next
        End If
        If lOk Then
            lOk = lGDTAGVMDB.DropColumn("OrderItem", "ErrorCode")
        End If
        If lOk Then
            lOk = lGDTAGVMDB.AddColumn("OrderItem", "ErrorCode", "int not null", "0", Nothing)
        End If
        If lOk Then
            lOk = lGDTAGVMDB.ExecuteQuery("UPDATE OrderItem SET ErrorCode= tmpErrCode WHERE tmpErrCode IS NOT NULL")
        End If
        If lOk Then
            lOk = lGDTAGVMDB.DropColumn("OrderItem", "tmpErrCode")
        End If

        ' ProductCategoryID is not null, so its default is given as the quoted SQL literal '?'.
        lOk = lGDTAGVMDB.AddColumn("PublishedTicket", "ProductCategoryID", "char(10) not null", "'?'", Nothing)

        lOk = lGDTAGVMDB.AddColumn("PublishedTicket", "ValidityCategoryID", "char(10) null", Nothing, Nothing)

        ' TicketItem is keyed by order reference, order item and ticket item. It refers through
        ' foreign keys to OrderItem by (Order_InternalRef, OrderItemID) and to Contact by company
        ' and contact id.
        lSQL = "CREATE TABLE TicketItem (" &
                "Order_InternalRef char(64) not null," &
                "OrderItemID char(64) not null," &
                "TicketItemID char(64) not null," &
                "Contact_CompanyCode char(5) not null," &
                "Contact_ContactID char(64) not null," &
                "IsBookingWithoutDataCarrier bit not null," &
                "IsCanceled bit not null," &
                "TicketNumber int not null," &
                "KeyNumber char(50) null," &
                "ReservationNumber char(20) null," &
                "ACReservationNumber char(64) null," &
                "PermissionSerialNumber varchar(32) null," &
                "IntegrationStatus int not null," &
                "ErrorCode int not null," &
                "ErrorMessage varchar(64) null)"
        lOk = lGDTAGVMDB.ExecuteQuery(lSQL)

        ' The primary key and both foreign keys form a chain: each is added only when the previous
        ' statement succeeded, so a failed CREATE TABLE skips all three.
        If lOk Then
            lSQL = "ALTER TABLE TicketItem " &
                    "ADD CONSTRAINT TicketItem_PK PRIMARY KEY(Order_InternalRef, OrderItemID, TicketItemID)"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If
        If lOk Then
            lSQL = "ALTER TABLE TicketItem " &
                    "ADD CONSTRAINT TicketItem1_FK FOREIGN KEY (Order_InternalRef,OrderItemID) REFERENCES OrderItem(Order_InternalRef,OrderItemID)"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If
        If lOk Then
            lSQL = "ALTER TABLE TicketItem " &
                    "ADD CONSTRAINT TicketItem2_FK FOREIGN KEY(Contact_CompanyCode, Contact_ContactID) REFERENCES Contact(CompanyCode, ContactID)"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If

        ' On SQL Server each existing OrderItem becomes one TicketItem whose TicketItemID repeats
        ' its OrderItemID. The contact columns are not listed in this INSERT.
        If lGDTAGVMDB.BaseType = EDBDriverType.EDBDriverTypeSQLServer Then
            lSQL = "INSERT INTO TicketItem (Order_InternalRef,OrderItemID,TicketItemID,IsBookingWithoutDataCarrier,IsCanceled,TicketNumber,KeyNumber," &
                    "ReservationNumber,ACReservationNumber,IntegrationStatus,ErrorCode,ErrorMessage) SELECT Order_InternalRef,OrderItemID,OrderItemID as TicketItemID,IsBookingWithoutDataCarrier," &
                    "IsCanceled,TicketNumber,KeyNumber,ReservationNumber,ACReservationNumber,IntegrationStatus,ErrorCode,ErrorMessage FROM OrderItem"
            lOk = lGDTAGVMDB.ExecuteQuery(lSQL)
        End If

        ' Only five columns leave OrderItem. ReservationNumber, IntegrationStatus, ErrorCode and
        ' ErrorMessage are also copied into TicketItem but stay on OrderItem.
        lGDTAGVMDB.DropColumn("OrderItem", "IsBookingWithoutDataCarrier")
        lGDTAGVMDB.DropColumn("OrderItem", "TicketNumber")
        lGDTAGVMDB.DropColumn("OrderItem", "KeyNumber")
        lGDTAGVMDB.DropColumn("OrderItem", "ACReservationNumber")
        lGDTAGVMDB.DropColumn("OrderItem", "IsCanceled")

        lOk = lGDTAGVMDB.AddColumn("OrderItem", "Quantity", "int not null", "1", Nothing)

        lOk = lGDTAGVMDB.AddColumn("OrderItem", "OrderItemType", "int not null", "3", Nothing)

        lOk = lGDTAGVMDB.AddColumn("OrderItem", "CanceledQuantity", "int not null", "0", Nothing)

        ' ORDER is a reserved word in SQL, so the table name is bracketed in every statement that
        ' touches it.
        lOk = lGDTAGVMDB.AddColumn("[Order]", "CanceledOrderId", "char(64) null", Nothing, Nothing)
        If lGDTAGVMDB.BaseType = EDBDriverType.EDBDriverTypeSQLServer Then
            ' Keeps the first 36 characters of the old reference, so a 64-character
            ' CanceledInternalRef yields a 36-character CanceledOrderId. The copy runs only on SQL
            ' Server, while the old column is dropped below for every driver.
            lOk = lGDTAGVMDB.ExecuteQuery("UPDATE [Order] SET CanceledOrderId=left(CanceledInternalRef,36) WHERE CanceledInternalRef IS NOT NULL")
        End If
        lGDTAGVMDB.DropColumn("[Order]", "CanceledInternalRef")

        lGDTAGVMDB.ExtendColumn("[Order]", "VoucherNumber", "varchar(50) null")

        ' DayChange is not null, so its default is DateTime.MinValue wrapped in GBDate and
        ' rendered as a date literal in the syntax of the connected driver.
        lOk = lGDTAGVMDB.AddColumn("HS2Config", "DayChange", "datetime not null", (New GBasic.GBDate(DateTime.MinValue)).DateTimeVBtoSQL(lGDTAGVMDB.BaseType), Nothing)

        lGDTAGVMDB.ExecuteQuery("DROP TABLE OrderAttribute")

        ' VERSION is written whatever the individual statements above returned.
        lGDTAGVMDB.SetVersionNumber(VERSION)

        lGDTAGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the GData database in two passes on the same DSN. The first pass seeds five
    ''' MoreInfo rows for one company and rewrites the ActionPad XML: system templates, renamed
    ''' action ids and keyboard key references. The connection is then disposed, garbage collection
    ''' is forced, and a fresh connection runs the schema changes. These cover ExternalRef columns,
    ''' wider labels, the LocalizedLabel and Validity tables, widened ticket keys, the support-type
    ''' and paylater tables, renamed constraints and new CashDesk automat columns.
    ''' </summary>
    Private Sub UpdateGData()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lVersion As String = ""
        Dim lGDataGVMDB As New GVMDB
        Dim lSQL As String
        Dim lType As String
        Dim lKind As EInventoryObjectType
        Dim lCompanyCode As GBasic.GBString
        Dim lMessageGVMDBDAO As GVMDBDAO
        Dim lGBasicConfig As GBasic.GConfig
        Dim lLanguage As String = String.Empty
        Dim lOtherLanguage As Boolean
        Dim lRs As GBasic.GMDBResultSet
        Dim lRows As Integer

        ' Maps old ActionId values to their replacements. UpdateActionPadActionId applies every
        ' pair to each ActionPad row.
        Dim lAllActionIdChangesMade As System.Collections.Generic.Dictionary(Of String, String)

        lConfig.Init(GPath & "\Ini\GData.ini")
        lOk = lConfig.ReadString("Database", "GData", "", lDSN, False)

        If lOk Then
            lOk = lGDataGVMDB.Init(lDSN)
        End If

        ' GetVersionNumber only serves as a check that the database answers; lVersion is not read
        ' afterwards.
        If lOk Then
            lOk = lGDataGVMDB.GetVersionNumber(lVersion)
        End If

        ' Leaving here skips both the ActionPad work and all schema changes of this method.
        If Not lOk Then
            Exit Sub
        End If

        ' recherche de la langue utilisée pour l'installation
        lMessageGVMDBDAO = New GVMDBDAO
        lGBasicConfig = New GBasic.GConfig
        lLanguage = String.Empty
        lGBasicConfig.Init(GPath & "\INI\GBasic.ini")
        ' The language defaults to French when GBasic.ini has no Language entry. It selects the
        ' text that GetMessage returns for the MoreInfo labels below.
        lOtherLanguage = lGBasicConfig.ReadString("Database", "Language", "French", lLanguage, False)
        ' The message database under G7Path supplies the MoreInfo labels: group 52 with the odd
        ' numbers 21 to 29, one number per inserted row.
        lMessageGVMDBDAO.Init(G7Path & "\Message\GMGData.mdb")

        lRows = 0
        lCompanyCode = New GBasic.GBString 'Les données ne doivent être insérée que sur une compagnie pour éviter de dupliquer les informations.
        lRs = Nothing
        'On récupère le code d'une compagnie au hasard.
        lSQL = "SELECT Code FROM Company"
        ' Only the first row of the result is read, and without ORDER BY its order is whatever the
        ' database returns.
        lOk = lGDataGVMDB.ExecuteQueryWithResult(lSQL, lRs, lRows)
        If lOk Then
            If Not lRs Is Nothing Then
                If lRows > 0 Then
                    lCompanyCode.SQLToVB(lRs.rdoColumns("Code").Value)
                End If
            End If
        End If

        ' The MoreInfo rows are inserted only when a company code was read and the result set is
        ' still positioned on a row. All five INSERTs share one shape and differ only in Code and
        ' in the message number used for Label.
        If Not lCompanyCode.Value = "" Then

            If Not lRs.EOF Then

                ' Values in column order: CompanyCode, Code, empty InfoListCode and
                ' InfoList_CompanyCode, List False, Label from the message base, MinLength 0,
                ' MaxLength 128, empty Format, Type 2, FreeEdit, MultiLine and ProcessType False,
                ' Quantity 0, InfoSys and Visible True, empty default, then the current time for
                ' both InsertDate and UpdateDate.
                lSQL = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                lSQL = lSQL & " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                lSQL = lSQL & "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                lSQL = lSQL & " VALUES (" & lCompanyCode.VBtoSQL()
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("OITID")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                ' Boolean values go through GBBoolean.VBtoSQL with the driver type rather than
                ' being written as fixed text, so the same statement suits Access and SQL Server.
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL(GetMessage(lMessageGVMDBDAO, 52, 21, lLanguage))
                lSQL = lSQL & "," & CShort(0)
                lSQL = lSQL & "," & CShort(128)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & CShort(2)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & CSng(0)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & ")"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)

                lSQL = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                lSQL = lSQL & " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                lSQL = lSQL & "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                lSQL = lSQL & " VALUES (" & lCompanyCode.VBtoSQL()
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("ORDID")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL(GetMessage(lMessageGVMDBDAO, 52, 23, lLanguage))
                lSQL = lSQL & "," & CShort(0)
                lSQL = lSQL & "," & CShort(128)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & CShort(2)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & CSng(0)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & ")"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)

                lSQL = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                lSQL = lSQL & " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                lSQL = lSQL & "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                lSQL = lSQL & " VALUES (" & lCompanyCode.VBtoSQL()
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("CNFNR")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL(GetMessage(lMessageGVMDBDAO, 52, 25, lLanguage))
                lSQL = lSQL & "," & CShort(0)
                lSQL = lSQL & "," & CShort(128)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & CShort(2)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & CSng(0)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & ")"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)

                lSQL = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                lSQL = lSQL & " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                lSQL = lSQL & "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                lSQL = lSQL & " VALUES (" & lCompanyCode.VBtoSQL()
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("PRULE")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL(GetMessage(lMessageGVMDBDAO, 52, 27, lLanguage))
                lSQL = lSQL & "," & CShort(0)
                lSQL = lSQL & "," & CShort(128)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & CShort(2)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & CSng(0)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & ")"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)

                lSQL = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                lSQL = lSQL & " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                lSQL = lSQL & "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                lSQL = lSQL & " VALUES (" & lCompanyCode.VBtoSQL()
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("PSRNM")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL(GetMessage(lMessageGVMDBDAO, 52, 29, lLanguage))
                lSQL = lSQL & "," & CShort(0)
                lSQL = lSQL & "," & CShort(128)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & CShort(2)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & CSng(0)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & GBasic.GBString.VBtoSQL("")
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(lGDataGVMDB.BaseType)
                lSQL = lSQL & ")"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)
            End If
        End If
        ' The company result set stays open while the INSERTs run and is closed only here.
        If Not lRs Is Nothing Then
            lRs.Close()
        End If

        ' UpdateSystemActionPads runs before the two XML rewrites, so the templates it inserts
        ' also pass through the action-id and keyboard-key conversion.
        UpdateSystemActionPads(lGDataGVMDB)

        lAllActionIdChangesMade = New System.Collections.Generic.Dictionary(Of String, String)
        lAllActionIdChangesMade.Add("DisplayAnomaliesReport", "DisplayDefectsReport")
        lAllActionIdChangesMade.Add("ModifyCurrentConfiguration", "ModifyCurrentPreferences")
        lAllActionIdChangesMade.Add("ModifyConfigurations", "ShowPreferencesObjectPad")
        lAllActionIdChangesMade.Add("SwitchKeyboardActionPad", "SwitchToKeyboardActionPad")
        lAllActionIdChangesMade.Add("ShowOrder", "ShowOrdersObjectPad")
        lAllActionIdChangesMade.Add("SetValidityStartDateToUndefined", "SetDeposit")
        lAllActionIdChangesMade.Add("ShowProductsCustomPad", "ShowFavoriteCustomPad")
        lAllActionIdChangesMade.Add("ShowFamily", "ShowFamilyMembersObjectPad")
        ' Each pair is matched as ActionId="old" including the closing quote, and no replacement
        ' value equals any key. A renamed id is therefore never renamed a second time by a later
        ' pair.
        UpdateActionPadActionId(lAllActionIdChangesMade, lGDataGVMDB)

        UpdateActionPadKeyboardKeys(lGDataGVMDB)

        ' Both connections are released, and GC.Collect with WaitForPendingFinalizers lets their
        ' finalizers run before the same DSN is opened again. TransfertLocalizedLabel uses the
        ' same technique before it drops a table.
        lMessageGVMDBDAO.Dispose()
        lGDataGVMDB.Dispose()
        lMessageGVMDBDAO = Nothing
        lGDataGVMDB = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' This second connection carries all schema changes below; its Init result is not tested
        ' before they run.
        lGDataGVMDB = New GVMDB
        lOk = lGDataGVMDB.Init(lDSN)

        ' Every listed table gets a nullable ExternalRef varchar(128), and the result of each call
        ' is overwritten by the next one.
        lOk = lGDataGVMDB.AddColumn("Account", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ActionPad", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Advert", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Calendar", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("CashDesk", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("CashDeskModel", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Cashier", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Company", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ContractCustomer", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("TCurrency", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("CustomerType", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("TGroup", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("InfoListItem", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("InfoList", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("MoreInfo", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("PaymentType", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("PeriodType", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Price", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("PriceGroup", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("PrintingFormat", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ProductType", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Support", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Tax", "ExternalRef", "varchar(128) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Unit", "ExternalRef", "varchar(128) null", Nothing, Nothing)

        ' Labels and names across the catalogue tables are widened to varchar(64) not null. This
        ' includes the TmpCDM and TmpAllTicket columns named after those labels.
        lOk = lGDataGVMDB.ExtendColumn("MoreInfo", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Background", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PrintingFormat", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PictureLoaded", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PictureField", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("BarCodeField", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Calendar", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PeriodType", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PaymentType", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TCurrency", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Tax", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("ProductType", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("CustomerType", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Unit", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Ticket", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Support", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TGroup", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroup", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("ContractCustomer", "Name", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("Contract", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("CashDesk", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("CashDeskModel", "Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpCDMContractCustomer", "ContractCustomer_Name", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpCDMPriceGroup", "PriceGroup_Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpCDMTicket", "Ticket_Label", "varchar(64) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpAllTicket", "Ticket_Label", "varchar(64) not null")

        lOk = lGDataGVMDB.AddColumn("ParamTicket", "DepositAllowed", "bit not null", "0", Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "B2CRequired", "bit not null", "0", Nothing)

        ' LocalizedLabel gathers the per-type label tables into one table keyed by company, code,
        ' unit, object type and language. Type holds the EInventoryObjectType number of the source
        ' table.
        lSQL = "CREATE Table LocalizedLabel"
        lSQL = lSQL & "("
        lSQL = lSQL & "CompanyCode char(5) not null,"
        lSQL = lSQL & "Code char(5) not null,"
        lSQL = lSQL & "Unit smallint not null,"
        lSQL = lSQL & "Type byte not null,"
        lSQL = lSQL & "Language smallint not null,"
        lSQL = lSQL & "Label varchar(64) not null"
        lSQL = lSQL & ")"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lSQL = "ALTER TABLE LocalizedLabel " & _
                    "ADD CONSTRAINT LocalizedLabel_PK PRIMARY KEY (CompanyCode, Code, Unit, Type, Language)"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        End If

        ' GetValues returns the enum members sorted by value, so the label tables are copied from
        ' ETicket (0) through EProductType (6), each table dropped after its copy.
        For Each lKind In [Enum].GetValues(GetType(EInventoryObjectType))
            TransfertLocalizedLabel(lGDataGVMDB, lKind)
        Next

        ' Validity is created with a one-character Code and a foreign key to Unit. The key and the
        ' Code column are redone below when the codes are widened to char(5).
        lSQL = "CREATE Table Validity"
        lSQL = lSQL & "("
        lSQL = lSQL & "CompanyCode char(5) not null,"
        lSQL = lSQL & "Code char(1) not null,"
        lSQL = lSQL & "Usage smallint not null,"
        lSQL = lSQL & "Label varchar(64) not null,"
        lSQL = lSQL & "ExternalRef varchar(128) null"
        lSQL = lSQL & ")"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lSQL = "ALTER TABLE Validity " & _
                    "ADD CONSTRAINT Validity_PK PRIMARY KEY (CompanyCode,Code,Usage)"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        End If

        If lOk Then
            lSQL = "ALTER TABLE Validity ADD CONSTRAINT Validity1_FK FOREIGN KEY " & _
                    "(CompanyCode,Code) REFERENCES Unit(CompanyCode, Code)"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        End If

        ' AutomatDisplayMode replaces the AutomatSimpleTicketList flag: desks where the flag was
        ' False get mode 2, and the other desks are left at the column default 0. The old column
        ' is dropped only inside this block, after the UPDATE has run.
        lOk = lGDataGVMDB.AddColumn("CashDesk", "AutomatDisplayMode", "int not null", "0", Nothing)
        If lOk Then
            lSQL = "UPDATE Cashdesk SET AutomatDisplayMode=" & 2 & " WHERE AutomatSimpleTicketList=" & New GBasic.GBBoolean(False).VBtoSQL(lGDataGVMDB.BaseType)
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
            lOk = lGDataGVMDB.DropColumn("CashDesk", "AutomatSimpleTicketList")
        End If

        ' Font is dropped and added again as varchar(50) with default 'Arial', and the earlier
        ' values are not carried over.
        lOk = lGDataGVMDB.DropColumn("TextField", "Font")

        lOk = lGDataGVMDB.AddColumn("TextField", "Font", "varchar(50) null", "'Arial'", Nothing)

        ' Widening the ticket, unit, validity, product-type and customer-type codes to char(5)
        ' follows a fixed order. First the foreign keys that reference those keys are dropped,
        ' then the primary keys, then the indexes on the columns. The columns are widened next,
        ' and finally primary keys, foreign keys and indexes are created again. Most engines
        ' refuse to drop a primary key that a foreign key still references, or to alter a column
        ' that is part of a key or index.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket DROP CONSTRAINT Ticket1_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket DROP CONSTRAINT Ticket2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket DROP CONSTRAINT Ticket3_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Validity DROP CONSTRAINT Validity1_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package DROP CONSTRAINT Package1_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package DROP CONSTRAINT Package2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TextField DROP CONSTRAINT TextField4_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Support DROP CONSTRAINT Support1_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE GroupTicket DROP CONSTRAINT GroupTicket2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Price DROP CONSTRAINT Price2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ParamTicket DROP CONSTRAINT ParamTicket2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket1_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport2_FK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat2_FK")
        ' PaylaterLinear1_FK and PaylaterNoLinearTicket2_FK are created further down in this
        ' method, so these two drops fail on a database that does not have them yet. The log line
        ' records that such a failure is expected.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PaylaterLinear DROP CONSTRAINT PaylaterLinear1_FK")
        If Not lOk Then
            WriteLog("This update is for compatibility reason and can abort without consequences" & vbCrLf)
        End If
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PaylaterNoLinearTicket DROP CONSTRAINT PaylaterNoLinearTicket2_FK")
        If Not lOk Then
            WriteLog("This update is for compatibility reason and can abort without consequences" & vbCrLf)
        End If

        ' The primary keys are dropped only after all foreign keys that point at them.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ProductType DROP CONSTRAINT ProductType_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE CustomerType DROP CONSTRAINT CustomerType_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Unit DROP CONSTRAINT Unit_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Validity DROP CONSTRAINT Validity_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket DROP CONSTRAINT Ticket_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package DROP CONSTRAINT Package_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE GroupTicket DROP CONSTRAINT GroupTicket_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Price DROP CONSTRAINT Price_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ParamTicket DROP CONSTRAINT ParamTicket_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TmpCDMTicket DROP CONSTRAINT TmpCDMTicket_PK")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TmpAllTicket DROP CONSTRAINT TmpAllTicket_PK")

        ' The indexes over the code columns are dropped too, since on most engines an index blocks
        ' altering the columns it covers.
        lOk = lGDataGVMDB.DropIndex("Ticket", "ITicket1")
        lOk = lGDataGVMDB.DropIndex("Ticket", "ITicket2")
        lOk = lGDataGVMDB.DropIndex("Ticket", "ITicket3")
        lOk = lGDataGVMDB.DropIndex("PriceGroupLinkTicket", "IPriceGroupLinkTicket1")
        lOk = lGDataGVMDB.DropIndex("PriceGroupLinkTicket", "IPriceGroupLinkTicket2")
        lOk = lGDataGVMDB.DropIndex("Package", "IPackage1")
        lOk = lGDataGVMDB.DropIndex("Package", "IPackage2")
        lOk = lGDataGVMDB.DropIndex("PriceGroupTicketMoreInfo", "IPriceGroupTicketMoreInfo2")
        lOk = lGDataGVMDB.DropIndex("PriceGroupTicketPrintFormat", "IPriceGroupTicketPrintFormat2")
        lOk = lGDataGVMDB.DropIndex("GroupTicket", "IGroupTicket2")
        lOk = lGDataGVMDB.DropIndex("Price", "IPrice2")

        ' The key columns and every column that refers to them become char(5), so referencing and
        ' referenced columns match when the foreign keys are added back.
        lOk = lGDataGVMDB.ExtendColumn("ProductType", "Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("CustomerType", "Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Unit", "Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Validity", "Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Ticket", "Code", "char(5) not null")

        lOk = lGDataGVMDB.ExtendColumn("Ticket", "ProductType_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Ticket", "CustomerType_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Ticket", "Unit_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Package", "PTicket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Package", "STicket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("TextField", "Ticket_Code", "char(5) null")
        lOk = lGDataGVMDB.ExtendColumn("Support", "Ticket_Code", "char(5) null")
        lOk = lGDataGVMDB.ExtendColumn("GroupTicket", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("Price", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("ParamTicket", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("ParamTicket", "RefundTicket_Code", "char(5) null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroupLinkTicket", "MTicket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroupLinkTicket", "LTicket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroupTicketMoreInfo", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroupTicketSupport", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("PriceGroupTicketPrintFormat", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpCDMTicket", "Ticket_Code", "char(5) not null")
        lOk = lGDataGVMDB.ExtendColumn("TmpAllTicket", "Ticket_Code", "char(5) not null")

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ProductType ADD CONSTRAINT ProductType_PK PRIMARY KEY (CompanyCode,Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE CustomerType ADD CONSTRAINT CustomerType_PK PRIMARY KEY (CompanyCode,Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Unit ADD CONSTRAINT Unit_PK PRIMARY KEY (CompanyCode,Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Validity ADD CONSTRAINT Validity_PK PRIMARY KEY (CompanyCode,Code,Usage)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Validity ADD CONSTRAINT Validity1_FK FOREIGN KEY (CompanyCode,Code) REFERENCES Unit(CompanyCode, Code)")
        ' Ticket's primary key is (CompanyCode, Code, MinUnit), and every ticket foreign key below
        ' names the same three columns.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket ADD CONSTRAINT Ticket_PK PRIMARY KEY (CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket ADD CONSTRAINT Ticket1_FK FOREIGN KEY (ProductType_CompanyCode, ProductType_Code) REFERENCES ProductType(CompanyCode, Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket ADD CONSTRAINT Ticket2_FK FOREIGN KEY (CustomerType_CompanyCode, CustomerType_Code) REFERENCES CustomerType(CompanyCode, Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Ticket ADD CONSTRAINT Ticket3_FK FOREIGN KEY (Unit_CompanyCode, Unit_Code) REFERENCES Unit(CompanyCode, Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package ADD CONSTRAINT Package_PK PRIMARY KEY (CompanyCode, PTicket_Code, PTicket_MinUnit, STicket_Code, STicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package ADD CONSTRAINT Package1_FK FOREIGN KEY (CompanyCode, PTicket_Code, PTicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Package ADD CONSTRAINT Package2_FK FOREIGN KEY (CompanyCode, STicket_Code, STicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TextField ADD CONSTRAINT TextField4_FK FOREIGN KEY (Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode,Code,MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Support ADD CONSTRAINT Support1_FK FOREIGN KEY (Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket (CompanyCode,Code,MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE GroupTicket ADD CONSTRAINT GroupTicket_PK PRIMARY KEY (CompanyCode,Group_CompanyCode,  Group_Type,Group_Code,Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE GroupTicket ADD CONSTRAINT GroupTicket2_FK FOREIGN KEY (Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Price ADD CONSTRAINT Price_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code,Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit,PeriodType_CompanyCode,PeriodType_Cal,PeriodType_Code)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Price ADD CONSTRAINT Price2_FK FOREIGN KEY (Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode,Code,MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket_PK PRIMARY KEY (CompanyCode, PriceGroup_Code, Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket2_FK FOREIGN KEY (Ticket_CompanyCode, Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code,MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket_PK PRIMARY KEY (CompanyCode, PriceGroup_CompanyCode,PriceGroup_Code,MTicket_CompanyCode,MTicket_Code, MTicket_MinUnit, LTicket_CompanyCode,LTicket_Code, LTicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket1_FK FOREIGN KEY (MTicket_CompanyCode, MTicket_Code, MTicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket2_FK FOREIGN KEY (LTicket_CompanyCode, LTicket_Code, LTicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode, PriceGroup_Code,MoreInfo_CompanyCode,MoreInfo_Code,Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo2_FK FOREIGN KEY (Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code, Ticket_CompanyCode,Ticket_Code, Ticket_MinUnit, Support_CompanyCode,Support_Code, TicketSupportType)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport2_FK FOREIGN KEY (Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code, Ticket_CompanyCode,Ticket_Code, Ticket_MinUnit, PrintingFormat_CompanyCode,PrintingFormat_Code, PFType)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat2_FK FOREIGN KEY (Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)")
        ' The two temporary ticket tables key on Ticket_Usage instead of Ticket_MinUnit.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TmpCDMTicket ADD CONSTRAINT TmpCDMTicket_PK PRIMARY KEY (CashDeskModel_CompanyCode,CashDeskModel_Code,Ticket_CompanyCode,Ticket_Code,Ticket_Usage)")
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE TmpAllTicket ADD CONSTRAINT TmpAllTicket_PK PRIMARY KEY (Ticket_CompanyCode,Ticket_Code,Ticket_Usage)")

        ' The indexes are re-created under the names dropped above, now over the widened columns.
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX ITicket1 on Ticket(ProductType_CompanyCode,ProductType_Code)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX ITicket2 on Ticket(CustomerType_CompanyCode,CustomerType_Code)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX ITicket3 on Ticket(Unit_CompanyCode,Unit_Code)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPriceGroupLinkTicket1 on PriceGroupLinkTicket(MTicket_CompanyCode,MTicket_Code,MTicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPriceGroupLinkTicket2 on PriceGroupLinkTicket(LTicket_CompanyCode,LTicket_Code,LTicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPackage1 on Package(CompanyCode,PTicket_Code,PTicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPackage2 on Package(CompanyCode,STicket_Code,STicket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPriceGroupTicketMoreInfo2 on PriceGroupTicketMoreInfo(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPriceGroupTicketPrintFormat2 on PriceGroupTicketPrintFormat(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IGroupTicket2 on GroupTicket(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPrice2 on Price(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)")

        ' SupportType lists support kinds, and CoderHeating holds one row per support type and
        ' coder family. Support then gets a nullable link to SupportType.
        lSQL = "CREATE TABLE SupportType(CompanyCode char(5) not null,Code char(5) not null,Label Varchar(64) not null,Kind byte not null,EraseLength int not null)"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE SupportType ADD CONSTRAINT SupportType_PK PRIMARY KEY (CompanyCode,Code)")
        End If
        ' A tab character separates the first column name from its type, and SQL reads it as
        ' ordinary whitespace.
        lSQL = "CREATE TABLE CoderHeating(SupportType_CompanyCode" & vbTab & "char(5) not null,SupportType_Code char(5) not null,CoderFamily byte not null,UseMetamorphosis bit not null,PrintStrobe int not null,EraseStrobe int not null,FastEraseStrobe int not null,Pressure int not null)"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE CoderHeating ADD CONSTRAINT CoderHeating_PK PRIMARY KEY (SupportType_CompanyCode,SupportType_Code,CoderFamily)")
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE CoderHeating ADD CONSTRAINT CoderHeating1_FK FOREIGN KEY (SupportType_CompanyCode,SupportType_Code) REFERENCES SupportType(CompanyCode,Code)")
        End If
        lOk = lGDataGVMDB.AddColumn("Support", "SupportType_CompanyCode", "char (5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("Support", "SupportType_Code", "char (5) null", Nothing, Nothing)
        ' Support2_FK depends only on the second AddColumn having succeeded.
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Support ADD CONSTRAINT Support2_FK FOREIGN KEY (SupportType_CompanyCode,SupportType_Code) REFERENCES SupportType (CompanyCode,Code)")
        End If

        ' TextField gains frame size and alignment columns, and its position and size columns
        ' become float.
        lOk = lGDataGVMDB.AddColumn("TextField", "FrameWidth", "float not null", "0", Nothing)
        lOk = lGDataGVMDB.AddColumn("TextField", "FrameHeight", "float not null", "0", Nothing)
        lOk = lGDataGVMDB.AddColumn("TextField", "Alignment", "byte not null", "0", Nothing)
        lOk = lGDataGVMDB.AddColumn("TextField", "LineAlignment", "byte not null", "0", Nothing)
        lOk = lGDataGVMDB.ExtendColumn("TextField", "XPos", "float not null")
        lOk = lGDataGVMDB.ExtendColumn("TextField", "YPos", "float not null")
        lOk = lGDataGVMDB.ExtendColumn("TextField", "XDim", "float not null")
        lOk = lGDataGVMDB.ExtendColumn("TextField", "YDim", "float not null")

        ' PaylaterLinear refers to a ticket through a three-part key and to an optional maximum
        ' ticket through nullable columns. Only the first reference gets a foreign key.
        lSQL = "CREATE TABLE PaylaterLinear"
        lSQL = lSQL & "("
        lSQL = lSQL & "CompanyCode char(5) not null,"
        lSQL = lSQL & "Code char(5) not null,"
        lSQL = lSQL & "Label varchar(64) not null,"
        lSQL = lSQL & "InsertDate datetime not null,"
        lSQL = lSQL & "UpdateDate datetime not null,"
        lSQL = lSQL & "Ticket_CompanyCode char(5) not null,"
        lSQL = lSQL & "Ticket_Code char(5) not null,"
        lSQL = lSQL & "Ticket_MinUnit smallint not null,"
        lSQL = lSQL & "Max_TicketCompanyCode char(5) null,"
        lSQL = lSQL & "Max_TicketCode char(5) null,"
        lSQL = lSQL & "Max_TicketMinUnit smallint null"
        lSQL = lSQL & ")"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lSQL = "ALTER TABLE PaylaterLinear " & _
                    "ADD CONSTRAINT PaylaterLinear_PK PRIMARY KEY (CompanyCode,Code)"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        End If
        ' This foreign key is attempted whether or not the table and its primary key were created.
        lSQL = "ALTER TABLE PaylaterLinear ADD CONSTRAINT PaylaterLinear1_FK FOREIGN KEY (Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode,Code,MinUnit)"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)


        ' PaylaterNoLinear holds the contracts and PaylaterNoLinearTicket lists their tickets. The
        ' list's key combines contract and ticket, with a foreign key to each parent. The outcome
        ' of the PaylaterNoLinear creation is written to the log.
        lSQL = "CREATE TABLE PaylaterNoLinear"
        lSQL = lSQL & "("
        lSQL = lSQL & "CompanyCode char(5) not null,"
        lSQL = lSQL & "Code char(5) not null,"
        lSQL = lSQL & "Label varchar(64) not null,"
        lSQL = lSQL & "InsertDate datetime not null,"
        lSQL = lSQL & "UpdateDate datetime not null"
        lSQL = lSQL & ")"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        If lOk Then
            lSQL = "ALTER TABLE PaylaterNoLinear " & _
                    "ADD CONSTRAINT PaylaterNoLinear_PK PRIMARY KEY (CompanyCode,Code)"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
            If lOk Then
                WriteLog("UpdateGData: Create PaylaterNoLinear table succeeded!")
            Else
                WriteLog("UpdateGData: Add PaylaterNoLinear constraint failed!")
            End If
        Else
            WriteLog("UpdateGData: Create PaylaterNoLinear table failed!")
        End If

        lSQL = "CREATE TABLE PaylaterNoLinearTicket"
        lSQL = lSQL & "("
        lSQL = lSQL & "Contract_CompanyCode char(5) not null,"
        lSQL = lSQL & "Contract_Code char(5) not null,"
        lSQL = lSQL & "Ticket_CompanyCode char(5) not null,"
        lSQL = lSQL & "Ticket_Code char(5) not null,"
        lSQL = lSQL & "Ticket_MinUnit smallint not null"
        lSQL = lSQL & ")"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)

        If lOk Then
            If lOk Then
                lSQL = "ALTER TABLE PaylaterNoLinearTicket " & _
                "ADD CONSTRAINT PaylaterNoLinearTicket_PK PRIMARY KEY (Contract_CompanyCode,Contract_Code,Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)
            End If

            If lOk Then
                lSQL = "ALTER TABLE PaylaterNoLinearTicket " & _
                "ADD CONSTRAINT PaylaterNoLinearTicket1_FK FOREIGN KEY (Contract_CompanyCode,Contract_Code) REFERENCES PaylaterNoLinear(CompanyCode,Code)"
                lOk = lGDataGVMDB.ExecuteQuery(lSQL)
            End If
        End If

        ' The ticket foreign key sits outside the If lOk block, so it is attempted whatever the
        ' earlier statements returned.
        lSQL = "ALTER TABLE PaylaterNoLinearTicket " & _
        "ADD CONSTRAINT PaylaterNoLinearTicket2_FK FOREIGN KEY (Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode,Code,MinUnit)"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)

        ' The one-byte integer type is spelled byte for Access and tinyint for the other drivers.
        Select Case lGDataGVMDB.BaseType
            Case EDBDriverType.EDBDriverTypeAccess
                lType = "byte"
            Case Else
                lType = "tinyint"
        End Select

        ' ParamTicket gets two optional paylater contract references, Over and Refund. Each one
        ' has a company, a code and a one-byte type.
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractOver_CompanyCode", "char(5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractOver_Code", "char(5) null", Nothing, Nothing)
        ' The type columns are not null with default 0, passed as a number instead of a quoted
        ' string.
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractOver_Type", lType & " not null", 0, Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractRefund_CompanyCode", "char(5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractRefund_Code", "char(5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("ParamTicket", "PaylaterContractRefund_Type", lType & " not null", 0, Nothing)

        ' Each constraint rename drops the old name and adds the new one only when the drop
        ' succeeded. A database that lacks the old constraint therefore gets no new one from this
        ' code.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Duplicate DROP CONSTRAINT Duplicate2_FK")
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Duplicate ADD CONSTRAINT Duplicate1_FK FOREIGN KEY (PrintingFormat_CompanyCode,PrintingFormat_Code) REFERENCES PrintingFormat(CompanyCode,Code)")
        End If

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Receipt DROP CONSTRAINT Receipt2_FK")
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Receipt ADD CONSTRAINT Receipt1_FK FOREIGN KEY ( PrintingFormat_CompanyCode,PrintingFormat_Code) REFERENCES PrintingFormat(CompanyCode,Code)")
        End If

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany DROP CONSTRAINT AccountTableFK1")
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany ADD CONSTRAINT AccountCompanyFK1 FOREIGN KEY (CompanyCode) REFERENCES Company(Code)")
        End If

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany DROP CONSTRAINT AccountTableFK2")
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany ADD CONSTRAINT AccountCompanyFK2 FOREIGN KEY (Account_CompanyCode,Account_Code) REFERENCES Account(CompanyCode, Code)")
        End If

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany DROP CONSTRAINT AccountTablePK")
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE AccountCompany ADD CONSTRAINT AccountCompanyPK PRIMARY KEY(CompanyCode,Account_CompanyCode, Account_Code)")
        End If

        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket7_FK FOREIGN KEY " & _
                                        " (DuplicatePrintingFormat_CompanyCode, DuplicatePrintingFormat_Code) " & _
                                        "REFERENCES PrintingFormat (CompanyCode, Code)")

        'need to add Duplicate.PFType
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Duplicate DROP CONSTRAINT Duplicate_PK")
        ' The primary key is rebuilt under the same name with PFType as its fourth column, and the
        ' ADD runs whatever the DROP returned.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE Duplicate ADD CONSTRAINT Duplicate_PK PRIMARY KEY (Company_Code,PrintingFormat_CompanyCode, PrintingFormat_Code,PFType)")

        lOk = lGDataGVMDB.ExtendColumn("Geski", "ResettingPassword", "varchar(50) not null")
        ' CashDesk.IsAutomat is dropped. Both indexes that follow are dropped and created again
        ' under their old names with the columns listed here.
        lOk = lGDataGVMDB.DropColumn("CashDesk", "IsAutomat")
        lOk = lGDataGVMDB.DropIndex("PaymentTypeMoreInfo", "IPaymentTypeMoreInfo1")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IPaymentTypeMoreInfo1 on PaymentTypeMoreInfo(PaymentType_CompanyCode,PaymentType_Code)")
        lOk = lGDataGVMDB.DropIndex("ContractCustomer", "IContractCustomer2")
        lOk = lGDataGVMDB.ExecuteQuery("CREATE INDEX IContractCustomer2 on ContractCustomer(Group_CompanyCode,Group_Type,Group_Code)")

        ' AReloadEnabled and AExtensionEnabled default to False and become True for desks that
        ' already name a reload or extension price group. Each UPDATE runs only when its column
        ' was added.
        lOk = lGDataGVMDB.AddColumn("CashDesk", "AReloadEnabled", "bit not null", "0", Nothing)
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("UPDATE CashDesk SET AReloadEnabled=" & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType) & " WHERE AutomatReloadPriceGroupCode IS NOT NULL")
        End If
        lOk = lGDataGVMDB.AddColumn("CashDesk", "AExtensionEnabled", "bit not null", "0", Nothing)
        If lOk Then
            lOk = lGDataGVMDB.ExecuteQuery("UPDATE CashDesk SET AExtensionEnabled=" & New GBasic.GBBoolean(True).VBtoSQL(lGDataGVMDB.BaseType) & " WHERE AutomatExtensionPriceGroupCode IS NOT NULL")
        End If

        ' The paylater filter points to a TGroup through company, group type and code, matching
        ' the (CompanyCode, GroupType_Code, Code) columns named in CashDesk3_FK.
        lOk = lGDataGVMDB.AddColumn("CashDesk", "APayLaterEnabled", "bit not null", "0", Nothing)
        lOk = lGDataGVMDB.AddColumn("CashDesk", "APayLaterFilter_CompanyCode", "char(5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("CashDesk", "APayLaterFilter_GroupType", "char(5) null", Nothing, Nothing)
        lOk = lGDataGVMDB.AddColumn("CashDesk", "APayLaterFilter_Code", "char(5) null", Nothing, Nothing)
        ' This foreign key is attempted whatever the four AddColumn calls returned.
        lOk = lGDataGVMDB.ExecuteQuery("ALTER TABLE CashDesk ADD CONSTRAINT CashDesk3_FK FOREIGN KEY (APayLaterFilter_CompanyCode,APayLaterFilter_GroupType,APayLaterFilter_Code) REFERENCES TGroup (CompanyCode,GroupType_Code,Code)")

        ' The price-group company codes are filled with the company code read at the start of this
        ' method. They are set only on desks that already name a reload or extension price group.
        If Not lCompanyCode.Value = "" Then
            lSQL = "UPDATE CashDesk SET AReloadPGroup_CompanyCode=" & lCompanyCode.VBtoSQL()
            lSQL = lSQL & " WHERE AutomatReloadPriceGroupCode IS NOT NULL"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)

            lSQL = "UPDATE CashDesk SET AExtensionPGroup_CompanyCode=" & lCompanyCode.VBtoSQL()
            lSQL = lSQL & " WHERE AutomatExtensionPriceGroupCode IS NOT NULL"
            lOk = lGDataGVMDB.ExecuteQuery(lSQL)
        End If

        ' Adds the PAYLT group type. The value False is written directly into the SQL here rather
        ' than through GBBoolean.
        lSQL = "INSERT INTO GroupType (Code,Label,Exclusive) VALUES "
        lSQL = lSQL & " ('PAYLT','Paylater Station',False)"
        lOk = lGDataGVMDB.ExecuteQuery(lSQL)

        lGDataGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' For every company code and every .xml template, writes the template as a system ActionPad
    ''' row whose Code and Label are both the file name without its extension. Example: Sale.xml for
    ''' company X becomes CompanyCode X, Code Sale, Label Sale and IsSystem 1, with every
    ''' $CompanyId$ in the XML replaced by X.
    ''' </summary>
    Private Sub UpdateSystemActionPads(ByVal gDataGVMDB As GVMDB)
        'START update systems ActionPads to add missing ones
        ' The template folder is scanned once per company code returned by GetAllCompanyCodes.
        For Each lCompanyId As String In GetAllCompanyCodes()
            Dim lDirectory As String = System.IO.Path.Combine(System.IO.Path.Combine(G7Path, "Model"), "ActionPad")
            If System.IO.Directory.Exists(lDirectory) Then
                Dim lFiles() As String = System.IO.Directory.GetFiles(lDirectory)
                For Each lFile As String In lFiles
                    ' String.Compare without options is case-sensitive, so a template with an
                    ' upper-case .XML extension is skipped.
                    If String.Compare(System.IO.Path.GetExtension(lFile), ".xml") = 0 Then
                        ' The lookup is by company and Code. A matching row is deleted and
                        ' re-inserted from the template with its own CompanyCode.
                        Dim lSQL As String = "SELECT [CompanyCode], [Code] FROM [ActionPad] WHERE [CompanyCode]" _
                            & GBasic.GBString.VBtoSQLEgal(lCompanyId) & " AND [Code]" _
                            & GBasic.GBString.VBtoSQLEgal(System.IO.Path.GetFileNameWithoutExtension(lFile))
                        Dim lRsInner As GBasic.GMDBResultSet = Nothing
                        Dim lRowsInner As Integer = 0
                        ' The update path runs only when the query succeeds with at least one row.
                        ' Otherwise the result set, if any, is closed and a new row is inserted.
                        If gDataGVMDB.ExecuteQueryWithResult(lSQL, lRsInner, lRowsInner) AndAlso lRowsInner > 0 Then
                            While Not lRsInner.EOF
                                ' The file is read again for each matching row, and the macro is
                                ' replaced with that row's CompanyCode converted from its SQL
                                ' value.
                                Dim lNewXML As String = System.IO.File.ReadAllText(lFile).Replace(cCompanyIdMacro, GBasic.GBString.ConvertFromSQL(lRsInner.rdoColumns("CompanyCode").Value))
                                lSQL = "DELETE FROM [ActionPad] WHERE [CompanyCode]" _
                                    & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(lRsInner.rdoColumns("CompanyCode").Value)) _
                                        & " AND [Code]" & GBasic.GBString.VBtoSQLEgal(System.IO.Path.GetFileNameWithoutExtension(lFile))
                                gDataGVMDB.ExecuteQuery(lSQL)
                                lSQL = "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) VALUES(" _
                                    & GBString.VBtoSQL(GBasic.GBString.ConvertFromSQL(lRsInner.rdoColumns("CompanyCode").Value)) & "," _
                                        & GBString.VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(lFile)) & "," _
                                            & GBString.VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(lFile)) & "," _
                                               & GBString.VBtoSQL(lNewXML) & ",1)"
                                gDataGVMDB.ExecuteQuery(lSQL)
                                lRsInner.MoveNext()
                            End While
                            If lRsInner IsNot Nothing Then
                                lRsInner.Close()
                            End If
                        Else
                            If lRsInner IsNot Nothing Then lRsInner.Close()
                            'replace companyId value into the file content before inserting the new row
                            Dim lXML As String = System.IO.File.ReadAllText(lFile).Replace(cCompanyIdMacro, lCompanyId)
                            lSQL = "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) VALUES(" _
                                & GBString.VBtoSQL(lCompanyId) & "," & GBString.VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(lFile)) _
                                    & "," & GBString.VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(lFile)) & "," _
                                        & GBString.VBtoSQL(lXML) & ",1)"
                            gDataGVMDB.ExecuteQuery(lSQL)
                        End If
                    End If
                Next
            End If
        Next
        'END update systems ActionPads to add missing ones
    End Sub

    ''' <summary>
    ''' Rewrites the XMLDescription of every ActionPad row. Text that does not start with &lt; and
    ''' end with &gt; (other than exactly Empty) is trimmed to its outer markup, and then each old
    ''' ActionId in actionIdsToUpdate is replaced with its new value. A row is written back only
    ''' when one of these steps changed it.
    ''' </summary>
    Private Sub UpdateActionPadActionId(ByVal actionIdsToUpdate As Dictionary(Of String, String), ByVal gDataGVMDB As GVMDB)
        Dim lOk As Boolean
        Dim lSQL As String = "SELECT * FROM [ActionPad]"
        Dim lRS As GBasic.GMDBResultSet = Nothing
        Dim lRows As Integer = 0
        lOk = gDataGVMDB.ExecuteQueryWithResult(lSQL, lRS, lRows)
        If Not lOk Then
            Exit Sub
        End If
        ' A query that succeeds with no rows closes the result set and returns without writing
        ' anything.
        If lRows <= 0 Then
            If lRS IsNot Nothing Then lRS.Close()
            Exit Sub
        End If
        ' Each row is processed while the SELECT result set stays open, and its UPDATE runs on the
        ' same connection before MoveNext.
        While Not lRS.EOF()
            Dim lIsChangeDone As Boolean = False

            Dim lXMLDesc As String = GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("XMLDescription").Value)
            If Not (lXMLDesc.StartsWith("<") AndAlso lXMLDesc.EndsWith(">")) Then
                ' The literal text Empty is kept as it is. Any other value without enclosing
                ' brackets is marked changed even when trimming leaves it the same, so it is
                ' written back.
                If String.Compare(lXMLDesc, "Empty") <> 0 Then
                    lIsChangeDone = True
                    lXMLDesc = lXMLDesc.Trim()
                    ' This keeps the span from the first "<" to the last ">". Example: "  x<Pad/>y
                    ' " trims to "x<Pad/>y"; IndexOf("<") is 1 and LastIndexOf(">") is 6, so the
                    ' length is 6-1+1=6 and the result is "<Pad/>". Without a "<" before the last
                    ' ">" the trimmed text stays as it is.
                    Dim lStartIndex As Integer = lXMLDesc.IndexOf("<")
                    Dim lEndIndex As Integer = lXMLDesc.LastIndexOf(">")
                    If lStartIndex >= 0 AndAlso lEndIndex > lStartIndex Then lXMLDesc = lXMLDesc.Substring(lStartIndex, lEndIndex - lStartIndex + 1)
                End If
            End If
            For Each lKeyValue As String In actionIdsToUpdate.Keys
                ' The pattern includes both quotes, so the key ShowOrder matches
                ' ActionId="ShowOrder" but not ActionId="ShowOrdersObjectPad".
                Dim lOldString As String = "ActionId=""" & lKeyValue & """"
                If ContainsCaseInsensitive(lXMLDesc, lOldString) Then
                    Dim lNewString As String = "ActionId=""" & actionIdsToUpdate(lKeyValue) & """"
                    ' The old text is used as a regular expression; the keys hold only letters, so
                    ' they match literally, and IgnoreCase mirrors the ContainsCaseInsensitive
                    ' test. Example: actionid="showorder" becomes ActionId="ShowOrdersObjectPad".
                    lXMLDesc = Regex.Replace(lXMLDesc, lOldString, lNewString, RegexOptions.IgnoreCase)
                    lIsChangeDone = True
                End If
            Next
            If lIsChangeDone Then
                ' The row is located by the CompanyCode and Code of the current record.
                lSQL = "UPDATE [ActionPad] SET [XMLDescription]" _
                    & GBasic.GBString.VBtoSQLEgal(lXMLDesc) & " WHERE [CompanyCode]" _
                        & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("CompanyCode").Value)) _
                         & " AND [Code]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("Code").Value))
                gDataGVMDB.ExecuteQuery(lSQL)
            End If
            lRS.MoveNext()
        End While
        If lRS IsNot Nothing Then
            lRS.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites keyboard key references in the XML of every ActionPad row. Each
    ''' StringDictionaryEntry with Key referenceids whose Value is the name of a Keys value in the
    ''' table below gets the code-point form built by GetHexaString. Example: Value="NumPad1" maps
    ''' to the character 1 and becomes Value="U+0031;1". The bracket clean-up and the write-back
    ''' work as in UpdateActionPadActionId.
    ''' </summary>
    Private Sub UpdateActionPadKeyboardKeys(ByVal gDataGVMDB As GVMDB)
        Dim lOk As Boolean
        Dim lSQL As String = "SELECT * FROM [ActionPad]"
        Dim lRS As GBasic.GMDBResultSet = Nothing
        Dim lRows As Integer = 0
        Dim lKey As Keys
        lOk = gDataGVMDB.ExecuteQueryWithResult(lSQL, lRS, lRows)
        If Not lOk Then
            Exit Sub
        End If
        If lRows <= 0 Then
            If lRS IsNot Nothing Then lRS.Close()
            Exit Sub
        End If

        ' Keys are the names produced by Keys.ToString, and the values are the characters or key
        ' names written into the XML instead. Dictionary.Add throws when a name is added twice, so
        ' each key name must appear only once in this table.
        Dim lDictionary As New Dictionary(Of String, String)
        lDictionary.Add(Keys.NumPad0.ToString, "0")
        lDictionary.Add(Keys.NumPad1.ToString, "1")
        lDictionary.Add(Keys.NumPad2.ToString, "2")
        lDictionary.Add(Keys.NumPad3.ToString, "3")
        lDictionary.Add(Keys.NumPad4.ToString, "4")
        lDictionary.Add(Keys.NumPad5.ToString, "5")
        lDictionary.Add(Keys.NumPad6.ToString, "6")
        lDictionary.Add(Keys.NumPad7.ToString, "7")
        lDictionary.Add(Keys.NumPad8.ToString, "8")
        lDictionary.Add(Keys.NumPad9.ToString, "9")
        lDictionary.Add(Keys.Delete.ToString, "Delete")
        lDictionary.Add(Keys.Decimal.ToString, "Decimal")
        lDictionary.Add(Keys.Subtract.ToString, "-")
        lDictionary.Add(Keys.A.ToString, "a")
        lDictionary.Add(Keys.B.ToString, "b")
        lDictionary.Add(Keys.C.ToString, "c")
        lDictionary.Add(Keys.D.ToString, "d")
        lDictionary.Add(Keys.E.ToString, "e")
        lDictionary.Add(Keys.F.ToString, "f")
        lDictionary.Add(Keys.G.ToString, "g")
        lDictionary.Add(Keys.H.ToString, "h")
        lDictionary.Add(Keys.I.ToString, "i")
        lDictionary.Add(Keys.J.ToString, "j")
        lDictionary.Add(Keys.K.ToString, "k")
        lDictionary.Add(Keys.L.ToString, "l")
        lDictionary.Add(Keys.M.ToString, "m")
        lDictionary.Add(Keys.N.ToString, "n")
        lDictionary.Add(Keys.O.ToString, "o")
        lDictionary.Add(Keys.P.ToString, "p")
        lDictionary.Add(Keys.Q.ToString, "q")
        lDictionary.Add(Keys.R.ToString, "r")
        lDictionary.Add(Keys.S.ToString, "s")
        lDictionary.Add(Keys.T.ToString, "t")
        lDictionary.Add(Keys.U.ToString, "u")
        lDictionary.Add(Keys.V.ToString, "v")
        lDictionary.Add(Keys.W.ToString, "w")
        lDictionary.Add(Keys.X.ToString, "x")
        lDictionary.Add(Keys.Y.ToString, "y")
        lDictionary.Add(Keys.Z.ToString, "z")
        ' Combined keys are built with Or, so the dictionary key is whatever Keys.ToString prints
        ' for the combined value, a comma-separated flag list where the value decomposes into
        ' named flags.
        lKey = Keys.E Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "€")
        lKey = Keys.A Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "@")
        lDictionary.Add(Keys.Clear.ToString, "Clear")
        lDictionary.Add(Keys.Space.ToString, " ")
        lDictionary.Add(Keys.Capital.ToString, "CapsLock")
        lDictionary.Add(Keys.Add.ToString, "+")
        lDictionary.Add(Keys.Multiply.ToString, "*")
        lDictionary.Add(Keys.Divide.ToString, "/")
        lDictionary.Add(Keys.OemBackslash.ToString, "<")
        lKey = Keys.OemBackslash Or Keys.Shift
        lDictionary.Add(lKey.ToString, ">")
        lKey = Keys.OemPeriod Or Keys.Shift
        lDictionary.Add(lKey.ToString, ".")
        lKey = Keys.Oemcomma Or Keys.Shift
        lDictionary.Add(lKey.ToString, "?")
        lDictionary.Add(Keys.Oem8.ToString, "!")
        lDictionary.Add(Keys.D8.ToString, "_")
        lKey = Keys.D3 Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "#")
        lDictionary.Add(Keys.D5.ToString, "(")
        lDictionary.Add(Keys.OemOpenBrackets.ToString, ")")
        lKey = Keys.D5 Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "[")
        lKey = Keys.OemOpenBrackets Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "]")
        lKey = Keys.F12 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "{")
        lKey = Keys.F14 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "}")
        lKey = Keys.D8 Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "\")
        lDictionary.Add(Keys.Oemplus.ToString, "=")
        lKey = Keys.D6 Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "|")
        lDictionary.Add(Keys.OemSemicolon.ToString, "$")
        lKey = Keys.Oemtilde Or Keys.Shift Or Keys.Control
        lDictionary.Add(lKey.ToString, "%")
        lDictionary.Add(Keys.OemQuestion.ToString, ":")
        lDictionary.Add(Keys.OemPeriod.ToString, ";")
        lDictionary.Add(Keys.D1.ToString, "&")
        lDictionary.Add(Keys.D4.ToString, "'")
        lDictionary.Add(Keys.D3.ToString, """")
        lKey = Keys.OemCloseBrackets
        lDictionary.Add(lKey.ToString, "â")
        lKey = Keys.R Or Keys.F17 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "ê")
        lKey = Keys.W Or Keys.F17 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "î")
        lKey = Keys.OemBackslash Or Keys.Alt
        lDictionary.Add(lKey.ToString, "ô")
        lKey = Keys.Multiply Or Keys.F17 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "û")
        lKey = Keys.X Or Keys.F17 Or Keys.Alt
        lDictionary.Add(lKey.ToString, "ï")
        lDictionary.Add(Keys.D0.ToString, "à")
        lDictionary.Add(Keys.D7.ToString, "è")
        lDictionary.Add(Keys.Oemtilde.ToString, "ù")
        lDictionary.Add(Keys.D2.ToString, "é")
        lDictionary.Add(Keys.D9.ToString, "ç")

        While Not lRS.EOF()
            Dim lIsChangeDone As Boolean = False

            Dim lXMLDesc As String = GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("XMLDescription").Value)

            ' This is the same bracket clean-up as in UpdateActionPadActionId: text other than
            ' Empty that is not already enclosed in < and > is trimmed to its outer markup and
            ' marked for write-back.
            If Not (lXMLDesc.StartsWith("<") AndAlso lXMLDesc.EndsWith(">")) Then
                If String.Compare(lXMLDesc, "Empty") <> 0 Then
                    lIsChangeDone = True
                    lXMLDesc = lXMLDesc.Trim()
                    Dim lStartIndex As Integer = lXMLDesc.IndexOf("<")
                    Dim lEndIndex As Integer = lXMLDesc.LastIndexOf(">")
                    If lStartIndex >= 0 AndAlso lEndIndex > lStartIndex Then lXMLDesc = lXMLDesc.Substring(lStartIndex, lEndIndex - lStartIndex + 1)
                End If
            End If
            For Each lKeyValue As String In lDictionary.Keys
                ' The entry is matched with its exact spacing, including the space before />, so
                ' other spellings of the same entry are not converted.
                Dim lOldString As String = "<StringDictionaryEntry Key=""referenceids"" Value=""" & lKeyValue & """ />"
                If ContainsCaseInsensitive(lXMLDesc, lOldString) Then
                    ' Example: Value="A" maps to "a" and becomes Value="U+0061;a".
                    Dim lNewString As String = "<StringDictionaryEntry Key=""referenceids"" Value=""" & GetHexaString(lDictionary(lKeyValue)) & """ />"
                    lXMLDesc = Regex.Replace(lXMLDesc, lOldString, lNewString, RegexOptions.IgnoreCase)
                    lIsChangeDone = True
                End If
            Next
            If lIsChangeDone Then
                lSQL = "UPDATE [ActionPad] SET [XMLDescription]" _
                    & GBasic.GBString.VBtoSQLEgal(lXMLDesc) & " WHERE [CompanyCode]" _
                        & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("CompanyCode").Value)) _
                         & " AND [Code]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(lRS.rdoColumns("Code").Value))
                gDataGVMDB.ExecuteQuery(lSQL)
            End If
            lRS.MoveNext()
        End While
        If lRS IsNot Nothing Then
            lRS.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds the text stored for a key: "U+", four upper-case hex digits of the first character's
    ''' code, a semicolon, then a display name. Example: for "a" AscW gives 97, which is hex 0061,
    ''' so the result is "U+0061;a". Delete, Clear, BackSpace, CapsLock and Decimal get fixed code
    ''' points, and the four bracket characters get a spelled-out name instead of the character
    ''' itself.
    ''' </summary>
    Private Function GetHexaString(ByVal c As String) As String
        Dim lSeparator As String = ";"
        Select Case c
            Case "Delete"
                Return "U+007F" & lSeparator & "Delete"
            Case "Clear"
                Return "U+239A" & lSeparator & "Clear"
            Case "Space"
                ' Reached only with the word Space. The table in UpdateActionPadKeyboardKeys maps
                ' the space bar to " ", which takes the Case Else branch and gives U+0020 followed
                ' by a semicolon and a space.
                Return "U+" & AscW(" "c).ToString("X4") & lSeparator & "Space"
            Case "BackSpace"
                Return "U+0008" & lSeparator & "BackSpace"
            Case "CapsLock"
                Return "U+21EA" & lSeparator & "CapsLock"
            Case "Decimal"
                Return "U+002E" & lSeparator & "Decimal"
            Case "{"
                Return "U+" & AscW(c).ToString("X4") & lSeparator & "LeftCurlyBracket"
            Case "}"
                Return "U+" & AscW(c).ToString("X4") & lSeparator & "RightCurlyBracket"
            Case "<"
                Return "U+" & AscW(c).ToString("X4") & lSeparator & "LowerThan"
            Case ">"
                Return "U+" & AscW(c).ToString("X4") & lSeparator & "GreaterThan"
            ' For a multi-character value AscW reads only the first character, so a name not
            ' listed above would be coded by its first letter.
            Case Else
                Return "U+" & AscW(c).ToString("X4") & lSeparator & c
        End Select
    End Function

    ''' <summary>
    ''' Object types whose label tables are moved into LocalizedLabel, where the number becomes
    ''' LocalizedLabel.Type. For types other than ETicket and ECompany, the source table name is the
    ''' member name without its leading E plus Label; EPriceGroup, for example, gives
    ''' PriceGroupLabel.
    ''' </summary>
    Private Enum EInventoryObjectType
        ETicket = 0
        EMoreInfo = 1
        EUnit = 2
        ECustomerType = 3
        ECompany = 4
        EPriceGroup = 5
        EProductType = 6
    End Enum

    ''' <summary>
    ''' Copies every row of one label table into LocalizedLabel and then drops the source table. The
    ''' SELECTs alias their columns so that every row exposes CompanyCode, Code, Language, Label and
    ''' Unit. CompanyLabel uses its CompanyCode as Code and 0 as Unit, TicketLabel uses MinUnit as
    ''' Unit, and the remaining tables use 0.
    ''' </summary>
    Private Sub TransfertLocalizedLabel(ByVal mdb As GVMDB, ByVal [Type] As EInventoryObjectType)
        Dim Label As GBasic.GBString
        Dim CommonLabelTableName As String
        Dim Rs As GBasic.GMDBResultSet = Nothing
        Dim Language As Integer
        Dim Code As GBasic.GBString
        Dim CompanyCode As GBasic.GBString
        Dim Rows As Integer
        Dim Ok As Boolean

        CompanyCode = New GBasic.GBString
        Code = New GBasic.GBString
        Label = New GBasic.GBString

        If [Type] = EInventoryObjectType.ECompany Then
            CommonLabelTableName = "CompanyLabel"
            Ok = mdb.ExecuteQueryWithResult("SELECT CompanyCode, CompanyCode as Code, Language, Label, 0 as Unit FROM CompanyLabel", Rs, Rows)
        ElseIf [Type] = EInventoryObjectType.ETicket Then
            CommonLabelTableName = "TicketLabel"
            Ok = mdb.ExecuteQueryWithResult("SELECT CompanyCode, Code, Language, Label, MinUnit as Unit FROM TicketLabel", Rs, Rows)
        Else
            ' Substring(1) drops the leading E, so EUnit becomes UnitLabel and ECustomerType
            ' becomes CustomerTypeLabel.
            CommonLabelTableName = [Enum].GetName(GetType(EInventoryObjectType), [Type]).Substring(1) & "Label"
            Ok = mdb.ExecuteQueryWithResult("SELECT CompanyCode, Code, Language, 0 as Unit, Label FROM " & CommonLabelTableName, Rs, Rows)
        End If

        If Ok Then
            While Not Rs.EOF
                ' The three GBString holders are reused for every row, and SQLToVB overwrites
                ' their values before each INSERT.
                CompanyCode.SQLToVB(Rs.rdoColumns("CompanyCode").Value)
                Code.SQLToVB(Rs.rdoColumns("Code").Value)
                Label.SQLToVB(Rs.rdoColumns("Label").Value)
                Language = CInt(Rs.rdoColumns("Language").Value)
                Dim Unit As Integer = CInt(Rs.rdoColumns("Unit").Value)
                ' Type is stored as the enum's number, so a TicketLabel row gets Type 0 and a
                ' ProductTypeLabel row gets Type 6.
                Ok = mdb.ExecuteQuery(String.Format("INSERT INTO LocalizedLabel (CompanyCode, Code, Unit, Language, Type, Label) VALUES ({0},{1},{2},{3},{4},{5})", CompanyCode.VBtoSQL(), Code.VBtoSQL(), Unit, Language, CInt([Type]), Label.VBtoSQL()))
                Rs.MoveNext()
            End While

            If Rs IsNot Nothing Then
                Rs.Close()
            End If

            ' to avoid dao error "the table already open"
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' The source table is dropped once the SELECT succeeded, whatever the individual
            ' INSERTs returned. When the SELECT fails, the table stays and nothing is copied.
            Ok = mdb.ExecuteQuery("DROP TABLE " & CommonLabelTableName)

        End If
    End Sub

    ''' <summary>
    ''' Converts the two client databases named by GGClient and GGClientLocal in the machine-local
    ''' GGClient.ini. Each pass is gated by IsUpdatable(VERSION) and stamped with VERSION at its
    ''' end.
    ''' </summary>
    Private Sub UpdateGGClient()
        Dim lOkUpdate As Boolean
        Dim i, j As Short
        Dim lSQL As String
        Dim lPaymentOrderTableName As String
        Dim lConfig As New GBasic.GConfig
        Dim lOk As Boolean
        Dim lDSN As String = ""
        Dim lTableName As String
        Dim lType As String

        Dim lGVMDB As GVMDB

        ' The array is declared with upper bound 2 and filled from index 1, so the loop uses
        ' entries 1 and 2 and entry 0 stays unused.
        Dim lDSNList(2) As String

        lDSNList(1) = "GGClient"
        lDSNList(2) = "GGClientLocal"
        lConfig.Init(GLocalPath & "\LocalIni\GGClient.ini")

        For i = 1 To 2

            lGVMDB = New GVMDB
            lOk = lConfig.ReadString("LocalDatabase", lDSNList(i), "", lDSN, False)
            If lOk Then
                lOk = lGVMDB.Init(lDSN)
            End If
            ' A missing key or a failed open for the first DSN ends the loop, so GGClientLocal is
            ' not processed either.
            If Not lOk Then
                Exit For
            End If

            If lGVMDB.IsUpdatable(VERSION) Then
                lTableName = ""
                ' The Select Case turns j into a table name, and the four order tables receive
                ' identical changes.
                For j = 1 To 4
                    Select Case j
                        Case 1
                            lTableName = "CurrentOrder"
                        Case 2
                            lTableName = "CancelOrder"
                        Case 3
                            lTableName = "EditOrder"
                        Case 4
                            lTableName = "ArchiveOrder"
                    End Select
                    ' Each order table gets contract-customer columns and a Voucher column. When
                    ' adding Voucher fails, the existing column is widened to Varchar(50) instead.
                    lOk = lGVMDB.AddColumn(lTableName, "ContractCustomer_Code", "char(5) null", Nothing, Nothing)
                    lOk = lGVMDB.AddColumn(lTableName, "ContractCustomer_CompanyCode", "char(5) null", Nothing, Nothing)
                    lOk = lGVMDB.AddColumn(lTableName, "Voucher", "Varchar(50) null", Nothing, Nothing)

                    ' lOk here reflects only the Voucher AddColumn, since each call overwrites it.
                    If Not lOk Then
                        lOk = lGVMDB.ExtendColumn(lTableName, "Voucher", "Varchar(50) null")
                    End If

                Next
                For j = 1 To 4
                    Select Case j
                        Case 1
                            lTableName = "CancelPaymentOrder"
                        Case 2
                            lTableName = "EncashPaymentOrder"
                        Case 3
                            lTableName = "ArchivePaymentOrder"
                        Case 4
                            lTableName = "CurrentPaymentOrder"
                    End Select

                    lOk = lGVMDB.AddColumn(lTableName, "ContractCustomer_Code", "char(5) null", Nothing, Nothing)
                    lOk = lGVMDB.AddColumn(lTableName, "ContractCustomer_CompanyCode", "char(5) null", Nothing, Nothing)
                Next
                ' lOkUpdate is overwritten by each call, and only its last value is tested, at the
                ' ReportCriteria step further down.
                lOkUpdate = lGVMDB.ExtendColumn("ClientSaleOperation", "Voucher", "Varchar(50) null")
                lOkUpdate = lGVMDB.ExtendColumn("ClientPaymentOperation", "Voucher", "Varchar(50) null")
                lOkUpdate = lGVMDB.ExtendColumn("Client", "CExternalRef", "varchar(128) null")
                lOkUpdate = lGVMDB.ExtendColumn("tmpCashDeskModel", "Label", "varchar(64) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOCurrentOrder", "TicketLabel", "varchar(64) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOCancelOrder", "TicketLabel", "varchar(64) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOEditOrder", "TicketLabel", "varchar(64) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOArchiveOrder", "TicketLabel", "varchar(64) null")
                lOkUpdate = lGVMDB.ExtendColumn("MoreInfoAutorised", "Label", "varchar(64) not null")

                ' tmpCurrency and tmpInfoLabel each get their primary key only after their CREATE
                ' TABLE succeeded, and the outcome for each table is logged.
                lSQL = "CREATE TABLE tmpCurrency (CompanyCode char(5) not null, "
                lSQL = lSQL & "Code char(5) not null, CodeAlpha char(4) not null, Format char(32) not null)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                If lOk Then
                    If lOk Then
                        lSQL = "ALTER TABLE tmpCurrency ADD CONSTRAINT tmpCurrency_PK PRIMARY KEY (CompanyCode,Code)"
                        lOk = lGVMDB.ExecuteQuery(lSQL)
                    End If
                    If lOk Then
                        WriteLog("UpdateGGClient: Create tmpCurrency table succeeded!")
                    Else
                        WriteLog("UpdateGGClient: Add tmpCurrency constraint failed!")
                    End If
                Else
                    WriteLog("UpdateGGClient: Create tmpCurrency table failed!")
                End If


                lOkUpdate = lGVMDB.AddColumn("Family", "Empty", "bit not null", "0", Nothing)

                'Obsolete table
                lOkUpdate = lGVMDB.ExecuteQuery("DROP TABLE tmpInfoListItem")
                lOkUpdate = lGVMDB.ExecuteQuery("DROP TABLE tmpCashDeskModel")

                'create table tmpInfoLabel
                Select Case lGVMDB.BaseType
                    Case EDBDriverType.EDBDriverTypeAccess
                        lType = "byte"
                    Case Else
                        lType = "tinyint"
                End Select
                ' InfoType uses the same byte or tinyint choice by driver as in UpdateGData.
                lSQL = "CREATE TABLE tmpInfoLabel (InfoType " & lType & " not null, CompanyCode char(5) not null, InfoList_Code char(5) not null, "
                lSQL = lSQL & "Code char(5) not null, Label varchar(64) not null)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                If lOk Then
                    If lOk Then
                        lSQL = "ALTER TABLE tmpInfoLabel ADD CONSTRAINT InfoLabel_PK PRIMARY KEY (InfoType,InfoList_Code,CompanyCode,Code)"
                        lOk = lGVMDB.ExecuteQuery(lSQL)
                    End If

                    If lOk Then
                        WriteLog("UpdateGGClient: Create tmpInfoLabel table succeeded!")
                    Else
                        WriteLog("UpdateGGClient: Add tmpInfoLabel constraint failed!")
                    End If
                Else
                    WriteLog("UpdateGGClient: Create tmpInfoLabel table failed!")
                End If

                'add code tmpUnitValues
                lOkUpdate = lGVMDB.ExecuteQuery("ALTER TABLE tmpUnitValues DROP CONSTRAINT UnitValues_PK")
                ' The tmpUnitValues key is dropped before Code is widened, and it is re-added on
                ' (CompanyCode, Code) after the TicketCode widenings.
                lOkUpdate = lGVMDB.ExtendColumn("tmpUnitValues", "Code", "char(5) not null")

                'add code TicketCode
                lOkUpdate = lGVMDB.ExtendColumn("ClientSaleOperation", "TicketCode", "char(5) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOCurrentOrder", "TicketCode", "char(5) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOCancelOrder", "TicketCode", "char(5) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOEditOrder", "TicketCode", "char(5) null")
                lOkUpdate = lGVMDB.ExtendColumn("SOArchiveOrder", "TicketCode", "char(5) null")


                'Redefine the table, add TicketCode Key
                lOkUpdate = lGVMDB.ExecuteQuery("ALTER TABLE tmpUnitValues ADD CONSTRAINT UnitValues_PK PRIMARY KEY (CompanyCode,Code)")

                WriteLog("UpdateGGClient (Replace -1 by 0 for BadgeHisto.UnpaidCard)")
                lSQL = "UPDATE [BadgeHisto] SET [UnpaidCard]=" & GBasic.GBBoolean.VBtoSQL(False, lGVMDB.BaseType)
                lSQL = lSQL & " WHERE [UnpaidCard]=" & GBasic.GBBoolean.VBtoSQL(True, lGVMDB.BaseType)
                lOk = lGVMDB.ExecuteQuery(lSQL)
                If lOk Then
                    WriteLog("UpdateGGClient (Replace -1 by 0 for BadgeHisto.UnpaidCard) succeeded!")
                Else
                    WriteLog("UpdateGGClient (Replace -1 by 0 for BadgeHisto.UnpaidCard) failed!")
                End If

                ' lOkUpdate holds the result of the tmpUnitValues ADD CONSTRAINT just above, so
                ' ReportCriteria.Label is added only when that key was re-created.
                If lOkUpdate Then
                    lOkUpdate = lGVMDB.AddColumn("ReportCriteria", "Label", "char(64) null", Nothing, Nothing)
                End If

                'Add conversion for SO_OrderInformation table (TicketPaymentMode column)
                lPaymentOrderTableName = ""

                ' Creates one payment-information table per payment order table, paired by the
                ' Select Case: PMICurrent with CurrentPaymentOrder, PMICancel with
                ' CancelPaymentOrder, PMIEncash with EncashPaymentOrder and PMIArchive with
                ' ArchivePaymentOrder. Each gets a primary key on company, payment code and
                ' InternalRef and a foreign key to its paired table, each step only after the
                ' previous one succeeded.
                For j = 1 To 4

                    Select Case j
                        Case 1
                            lTableName = "PMICurrent"
                            lPaymentOrderTableName = "CurrentPaymentOrder"
                        Case 2
                            lTableName = "PMICancel"
                            lPaymentOrderTableName = "CancelPaymentOrder"
                        Case 3
                            lTableName = "PMIEncash"
                            lPaymentOrderTableName = "EncashPaymentOrder"
                        Case 4
                            lTableName = "PMIArchive"
                            lPaymentOrderTableName = "ArchivePaymentOrder"
                    End Select

                    lSQL = "CREATE TABLE " & lTableName & " (CompanyCode char(5) not null, "
                    lSQL = lSQL & "Payment_Code char(14) not null, InternalRef float not null, MoreInfoCompanyCode char(5) not null,"
                    lSQL = lSQL & "MoreInfoCode char(5) not null, Info varchar(128) not null, NumOrder smallint not null)"
                    lOk = lGVMDB.ExecuteQuery(lSQL)
                    If lOk Then
                        If lOk Then
                            lSQL = "ALTER TABLE " & lTableName & " ADD CONSTRAINT  " _
                            & lTableName & "_PK PRIMARY KEY (CompanyCode,Payment_Code,InternalRef)"
                            lOk = lGVMDB.ExecuteQuery(lSQL)
                        End If
                        If lOk Then
                            lSQL = "ALTER TABLE " & lTableName & " ADD CONSTRAINT  " _
                            & lTableName & "_FK FOREIGN KEY (CompanyCode,Payment_Code) REFERENCES " & lPaymentOrderTableName & "(CompanyCode,Code)"
                            lOk = lGVMDB.ExecuteQuery(lSQL)
                        End If
                    End If
                Next

                'Change Version Number
                lOk = lGVMDB.SetVersionNumber(VERSION)
            End If
            ' Dispose runs for every pass that reached this point, whether the gate let it convert
            ' or not.
            lGVMDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Copies the GACDTA.mdb model into the DB folder through CopyModel, with no version check.
    ''' </summary>
    Private Sub UpdateGACDTA()
        'Base installation
        CopyModel("DB", "GACDTA.mdb")
    End Sub

    Private Sub InstallGDTAImport()
        CopyModel("INI", "GDTAImport.ini")
    End Sub


    ''' <summary>
    ''' Converts every file matching *-*.mdb in Root, then calls itself for each subfolder that
    ''' GDirectory enumerates, so the whole tree under Root is handled. Each file is opened through
    ''' DAO and disposed in the Finally block, even when a statement throws.
    ''' </summary>
    Private Sub UpdateGSale(ByRef Root As String)
        Dim lOk As Boolean
        Dim lPath As String = String.Empty
        Dim lDirectory As New GBasic.GDirectory
        Dim lFiles() As String

        ' The pattern keeps only .mdb names that contain a hyphen, and other databases in the same
        ' folder are left alone.
        lFiles = System.IO.Directory.GetFiles(Root, "*-*.mdb")
        Dim lDB As String
        Dim gvmdbdao As GVMDBDAO
        Dim lSQL As String
        For Each lDB In lFiles
            gvmdbdao = New GVMDBDAO
            Try
                lOk = gvmdbdao.Init(lDB)
                If lOk Then
                    gvmdbdao.ExtendColumn("SOperation", "TicketLabel", "varchar(128) null")
                    gvmdbdao.ExtendColumn("SOperation", "TicketCode", "char(5) null")
                    gvmdbdao.ExtendColumn("SOperation", "Voucher", "varchar(50) null")
                    ' The two flags are added as BIT NOT NULL with no default, and the UPDATE
                    ' statements that follow set them to False on every row.
                    gvmdbdao.AddColumn("SOperation", "IssuingErrorsAlreadyCancelled", "BIT NOT NULL", Nothing, Nothing)
                    gvmdbdao.AddColumn("SOperation", "CancellationAlreadyDone", "BIT NOT NULL", Nothing, Nothing)

                    lSQL = "UPDATE SOperation SET IssuingErrorsAlreadyCancelled=False"
                    gvmdbdao.ExecuteQuery(lSQL)
                    lSQL = "UPDATE SOperation SET CancellationAlreadyDone=False"
                    gvmdbdao.ExecuteQuery(lSQL)

                    ' TemposkiNumber and its key are created without testing earlier results, and
                    ' the results of both statements are ignored.
                    lSQL = "CREATE TABLE TemposkiNumber"
                    lSQL = lSQL & "("
                    lSQL = lSQL & " CompanyCode CHAR(5) NOT NULL, "
                    lSQL = lSQL & " SCashState_InternalRef CHAR(39) NOT NULL, "
                    lSQL = lSQL & " TemposkiNumber CHAR(128) NOT NULL"
                    lSQL = lSQL & ")"
                    gvmdbdao.ExecuteQuery(lSQL)
                    lSQL = "ALTER TABLE TemposkiNumber " _
                    & "ADD CONSTRAINT TemposkiNumber_PK PRIMARY KEY (CompanyCode, SCashState_InternalRef, TemposkiNumber)"
                    gvmdbdao.ExecuteQuery(lSQL)

                End If
            Finally
                If gvmdbdao IsNot Nothing Then
                    gvmdbdao.Dispose()
                End If
            End Try
        Next

        ' The recursive call never assigns its ByRef Root parameter, so lPath is unchanged when
        ' FindNextSubDirectory continues the enumeration.
        lDirectory.Root = Root
        lOk = lDirectory.FindFirstSubDirectory(lPath)
        While (lOk)
            UpdateGSale(lPath)
            lOk = lDirectory.FindNextSubDirectory(lPath)
        End While
    End Sub

    ''' <summary>
    ''' Converts every invoicing database returned by GetGInvoicingDatabases(True). Each database is
    ''' gated by IsUpdatable(VERSION) and disposed inside the loop, gated or not.
    ''' </summary>
    Private Sub UpdateGInvoicing()
        Dim lGVMDB As GVMDB
        Dim lOk As Boolean

        For Each lGVMDB In GetGInvoicingDatabases(True)
            If lGVMDB.IsUpdatable(VERSION) Then
                lOk = lGVMDB.ExtendColumn("InvoiceDetail", "Voucher", "varchar(50) null")
                lOk = lGVMDB.ExtendColumn("SalePaymentDetail", "Voucher", "varchar(50) null")
                lOk = lGVMDB.ExtendColumn("AdjustmentOperation", "Voucher", "varchar(50) null")
                lOk = lGVMDB.ExtendColumn("InformationDetail", "Voucher", "varchar(50) null")

                ' The primary key is dropped, Voucher is widened, and the same key is re-added,
                ' since most engines refuse to alter a column that belongs to a key. InvoiceRide
                ' follows the same three steps for PermissionId.
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE InvoiceVoucher DROP CONSTRAINT InvoiceVoucher_PK")
                lOk = lGVMDB.ExtendColumn("InvoiceVoucher", "Voucher", "varchar(50) not null")
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE InvoiceVoucher ADD CONSTRAINT InvoiceVoucher_PK PRIMARY KEY (CompanyCode,Invoice_Code,Voucher)")

                lOk = lGVMDB.ExecuteQuery("ALTER TABLE InvoiceRide DROP CONSTRAINT InvoiceRide_PK")
                lOk = lGVMDB.ExtendColumn("InvoiceRide", "PermissionId", "char(64) not null")
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE InvoiceRide ADD CONSTRAINT InvoiceRide_PK PRIMARY KEY (RideDate,SerialNumber,PermissionId)")

                ' VERSION is stamped whatever the statements above returned.
                lOk = lGVMDB.SetVersionNumber(VERSION)
            End If
            lGVMDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Follows the per-database pattern of UpdateGInvoicing for the accounting databases returned
    ''' by GetGAccountDatabases(True).
    ''' </summary>
    Private Sub UpdateGAccount()
        Dim lOk As Boolean
        Dim lGVMDB As GVMDB
        Dim lSQL As String

        For Each lGVMDB In GetGAccountDatabases(True)
            If lGVMDB.IsUpdatable(VERSION) Then

                ' The four indexes over TicketCode are dropped before the column is widened and
                ' then re-created under the same names with the same columns. OrderOperation
                ' repeats this below.
                lOk = lGVMDB.DropIndex("SaleOperation", "ISaleOperation7")
                lOk = lGVMDB.DropIndex("SaleOperation", "ISaleOperation9")
                lOk = lGVMDB.DropIndex("SaleOperation", "ISaleOperation12")
                lOk = lGVMDB.DropIndex("SaleOperation", "ISaleOperation13")

                lOk = lGVMDB.ExtendColumn("SaleOperation", "TicketCode", "char(5) null")
                lOk = lGVMDB.ExtendColumn("OrderOperation", "Voucher", "varchar(50) null")
                lOk = lGVMDB.ExtendColumn("SaleOperation", "Voucher", "varchar(50) null")
                lOk = lGVMDB.ExtendColumn("PaymentOperation", "Voucher", "varchar(50) null")

                lSQL = "CREATE INDEX ISaleOperation7 on SaleOperation(TicketCode)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX ISaleOperation9 on SaleOperation(TicketCode,TicketUsage)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX ISaleOperation12 on SaleOperation(TicketCompanyCode,TicketCode,TicketMinUnit,Amount,Difference)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX ISaleOperation13 on SaleOperation(TicketCode,TicketMinUnit,PriceGroupCode,StartValidityDate)"
                lOk = lGVMDB.ExecuteQuery(lSQL)

                lOk = lGVMDB.DropIndex("OrderOperation", "IOrderOperation7")
                lOk = lGVMDB.DropIndex("OrderOperation", "IOrderOperation9")
                lOk = lGVMDB.DropIndex("OrderOperation", "IOrderOperation12")
                lOk = lGVMDB.DropIndex("OrderOperation", "IOrderOperation13")
                lOk = lGVMDB.ExtendColumn("OrderOperation", "TicketCode", "char(5) null")
                lSQL = "CREATE INDEX IOrderOperation7 on OrderOperation(TicketCode)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX IOrderOperation9 on OrderOperation(TicketCode,TicketUsage)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX IOrderOperation12 on OrderOperation(TicketCompanyCode,TicketCode,TicketMinUnit,Amount,Difference)"
                lOk = lGVMDB.ExecuteQuery(lSQL)
                lSQL = "CREATE INDEX IOrderOperation13 on OrderOperation(TicketCode,TicketMinUnit,PriceGroupCode,StartValidityDate)"
                lOk = lGVMDB.ExecuteQuery(lSQL)

                ' VERSION is stamped whatever the statements above returned.
                lOk = lGVMDB.SetVersionNumber(VERSION)
            End If
            lGVMDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Widens ManagementModel.Ticket_Code in GCMQ to char(5) not null. ReadString is given GCMQ as
    ''' the default DSN name.
    ''' </summary>
    Private Sub UpdateGCMQ()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GCMQ.ini")
        lOk = lConfig.ReadString("Database", "GCMQ", "GCMQ", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            lOk = lGVMDB.ExtendColumn("ManagementModel", "Ticket_Code", "char(5) not null")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Widens Contract.Ticket_Code in GDCBedDay to char(5), leaving it nullable.
    ''' </summary>
    Private Sub UpdateGDCBedDay()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GDCBedDay.ini")
        lOk = lConfig.ReadString("Database", "GDCBedDay", "GDCBedDay", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            lOk = lGVMDB.ExtendColumn("Contract", "Ticket_Code", "char(5) null")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Widens the ticket code columns of Article and tmpGroupTicket in GGArticle to char(5) not
    ''' null, both only after the open succeeded.
    ''' </summary>
    Private Sub UpdateGGArticle()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GGArticle.ini")
        lOk = lConfig.ReadString("Database", "GGArticle", "GGArticle", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            lOk = lGVMDB.ExtendColumn("Article", "TicketCode", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("tmpGroupTicket", "Ticket_Code", "char(5) not null")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Drops the rental indexes, widens TicketCode on Rental and RentalHisto, and creates the
    ''' indexes again. On RentalHisto, the indexes dropped as IRental1 to IRental3 are re-created as
    ''' IRentalHisto1 to IRentalHisto3.
    ''' </summary>
    Private Sub UpdateGGRental()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GGRental.ini")
        lOk = lConfig.ReadString("Database", "GGRental", "GGRental", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            lOk = lGVMDB.DropIndex("Rental", "IRental1")
            lOk = lGVMDB.DropIndex("RentalHisto", "IRental1")
            lOk = lGVMDB.DropIndex("RentalHisto", "IRental2")
            lOk = lGVMDB.DropIndex("RentalHisto", "IRental3")
            lOk = lGVMDB.ExtendColumn("Rental", "TicketCode", "char(5) not null") 'use only if managementmodel table don't have piTicketCode
            lOk = lGVMDB.ExtendColumn("RentalHisto", "TicketCode", "char(5) not null") 'use only if managementmodel table don't have piTicketCode
            lOk = lGVMDB.ExecuteQuery("CREATE INDEX IRental1 on Rental(CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,TicketCode,TicketMinUnit,ArticleCode)") 'use only if managementmodel table don't have piTicketCode
            lOk = lGVMDB.ExecuteQuery("CREATE INDEX IRentalHisto1 on RentalHisto (CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,TicketCode,TicketMinUnit,ArticleCode)") 'use only if managementmodel table don't have piTicketCode
            lOk = lGVMDB.ExecuteQuery("CREATE INDEX IRentalHisto2 on RentalHisto (CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,ArticleCode)")
            lOk = lGVMDB.ExecuteQuery("CREATE INDEX IRentalHisto3 on RentalHisto (CompanyCode,ClientCode,RealPayed)")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Retires the GSharedData database and provides a GSale DSN in its place. On SQL Server the
    ''' old database is deleted, a GSale database is created from the CGSale.JPA script, and a GSale
    ''' DSN is added or updated on the same server. On Access the old .mdb is deleted and a GSale
    ''' DSN points to GSale.mdb in the same folder. With neither, a GSale Access DSN under
    ''' GSharedPath is created unless a registry DSN named GSale already exists. The GSharedData
    ''' model and data files are then deleted, and finally the GSale.mdb model may be copied into
    ''' place.
    ''' </summary>
    Private Sub UpdateGSharedData()
        Dim lOk As Boolean = True
        Dim lCreateGSharedDSN As Boolean
        If lOk Then
            Dim lConfig As New GBasic.GConfig
            Dim lGSharedDataDSN As String = String.Empty

            lConfig.Init(GPath & "\Ini\GSharedData.ini")
            lOk = lConfig.ReadString("Database", "GSharedData", "", lGSharedDataDSN, False)
            If Not lOk Then
                ' When the INI cannot be read, the DSN name GSharedData is assumed and lOk is
                ' reset to True, so the conversion continues.
                WriteLog(String.Format("Unable to read config. Config: {0}. Try with 'GSharedData' as DSN name.", GPath & "\Ini\GSharedData.ini"))
                lGSharedDataDSN = "GSharedData"
                lOk = True
            End If
            lConfig = Nothing

            Dim lDSN As GBasic.GDsn
            Dim lSQLServer As GBasic.GSQLServer
            Dim lDirectory As String
            Dim lCreateGSharedSQLDSN As GBasic.GDsn
            Dim lCreateGSharedAccessDSN As GBasic.GDsn

            If lOk Then
                lDSN = New GBasic.GDsn
                ' The branches are tried in order: SQL Server, then Access, then a registry lookup
                ' for an existing GSale DSN. Only the first branch that matches runs.
                If lDSN.Find(lGSharedDataDSN, EDBDriverType.EDBDriverTypeSQLServer) Then

                    lSQLServer = New GBasic.GSQLServer
                    ' Connects with the GB credentials. A failure writes a log line and skips the
                    ' later blocks, but Disconnect and the DSN deletion below still run.
                    lOk = lSQLServer.Connect(lDSN.SQLServer, GB.UserName, GB.Password)
                    If Not lOk Then
                        WriteLog(String.Format("Unable to connect server. Server: {0}; Error: {1}.", lDSN.SQLServer, GB.Error.ToString()))
                    End If

                    If lOk Then
                        ' A failed deletion is only logged; lOk stays True, so the GSale database
                        ' is still created.
                        If lSQLServer.DeleteDatabase(lDSN.SQLDatabase) Then
                            WriteLog(String.Format("Database deletion is OK. Server: {0}; Database: {1}.", lDSN.SQLServer, lDSN.SQLDatabase))
                        Else
                            WriteLog(String.Format("Unable to delete database. Server: {0}; Database: {1}; Error: {2}.", lDSN.SQLServer, lDSN.SQLDatabase, GB.Error.ToString()))
                        End If
                    End If

                    If lOk Then
                        If lSQLServer.CreateDatabase("GSale", GBasic.GSQLServer.GetScriptPath("CGSale.JPA"), Nothing) Then
                            WriteLog(String.Format("Database creation is OK. Server: {0}; Database: {1}.", lDSN.SQLServer, "GSale"))
                        Else
                            WriteLog(String.Format("Unable to create database. Server: {0}; Database: {1}; Error: {2}.", lDSN.SQLServer, "GSale", GB.Error.ToString()))
                        End If
                    End If

                    If lOk Then
                        lCreateGSharedSQLDSN = New GBasic.GDsn
                        lCreateGSharedSQLDSN.InitSQLServer("GSale", lDSN.SQLServer, "GSale")
                        ' If AddNew reports failure, Update is tried with the same definition, and
                        ' the DSN counts as written when either call succeeds.
                        lOk = lCreateGSharedSQLDSN.AddNew(False)
                        If Not lOk Then
                            lOk = lCreateGSharedSQLDSN.Update(False)
                        End If
                        If Not lOk Then
                            WriteLog("Unable to create GSale DSN. Error: " & GB.Error.ToString)
                        Else
                            WriteLog("GSale DSN creation is OK.")
                            ' lCreateGSharedDSN records that a GSale DSN was written, which adds
                            ' the GSale.mdb files to the deletion list below.
                            lCreateGSharedDSN = True
                        End If
                    End If

                    lSQLServer.Disconnect()
                    ' The old GSharedData DSN is removed after the new DSN has been written.
                    lDSN.Delete(False)

                ElseIf lDSN.Find(lGSharedDataDSN, EDBDriverType.EDBDriverTypeAccess) Then
                    lDirectory = IO.Path.GetDirectoryName(lDSN.AccessDBQ)

                    ' The attributes are reset to Normal first, because File.Delete refuses a
                    ' read-only file.
                    If IO.File.Exists(lDSN.AccessDBQ) Then
                        Try
                            IO.File.SetAttributes(lDSN.AccessDBQ, IO.FileAttributes.Normal)
                            IO.File.Delete(lDSN.AccessDBQ)
                        Catch ex As Exception
                            WriteLog(String.Format("Unable to remove {0}. Error: {1}.", lDSN.AccessDBQ, ex.ToString()))
                        End Try
                    End If

                    ' The new Access DSN names GSale.mdb in the same folder as the deleted
                    ' GSharedData file. The file is not created here; the final block of this
                    ' method can supply it from ModelDB.
                    lCreateGSharedAccessDSN = New GBasic.GDsn
                    lCreateGSharedAccessDSN.InitAccess("GSale", IO.Path.Combine(IO.Path.GetDirectoryName(lDSN.AccessDBQ), "GSale.mdb"))
                    lOk = lCreateGSharedAccessDSN.AddNew(False)
                    If Not lOk Then
                        lOk = lCreateGSharedAccessDSN.Update(False)
                    End If
                    If Not lOk Then
                        WriteLog("Unable to create GSale DSN. Error: " & GB.Error.ToString)
                    Else
                        WriteLog("GSale DSN creation is OK.")
                        lCreateGSharedDSN = True
                    End If

                    lDSN.Delete(False)

                ElseIf Not lDSN.Find("GSale", EDBDriverType.EDBDriverTypeRegistry) Then
                    ' Reached when the GSharedData DSN is neither SQL Server nor Access and no
                    ' registry DSN called GSale exists. The same GDsn object is then set up as an
                    ' Access DSN for GSharedPath\DB\GSale.mdb.
                    lDSN.InitAccess("GSale", IO.Path.Combine(IO.Path.Combine(GSharedPath, "DB"), "GSale.mdb"))
                    lOk = lDSN.AddNew(False)
                    If Not lOk Then
                        lOk = lDSN.Update(False)
                    End If
                    If Not lOk Then
                        WriteLog("Unable to create GSale DSN. Error: " & GB.Error.ToString)
                    Else
                        WriteLog("GSale DSN creation is OK.")
                        lCreateGSharedDSN = True
                    End If
                End If
            End If
        End If

        ' Model, INI and data files of GSharedData; every one that exists is deleted.
        Dim lSharedDataFiles As New System.Collections.Generic.List(Of String)(New String() {
            G7Path & "\ModelIni\GSharedData.ini",
            GPath & "\Ini\GSharedData.ini",
            G7Path & "\ModelDB\GSharedData.mdb",
            G7Path & "\ModelDB\CGSharedData.g7",
            G7Path & "\ModelDB\CGSharedData.jpa",
            G7Path & "\ModelDB\Script\CGSharedData.txt",
            GSharedPath & "\DB\GSharedData.mdb",
            GPath & "\DB\GSharedData.mdb"
        })

        ' When a GSale DSN was written, existing GSale.mdb files are deleted as well. If the GSale
        ' Access DSN points at one of these paths, the copy step below then finds no file and
        ' installs the model database.
        If lCreateGSharedDSN Then
            lSharedDataFiles.Add(GSharedPath & "\DB\GSale.mdb")
            lSharedDataFiles.Add(GPath & "\DB\GSale.mdb")
        End If

        ' Each deletion is tried separately; an exception is logged and the loop goes on with the
        ' next file.
        For Each lFile As String In lSharedDataFiles
            If IO.File.Exists(lFile) Then
                Try
                    IO.File.SetAttributes(lFile, IO.FileAttributes.Normal)
                    IO.File.Delete(lFile)
                Catch ex As Exception
                    WriteLog(String.Format("Unable to delete file. File: {0}; Error: {1}.", lFile, ex.ToString()))
                End Try
            End If
        Next

        ' The model GSale.mdb is copied over the DSN's file when that file is missing, or when it
        ' opens and IsUpdatable(VERSION) allows conversion. AndAlso binds tighter than OrElse, so
        ' the test reads Not Exists OrElse (Init AndAlso IsUpdatable), and Init is skipped when
        ' the file is missing.
        Dim lGSaleAccessDSN As New GBasic.GDsn
        If lGSaleAccessDSN.Find("GSale", EDBDriverType.EDBDriverTypeAccess) Then

            ' Verify version
            Dim lGVMDB As New GVMDB

            If Not IO.File.Exists(lGSaleAccessDSN.AccessDBQ) OrElse lGVMDB.Init(lGSaleAccessDSN.Name) AndAlso lGVMDB.IsUpdatable(VERSION) Then
                Try
                    If IO.File.Exists(lGSaleAccessDSN.AccessDBQ) Then
                        IO.File.SetAttributes(lGSaleAccessDSN.AccessDBQ, IO.FileAttributes.Normal)
                    End If
                    ' The third argument allows overwriting an existing file, whose read-only
                    ' attribute was cleared just above.
                    IO.File.Copy(IO.Path.Combine(IO.Path.Combine(G7Path, "ModelDB"), "GSale.mdb"), lGSaleAccessDSN.AccessDBQ, True)
                Catch ex As Exception
                    WriteLog(String.Format("Unable to copy 'GSale.mdb' file from ModelDB. Destination: {0}; Error: {1}.", lGSaleAccessDSN.AccessDBQ, ex.ToString()))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gated by IsUpdatable(VERSION): ArticleTicket's key is dropped, TicketCode is widened and the
    ''' key is re-added. ReportCriteria's key is rebuilt around a new InternalRef column and a
    ''' nullable Label is added; VERSION is stamped last.
    ''' </summary>
    Private Sub UpdateGStock()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\Ini\GStock.ini")
        lOk = lConfig.ReadString("Database", "GStock", "GStock", lDSN, False)

        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If

        If lOk Then
            If lGVMDB.IsUpdatable(VERSION) Then
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ArticleTicket DROP CONSTRAINT ArticleTicket_PK")
                lOk = lGVMDB.ExtendColumn("ArticleTicket", "TicketCode", "char(5) not null")
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ArticleTicket ADD CONSTRAINT ArticleTicket_PK PRIMARY KEY (Article_CompanyCode,Article_Code,TicketCompanyCode,TicketCode,TicketMinUnit)")

                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ReportCriteria DROP CONSTRAINT ReportCriteria_PK")
                ' InternalRef joins the rebuilt primary key, so it is added as a not null float
                ' with default 1.0.
                lOk = lGVMDB.AddColumn("ReportCriteria", "InternalRef", "float not null", "1.0", Nothing)
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ReportCriteria ADD CONSTRAINT ReportCriteria_PK PRIMARY KEY (Report_CompanyCode,Report_Type,Report_Code,InternalRef)")

                lOk = lGVMDB.AddColumn("ReportCriteria", "Label", "char(64) null", Nothing, Nothing)

                lOk = lGVMDB.SetVersionNumber(VERSION)
            End If
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the ManagementModel primary key in GHobbies as ManagementModel_PK and tightens
    ''' several columns to not null.
    ''' </summary>
    Private Sub UpdateGHobbies()
        Dim lOk, lOkQuestion As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GHobbies.ini")
        lOk = lConfig.ReadString("Database", "GHobbies", "GHobbies", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            ' The old key may carry either name, PrimaryKey or Contract_PK, so both drops are
            ' tried, and the new key is added when at least one of them succeeded.
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel DROP CONSTRAINT PrimaryKey")
            lOkQuestion = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel DROP CONSTRAINT Contract_PK")
            If lOk Or lOkQuestion Then
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel ADD CONSTRAINT ManagementModel_PK PRIMARY KEY (CompanyCode, CardType, Code)")
            End If
            lOk = lGVMDB.ExtendColumn("ManagementModel", "Label", "VARCHAR(32) not null")
            ' Nulls are replaced with 0 before CMinAmount becomes not null, and RMinAmount gets
            ' the same treatment, since a column cannot be made not null while rows still hold
            ' null.
            lOk = lGVMDB.ExecuteQuery("UPDATE ManagementModel SET CMinAmount=0 WHERE CMinAmount IS NULL")
            lOk = lGVMDB.ExtendColumn("ManagementModel", "CMinAmount", "FLOAT not null")
            lOk = lGVMDB.ExecuteQuery("UPDATE ManagementModel SET RMinAmount=0 WHERE RMinAmount IS NULL")
            lOk = lGVMDB.ExtendColumn("ManagementModel", "RMinAmount", "FLOAT not null")

            lOk = lGVMDB.ExtendColumn("ManagementModel", "CanChangeSaleAmount", "Bit not null")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Applies the same key rebuild as UpdateGHobbies to the GAction database, without the column
    ''' changes.
    ''' </summary>
    Private Sub UpdateGAction()
        Dim lOk, lOkQuestion As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GAction.ini")
        lOk = lConfig.ReadString("Database", "GAction", "GAction", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel DROP CONSTRAINT PrimaryKey")
            lOkQuestion = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel DROP CONSTRAINT Contract_PK")
            If lOk Or lOkQuestion Then
                lOk = lGVMDB.ExecuteQuery("ALTER TABLE ManagementModel ADD CONSTRAINT ManagementModel_PK PRIMARY KEY (CompanyCode, CardType, Code)")
            End If
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Adds primary keys to ContractPriceGroup and ContractPGInvoicing in GDCBlock, both on
    ''' CompanyCode, PriceGroup_CompanyCode, Contract_Code and PriceGroup_Code, with no drop before
    ''' them.
    ''' </summary>
    Private Sub UpdateGDCBlock()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GDCBlock.ini")
        lOk = lConfig.ReadString("Database", "GDCBlock", "GDCBlock", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode, Contract_Code,PriceGroup_Code)")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ContractPGInvoicing ADD CONSTRAINT ContractPGInvoicing_PK PRIMARY KEY (CompanyCode,PriceGroup_CompanyCode, Contract_Code,PriceGroup_Code)")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' In GDCRide, rebuilds the ContractPriceGroup key around a widened PriceGroup_CompanyCode,
    ''' then drops four price-group columns from Contract.
    ''' </summary>
    Private Sub UpdateGDCRide()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GDCRide.ini")
        lOk = lConfig.ReadString("Database", "GDCRide", "GDCRide", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            ' The key is dropped first because PriceGroup_CompanyCode is one of its columns. It is
            ' re-added with the column order CompanyCode, Contract_Code, PriceGroup_CompanyCode,
            ' PriceGroup_Code.
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ContractPriceGroup DROP CONSTRAINT ContractPriceGroup_PK")
            lOk = lGVMDB.ExtendColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY (CompanyCode, Contract_Code,PriceGroup_CompanyCode,PriceGroup_Code)")

            lOk = lGVMDB.DropColumn("Contract", "IPriceGroup_CompanyCode")
            lOk = lGVMDB.DropColumn("Contract", "IPriceGroup_Code")
            lOk = lGVMDB.DropColumn("Contract", "RPriceGroup_CompanyCode")
            lOk = lGVMDB.DropColumn("Contract", "RPriceGroup_Code")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' In GTempo, every primary key that contains Ticket_Code is dropped, the ticket code columns
    ''' are widened to char(5), and the keys are re-added. LastDate gets its key rebuilt on the
    ''' LastDate column after its columns are redefined.
    ''' </summary>
    Private Sub UpdateGTempo()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\INI\GTempo.ini")
        lOk = lConfig.ReadString("Database", "GTempo", "GTempo", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE PeriodTempo DROP CONSTRAINT PeriodTempo_PK")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE QuarterTempo DROP CONSTRAINT QuarterTempo_PK")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE TicketTempo DROP CONSTRAINT TicketTempo_PK")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE BarCode DROP CONSTRAINT BarCode_PK")
            ' LastDate's key is dropped under both names it may carry, and the drop that finds no
            ' such constraint only returns False.
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE LastDate DROP CONSTRAINT LastDate_PK")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE LastDate DROP CONSTRAINT PrimaryKey")

            ' ManagementModel.Ticket_Code is widened together with the four tables whose keys
            ' include Ticket_Code.
            lOk = lGVMDB.ExtendColumn("ManagementModel", "Ticket_Code", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("PeriodTempo", "Ticket_Code", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("QuarterTempo", "Ticket_Code", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("TicketTempo", "Ticket_Code", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("BarCode", "Ticket_Code", "char(5) not null")

            lOk = lGVMDB.ExecuteQuery("ALTER TABLE PeriodTempo ADD CONSTRAINT PeriodTempo_PK PRIMARY KEY (CompanyCode,CardType,ManagementModel_Code,Ticket_Code,Ticket_Usage,PeriodType_CalType,PeriodType_CalCode,PeriodType_Code)")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE QuarterTempo ADD CONSTRAINT QuarterTempo_PK PRIMARY KEY (CompanyCode,CardType,ManagementModel_Code,Ticket_Code,Ticket_Usage,PeriodType_CalType,PeriodType_CalCode,PeriodType_Code,Hour)")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE TicketTempo ADD CONSTRAINT TicketTempo_PK PRIMARY KEY (CompanyCode,CardType,ManagementModel_Code,Ticket_Code,Ticket_Usage)")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE BarCode ADD CONSTRAINT BarCode_PK PRIMARY KEY (Ticket_Code,Ticket_Usage,Ticket_BarCode)")

            lOk = lGVMDB.ExtendColumn("LastDate", "LastQuarter", "smallint null")
            lOk = lGVMDB.ExtendColumn("LastDate", "LastSecond", "smallint null")
            ' LastDate becomes varchar(10) not null, the only column of the re-added primary key.
            lOk = lGVMDB.ExtendColumn("LastDate", "LastDate", "varchar(10) not null")
            lOk = lGVMDB.ExecuteQuery("ALTER TABLE LastDate ADD CONSTRAINT LastDate_PK PRIMARY KEY (LastDate)")
        End If

        lGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Widens the code columns of the two link tables in GSDControl to char(5) and adds
    ''' HS2Config.DayChange with the same DateTime.MinValue default as in UpdateGDTA.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim lOk As Boolean
        Dim lConfig As New GBasic.GConfig
        Dim lDSN As String = ""
        Dim lGVMDB As New GVMDB

        lConfig.Init(GPath & "\Ini\GSDControl.ini")
        lOk = lConfig.ReadString("Database", "GSDControl", "", lDSN, False)
        If lOk Then
            lOk = lGVMDB.Init(lDSN)
        End If
        If lOk Then
            lOk = lGVMDB.ExtendColumn("ACSkiCustomerTypeLink", "GProductType_Code", "char(5) null")
            lOk = lGVMDB.ExtendColumn("ACSkiCustomerTypeLink", "GCustomerType_Code", "char(5) not null")

            lOk = lGVMDB.ExtendColumn("ACSkiValidityLink", "GUnit_Code", "char(5) not null")
            lOk = lGVMDB.ExtendColumn("ACSkiValidityLink", "GProductType_Code", "char(5) null")
        End If

        ' This AddColumn sits outside the If lOk block, so it runs whether or not Init succeeded.
        lOk = lGVMDB.AddColumn("HS2Config", "DayChange", "datetime not null", (New GBasic.GBDate(DateTime.MinValue)).DateTimeVBtoSQL(lGVMDB.BaseType), Nothing)

        lGVMDB.Dispose()
    End Sub

End Module
