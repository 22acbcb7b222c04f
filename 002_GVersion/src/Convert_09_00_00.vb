' Upgrades an installation's INI files and databases to version 9.0.0. Conversion_09_00_00 runs a
' fixed sequence of steps. Each step opens its own INI file or database connection through GConfig
' and GVMDB, or GVMDBDAO for the sale files, then applies schema changes and data rewrites and
' disposes the connection. The account, client and invoicing steps run only when IsUpdatable
' accepts VERSION, and they end with SetVersionNumber. UpdateData sets the module-level
' UpdateCTNUM flag from the GData Config end date; the account, client and sale steps read it and
' use the nested Tmp*MoreInfo classes to split CTNUM more-info values and add UPID rows.
Imports GBasic
Imports GBasic.GBString

Module Convert_09_00_00

    'Default master company Id macro: Allows to change the master company of XML
    '                                 model objects (when linked to a licence that
    '                                 can be opened in several master companies).
    Private Const cCompanyIdMacro As String = "$CompanyId$"

    'Internal variables
    Private GB As New GGBasic
    ''' <summary>
    ''' Target version: it is passed to IsUpdatable and written with SetVersionNumber after a
    ''' database's steps have run.
    ''' </summary>
    Private Const VERSION As String = "9.0.0"
    ''' <summary>
    ''' Starts True and is reassigned only by UpdateGData. If UpdateGData exits before it reads
    ''' Config, because GData cannot be opened or its version cannot be read, the CTNUM repairs
    ''' still run.
    ''' </summary>
    Private UpdateCTNUM As Boolean = True

    ''' <summary>
    ''' Order matters: UpdateGData must run before UpdateGAccount, UpdateGGClient and UpdateGSale,
    ''' because it sets UpdateCTNUM and those three read it. Each step's name is traced before the
    ''' step starts. UpdateGSale receives the DB folder under GPath as the root of its recursive
    ''' search.
    ''' </summary>
    Sub Conversion_09_00_00()
        Trace("UpdateGUIDataINI") : UpdateGUIDataINI()
        Trace("UpdateGGExport") : UpdateGGExport()
        Trace("UpdateGGImport") : UpdateGGImport()
        Trace("UpdateGBasic") : UpdateGBasic()
        Trace("UpdateGData") : UpdateGData()
        Trace("UpdateGAccount") : UpdateGAccount()
        Trace("UpdateGGClient") : UpdateGGClient()
        Trace("UpdateGSale") : UpdateGSale(GPath & "\DB")
        Trace("UpdateGInvoicing") : UpdateGInvoicing()
        Trace("UpdateGSharedData") : UpdateGSharedData()
    End Sub

    ''' <summary>
    ''' Sets the report file for the ParamTicketDetailList section of GUIData.ini. The result of the
    ''' write is kept in Res and is not checked.
    ''' </summary>
    Private Sub UpdateGUIDataINI()
        Dim GC As New GConfig, Res As Boolean
        GC.Init(GPath & "\INI\GUIData.ini")
        Res = GC.WriteString("ParamTicketDetailList", "Report", "DesignReport\TicketDetailList.rpt")
    End Sub

    ''' <summary>
    ''' Reads the connection string from GGExport.ini. Once the connection opens, both drops are
    ''' attempted, each regardless of the other's result. If the key is missing or Init fails,
    ''' nothing is dropped, but the GVMDB is still disposed.
    ''' </summary>
    Private Sub UpdateGGExport()
        Dim GC As New GConfig
        Dim Connection As String = "", VMDB As New GVMDB, Res As Boolean
        GC.Init(GPath & "\Ini\GGExport.ini")
        Res = GC.ReadString("Database", "GGExport", "", Connection)
        If Res Then Res = VMDB.Init(Connection)
        If Res Then
            Res = VMDB.ExecuteQuery("DROP TABLE RefInfo")
            Res = VMDB.ExecuteQuery("DROP TABLE RefCriteria")
        End If
        VMDB.Dispose() : VMDB = Nothing
    End Sub

    ''' <summary>
    ''' Follows the same pattern as UpdateGGExport for the GGImport database, but drops only
    ''' RefInfo.
    ''' </summary>
    Private Sub UpdateGGImport()
        Dim GC As New GConfig
        Dim Connection As String = "", VMDB As New GVMDB, Res As Boolean
        GC.Init(GPath & "\Ini\GGImport.ini")
        Res = GC.ReadString("Database", "GGImport", "", Connection)
        If Res Then Res = VMDB.Init(Connection)
        If Res Then Res = VMDB.ExecuteQuery("DROP TABLE RefInfo")
        VMDB.Dispose() : VMDB = Nothing
    End Sub

    ''' <summary>
    ''' Converts two client databases, named by the GGClient and GGClientLocal keys of the
    ''' LocalDatabase section in the local GGClient.ini. The shared steps run only when the database
    ''' accepts VERSION.
    ''' </summary>
    Private Sub UpdateGGClient()
        Dim Ini As GConfig = New GConfig
        Dim Connection As String = ""
        Dim Res As Boolean, VMDB As GVMDB, Query As String

        ' Only elements 1 and 2 are filled, so the array indices match the loop counter.
        Dim list(2) As String : list(1) = "GGClient" : list(2) = "GGClientLocal"
        Ini.Init(GLocalPath & "\LocalIni\GGClient.ini")
        For i As Short = 1 To 2

            VMDB = New GVMDB
            Res = Ini.ReadString("LocalDatabase", list(i), "", Connection)
            If Res Then Res = VMDB.Init(Connection)
            ' A missing key or a failed connection ends the whole loop. If the first database
            ' cannot be opened, the second one is not tried.
            If Not Res Then Exit For

            'Update the table
            If VMDB.IsUpdatable(VERSION) Then
                ' For client databases the CTNUM values are only split; no UPID rows are added
                ' (see UpdateGGClientCTNUM).
                If UpdateCTNUM Then UpdateGGClientCTNUM(VMDB)

                Dim clientColumns As String() = {"Country_ListCode", "Nationality_ListCode",
                    "Identity_ListCode", "Heading_ListCode", "ClientType"}
                For Each s2 As String In clientColumns
                    WriteLog("UpdateGGClient (Replace NULL by * for Client." & s2 & ")")
                    ' Sets to "*" each listed Client column whose value matches the comparison
                    ' VBtoSQLEgal builds for an empty string. The success or failure of each
                    ' column is logged separately, and one failure does not stop the loop.
                    Query = "UPDATE [Client] SET [" & s2 & "]" & VBtoSQLEgal("*")
                    Query &= " WHERE [" & s2 & "]" & VBtoSQLEgal(String.Empty)
                    Res = VMDB.ExecuteQuery(Query)
                    If Res Then WriteLog("UpdateGGClient (Replace NULL by * for Client." & s2 & ") succeeded!") Else WriteLog("UpdateGGClient (Replace NULL by * for Client." & s2 & ") failed!")
                Next

                'Update current, cancel, edit and archive order tables to add columns: Order_CompanyCode, ClientCompanyCode
                'and NumControlTicket, LinkQuantity and NumberOfUnit
                Dim GCC As String = ""
                ' GCC is the first code returned by GetAllCompanyCodes, or stays empty when there
                ' is none. It becomes the default value for the two new company-code columns.
                If GetAllCompanyCodes.Length > 0 Then GCC = GetAllCompanyCodes()(0)
                Dim VTemp As String = ""
                ' Res still holds the result of the last Client update above, the one for
                ' ClientType. The order-table columns are therefore added only when that query
                ' succeeded.
                If Res Then
                    For i2 As Short = 1 To 4
                        Select Case i2
                            Case 1 : VTemp = "SOCurrentOrder"
                            Case 2 : VTemp = "SOCancelOrder"
                            Case 3 : VTemp = "SOEditOrder"
                            Case 4 : VTemp = "SOArchiveOrder"
                        End Select
                        ' Five columns are added to each of the four SO tables. The not-null
                        ' column gets a default so that existing rows receive a value. Each
                        ' AddColumn result overwrites Res, and one log line per table is written
                        ' whatever those results were.
                        Res = VMDB.AddColumn(VTemp, "Order_CompanyCode", "char(5) not null", New GBString(GCC).VBtoSQL)
                        Res = VMDB.AddColumn(VTemp, "ClientCompanyCode", "char(5) null", New GBString(GCC).VBtoSQL)
                        Res = VMDB.AddColumn(VTemp, "NumControlTicket", "integer null", "0")
                        Res = VMDB.AddColumn(VTemp, "LinkQuantity", "smallint null", "1")
                        Res = VMDB.AddColumn(VTemp, "NumberOfUnit", "smallint null", "0")
                        WriteLog("UpdateGGClient (Insert column in " & VTemp & ").")
                    Next
                End If

                'Create tmpCashDeskModel table
                Query = "CREATE TABLE tmpCashDeskModel (CompanyCode char(5) not null, "
                Query &= "Code char(5) not null, Label varchar(32) null)"
                ' The primary key is attempted only when CREATE TABLE succeeds. A failed CREATE is
                ' logged, and the constraint is not tried.
                Res = VMDB.ExecuteQuery(Query)
                If Res Then
                    If Res Then Res = VMDB.ExecuteQuery("ALTER TABLE tmpCashDeskModel ADD CONSTRAINT tmpCashDeskModel_PK " &
                                                        "PRIMARY KEY (CompanyCode,Code)")
                    If Res Then WriteLog("UpdateGGClient: Create tmpCashDeskModel table succeeded!")
                    If Not Res Then WriteLog("UpdateGGClient: Add tmpCashDeskModel constraint failed!")
                Else
                    WriteLog("UpdateGGClient: Create tmpCashDeskModel table failed!")
                End If

                'Update order tables to replace empty SaleCashDeskModel by *
                Dim listOrderTable2 As String() = {"CurrentOrder", "EditOrder", "CancelOrder", "ArchiveOrder"}
                ' Applies the same "*" replacement to SaleCashDeskModel in the four order tables
                ' without the SO prefix. A failure on one table does not stop the others.
                For Each sTable As String In listOrderTable2
                    WriteLog("UpdateGGClient (Replace NULL by * for Order.)")
                    Query = "UPDATE " & sTable & " SET [SaleCashDeskModel]" & VBtoSQLEgal("*")
                    Query &= " WHERE [SaleCashDeskModel]" & VBtoSQLEgal(String.Empty)
                    Res = VMDB.ExecuteQuery(Query)
                    If Res Then WriteLog("UpdateGGClient (Replace NULL by * for " & sTable & ".) succeeded!") Else WriteLog("UpdateGGClient (Replace NULL by * for " & sTable & ".) failed!")
                Next

                ' The version is written whatever the individual queries above returned.
                VMDB.SetVersionNumber(VERSION)
            End If
            ' Each database's GVMDB is disposed before the next loop pass creates a new one.
            VMDB.Dispose() : VMDB = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Runs the CTNUM split over the client database without adding UPID rows. The join pairs each
    ''' client operation with its CTNUM more-info rows whose Info holds two underscores followed
    ''' later by a hyphen.
    ''' </summary>
    Private Sub UpdateGGClientCTNUM(ByVal VMDB As GVMDB)
        'IMPORTANT: This fixes incomplete numticket convert from version 3.0.0 to 9.0.0
        Dim cc As Integer = 0, Res As Boolean, NbRec As Integer, Query As String, RS As GMDBResultSet = Nothing
        ' One CTMI instance is reused for every row. Init overwrites each field before each
        ' Convert call.
        Dim CTMI As TmpClientSaleMoreInfo = New TmpClientSaleMoreInfo : cc = 0
        Trace("UpdateGGClient (Make UPID)")
        ' The aliases rename the ClientSaleOperation_ columns to the SaleOperation_ names that
        ' TmpSaleMoreInfo.Init reads. This is what lets the inherited Init serve the client table.
        Query = "SELECT SO.NumControlTicket, SMI.ClientSaleOperation_CompanyCode as SaleOperation_CompanyCode"
        Query &= ", SMI.ClientSaleOperation_CashStateRef as SaleOperation_CashStateRef"
        Query &= ", SMI.ClientSaleOperation_InternalRef as SaleOperation_InternalRef, SMI.MoreInfoCompanyCode, SMI.MoreInfoCode"
        Query &= ", SMI.InternalRef, SMI.Info, SMI.Quantity, SMI.NumOrder"
        Query &= " FROM ClientSaleOperation as SO, ClientSaleMoreInfo as SMI"
        Query &= " WHERE SO.CompanyCode = SMI.ClientSaleOperation_CompanyCode"
        Query &= " AND SO.CashState_InternalRef = SMI.ClientSaleOperation_CashStateRef"
        Query &= " AND SO.InternalRef = SMI.ClientSaleOperation_InternalRef"
        Query &= " AND SMI.MoreInfoCode = 'CTNUM'"
        ' [_] makes the underscore literal in the LIKE pattern, and % is the wildcard here. The
        ' DAO version in UpdateGSaleCTNUM uses * instead.
        Query &= " AND SMI.Info LIKE '%[_]%[_]%-%'"
        Res = VMDB.ExecuteQueryWithResult(Query, RS, NbRec)
        ' If the query fails, the routine returns without touching any data.
        If Not Res Then Exit Sub
        cc = 0
        Do While Not RS.EOF
            ' Progress is traced, without logging, whenever cc*10000/NbRec rounds to a multiple of
            ' 10, which is about once per 0.1 percent. Example with NbRec=2000: cc=1 gives 5, so
            ' nothing is traced; cc=2 gives 10, traced as "0.1%".
            cc = cc + 1 : If CInt(cc * 10000 / NbRec) Mod 10 = 0 Then TraceWithoutLog("UpdateGGClient (Make UPID): " & ((cc * 100) / NbRec).ToString("0.0") & "%")
            ' NumControlTicket comes from the joined operation row. False tells Convert to shorten
            ' Info in place without inserting a UPID row. Each Convert result goes into Res
            ' unchecked, so a failed row does not stop the loop.
            CTMI.Init(RS) : Res = CTMI.Convert(CInt(RS.rdoColumns("NumControlTicket").Value), VMDB, False) : RS.MoveNext()
        Loop
        If Not RS Is Nothing Then RS.Close() : RS = Nothing
    End Sub

    ''' <summary>
    ''' Opens the invoicing database of every company code through GetGInvoicingMDB. A company for
    ''' which Nothing comes back is skipped, and every opened database is disposed.
    ''' </summary>
    Private Sub UpdateGInvoicing()
        Dim VMDBI As GVMDB, Res As Boolean
        For Each i As String In GetAllCompanyCodes()
            VMDBI = GetGInvoicingMDB(i, True)
            If VMDBI Is Nothing Then Continue For
            If VMDBI.IsUpdatable(VERSION) Then
                Res = VMDBI.AddColumn("InvoiceRide", "InvoiceDetail_Num", "int null", Nothing)
                ' The InvoiceRide reshaping runs whether or not the new column above was added.
                UpdateGInvoicing_InvoiceRide(VMDBI, i)
                Res = VMDBI.SetVersionNumber(VERSION)
            End If
            VMDBI.Dispose() : VMDBI = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Replaces InvoiceRide's NumControlTicket and CashDeskCode columns with a single PermissionId
    ''' column and rebuilds the primary key on (RideDate, SerialNumber, PermissionId).
    ''' </summary>
    Private Sub UpdateGInvoicing_InvoiceRide(ByVal VMDBI As GVMDB, ByVal CompanyCode As String)
        Dim SQL As New GSQLConverter, Res As Boolean, NbRec As Integer, Query As String, RS As GMDBResultSet = Nothing
        ' The probe succeeds only while both old columns exist, so once they are dropped the whole
        ' reshaping is skipped. Because of TOP 1, NbRec is 0 or 1 and only tells whether the table
        ' has rows.
        If VMDBI.ExecuteQueryWithResult("SELECT TOP 1 NumControlTicket,CashDeskCode FROM InvoiceRide", RS, NbRec) Then
            RS.Close() : RS = Nothing
            ' The old key is dropped before any column change and recreated at the end with
            ' PermissionId in place of the two dropped columns.
            Res = VMDBI.ExecuteQuery("ALTER TABLE InvoiceRide DROP CONSTRAINT InvoiceRide_PK")
            ' The column is not-null with the default 'X', so existing rows hold X until the
            ' updates below overwrite it. Rows keep X when the table was empty or GetDomain
            ' returned "".
            Res = VMDBI.AddColumn("InvoiceRide", "PermissionId", "char(32) not null", "'X'")
            Dim p As String = GetDomain(CompanyCode)
            If NbRec > 0 And p <> "" Then
                Query = "UPDATE InvoiceRide SET PermissionId=" & VBtoSQL(p)
                ' String.Format fills {0} with "" for CashDeskCode>=10 and with "0" below that,
                ' which pads the cash desk code to two digits. Example: domain D, CashDeskCode 7
                ' and NumControlTicket 1234 give D_07_1234, while CashDeskCode 12 gives D_12_1234.
                ' GCStr turns each numeric column into a string expression for the database's
                ' BaseType.
                Query &= "+'_{0}'+" & SQL.GCStr(VMDBI.BaseType, "CashDeskCode")
                Query &= "+'_'+" & SQL.GCStr(VMDBI.BaseType, "NumControlTicket")
                Res = VMDBI.ExecuteQuery(String.Format(Query, "") & " WHERE CashDeskCode>=10")
                Res = VMDBI.ExecuteQuery(String.Format(Query, "0") & " WHERE CashDeskCode<10")
            End If
            ' PermissionId must be filled before these drops, because it is built from the two
            ' columns removed here.
            Res = VMDBI.DropColumn("InvoiceRide", "NumControlTicket")
            Res = VMDBI.DropColumn("InvoiceRide", "CashDeskCode")
            Res = VMDBI.ExecuteQuery("ALTER TABLE InvoiceRide ADD CONSTRAINT InvoiceRide_PK PRIMARY KEY (RideDate,SerialNumber,PermissionId)")
        End If
        If Not RS Is Nothing Then RS.Close() : RS = Nothing
    End Sub

    ''' <summary>
    ''' Looks up SDCompanyId for a company code in the GSDControl database. The connection falls
    ''' back to "GSDControl" when the INI has no entry. The result is "" when the connection or the
    ''' query fails, or when the match count is anything but exactly one.
    ''' </summary>
    Private Function GetDomain(ByVal CompanyCode As String) As String
        Dim SDB As New GVMDB, Connection As String = "", Q As String = "", RS As GMDBResultSet = Nothing, NbRec As Integer = 0, GC As New GConfig, Res As Boolean
        Dim Domain As String = ""
        GC.Init(GPath & "\Ini\GSDControl.ini") : Res = GC.ReadString("Database", "GSDControl", "GSDControl", Connection)
        If SDB.Init(Connection) Then
            Q = "SELECT ACSkiDomain.SDCompanyId FROM ACSkiCompany, ACSkiDomain WHERE ACSkiCompany.GCompanyCode" & VBtoSQLEgal(CompanyCode)
            Q &= " AND ACSkiCompany.SDCompanyCode=ACSkiDomain.SDDomainCode"
            If SDB.ExecuteQueryWithResult(Q, RS, NbRec) AndAlso NbRec = 1 Then Domain = CStr(RS.rdoColumns("SDCompanyId").Value)
        End If
        If Not RS Is Nothing Then RS.Close() : RS = Nothing
        SDB.Dispose() : SDB = Nothing
        Return Domain
    End Function

    ''' <summary>
    ''' Runs on each GAccount database from GetGAccountDatabases(True) that accepts VERSION. It
    ''' optionally runs the CTNUM repair with UPID rows, drops ContractCustomerCard and stamps the
    ''' version. Every database is disposed, whether it was updated or not.
    ''' </summary>
    Private Sub UpdateGAccount()
        Dim VMDBI As GVMDB
        For Each VMDBI In GetGAccountDatabases(True)
            If VMDBI.IsUpdatable(VERSION) Then
                If UpdateCTNUM Then UpdateGAccountCTNUM(VMDBI)
                Dim Res As Boolean = VMDBI.ExecuteQuery("DROP TABLE ContractCustomerCard")
                Res = VMDBI.SetVersionNumber(VERSION)
            End If
            VMDBI.Dispose() : VMDBI = Nothing
        Next VMDBI
    End Sub

    ''' <summary>
    ''' Walks Root and all its subfolders and runs the CTNUM repair on each .MDB file whose name
    ''' contains a hyphen. Files without a hyphen are left untouched.
    ''' </summary>
    Private Sub UpdateGSale(ByRef Root As String)
        'Update All Sale databases recursivelly

        Dim Res As Boolean, FileName As String, p As Integer
        Dim DirClass As New GDirectory
        Dim SDirectory As String = ""
        Dim NbDatabases As Integer = 0

        Trace("UpdateGSale " + Root)

        ' Dir() with no argument continues the most recent Dir call. All files of this folder are
        ' therefore read before the recursion below starts its own Dir search; recursing inside
        ' this loop would restart the enumeration.
        FileName = Dir(Root & "\*.MDB")
        If FileName <> Nothing Then
            Do
                p = InStr(1, FileName, "-", CompareMethod.Text)
                If p <> 0 Then
                    Dim TPMDB As New GVMDBDAO : Res = TPMDB.Init(Root & "\" & FileName)
                    ' The conversion runs only when the file opens and UpdateCTNUM is set. Its
                    ' result is not used afterwards.
                    If Res Then If UpdateCTNUM Then Res = UpdateGSaleCTNUM(TPMDB)
                    TPMDB.Dispose() : TPMDB = Nothing
                End If
                FileName = Dir()
            Loop Until FileName = Nothing
        End If

        'Recursively process the subdirectories
        DirClass.Root = Root
        ' Each subfolder found by GDirectory is passed back in as the new Root, so the search
        ' covers the whole tree.
        Res = DirClass.FindFirstSubDirectory(SDirectory)
        Do While Res
            UpdateGSale(SDirectory)
            Res = DirClass.FindNextSubDirectory(SDirectory)
        Loop
    End Sub

    ''' <summary>
    ''' DAO counterpart of UpdateGAccountCTNUM for the sale files. It uses the * wildcard in LIKE,
    ''' has no progress trace, and always inserts the UPID row through TmpSSaleMoreInfo.
    ''' </summary>
    Private Function UpdateGSaleCTNUM(ByVal VMDB As GVMDBDAO) As Boolean
        Dim Res As Boolean, NbRec As Integer, Query As String, RS As DAO.Recordset = Nothing
        Dim TMI As New TmpSSaleMoreInfo
        Query = "SELECT SO.NumControlTicket, SMI.Info, SMI.Quantity, SMI.NumOrder, SMI.InternalRef"
        Query &= ", SMI.CompanyCode, SMI.SCashState_InternalRef, SMI.SOperation_InternalRef, SMI.Code"
        Query &= " FROM SOperation as SO, SSaleMoreInfo as SMI"
        Query &= " WHERE SO.CompanyCode = SMI.CompanyCode"
        Query &= " AND SO.SCashState_InternalRef = SMI.SCashState_InternalRef"
        Query &= " AND SO.InternalRef = SMI.SOperation_InternalRef"
        Query &= " AND SMI.Code = 'CTNUM'"
        Query &= " AND SMI.Info LIKE '*[_]*[_]*-*'"
        If VMDB.ExecuteQueryWithResult(Query, RS, NbRec) Then
            Do While Not RS.EOF
                ' Each Convert result is discarded, so a failed row does not stop the loop.
                TMI.Init(RS) : Res = TMI.Convert(CInt(RS.Fields.Item("NumControlTicket").Value), VMDB) : RS.MoveNext()
            Loop
        End If
        If Not RS Is Nothing Then RS.Close() : RS = Nothing
    End Function

    ''' <summary>
    ''' Performs the same repair as UpdateGGClientCTNUM, but on SaleOperation and SaleMoreInfo,
    ''' whose column names already match TmpSaleMoreInfo.Init, so no aliases are needed.
    ''' </summary>
    Private Sub UpdateGAccountCTNUM(ByVal VMDB As GVMDB)
        'IMPORTANT: This fixes incomplete numticket convert from version 3.0.0 to 9.0.0
        Dim cc As Integer = 0, Res As Boolean, NbRec As Integer, Query As String, RS As GMDBResultSet = Nothing
        Dim CTMI As TmpSaleMoreInfo = New TmpSaleMoreInfo : cc = 0
        Trace("UpdateGAccount (Make UPID)")
        Query = "SELECT SO.NumControlTicket, SMI.SaleOperation_CompanyCode, SMI.SaleOperation_CashStateRef"
        Query &= ", SMI.SaleOperation_InternalRef, SMI.MoreInfoCompanyCode, SMI.MoreInfoCode"
        Query &= ", SMI.InternalRef, SMI.Info, SMI.Quantity, SMI.NumOrder"
        Query &= " FROM SaleOperation as SO, SaleMoreInfo as SMI"
        Query &= " WHERE SO.CompanyCode = SMI.SaleOperation_CompanyCode"
        Query &= " AND SO.CashState_InternalRef = SMI.SaleOperation_CashStateRef"
        Query &= " AND SO.InternalRef = SMI.SaleOperation_InternalRef"
        Query &= " AND SMI.MoreInfoCode = 'CTNUM'"
        Query &= " AND SMI.Info LIKE '%[_]%[_]%-%'"
        Res = VMDB.ExecuteQueryWithResult(Query, RS, NbRec)
        If Not Res Then Exit Sub
        cc = 0
        Do While Not RS.EOF
            cc = cc + 1 : If CInt(cc * 10000 / NbRec) Mod 10 = 0 Then TraceWithoutLog("UpdateGAccount (Make UPID): " & ((cc * 100) / NbRec).ToString("0.0") & "%")
            ' True means that, besides shortening the CTNUM Info, Convert inserts a UPID row built
            ' from the Info prefix and the ticket number.
            CTMI.Init(RS) : Res = CTMI.Convert(CInt(RS.rdoColumns("NumControlTicket").Value), VMDB, True) : RS.MoveNext()
        Loop
        If Not RS Is Nothing Then RS.Close() : RS = Nothing
    End Sub

    ''' <summary>
    ''' Updates the GData database in this order: GroupType, the UpdateCTNUM flag, MoreInfo labels
    ''' and UPID definitions, then the action pads.
    ''' </summary>
    Private Sub UpdateGData()
        Dim GC As New GConfig, Res As Boolean
        Dim GC2 As GConfig
        Dim Connection As String = "", MDB As New GVMDB
        Dim CTLanguage As String
        Dim VERSIONS As String = ""
        Dim GVMDBDAOI As GVMDBDAO, NBR As Integer, Query As String, GMR As GMDBResultSet
        Dim ConfigSDate As GBDate, NBR2 As Integer
        Dim CodeCompany As GBString

        'Get GData database path
        GC.Init(GPath & "\Ini\GData.ini")
        Res = GC.ReadString("Database", "GData", "", Connection)
        If Res Then Res = MDB.Init(Connection)
        If Res Then Res = MDB.GetVersionNumber(VERSIONS)
        ' Without a connection or a readable version the routine stops here, before UpdateCTNUM is
        ' set, so the flag keeps its initial True.
        If Not Res Then MDB.Dispose() : Exit Sub

        'Update the GroupType table to set Exclusive=0 to the group FACTU in order to avoid to create a
        'classification (FACTU) while creating a group (NewGroupFACTU)
        Res = MDB.ExecuteQuery("UPDATE GroupType Set Exclusive =" & New GBBoolean(False).VBtoSQL(MDB.BaseType) & " WHERE Code='FACTU'")

        Dim RS2 As GMDBResultSet = Nothing : ConfigSDate = New GBDate()
        Res = MDB.ExecuteQueryWithResult("SELECT EndDate FROM Config", RS2, NBR2)
        ' Only the EndDate of the first Config row is read.
        If NBR2 > 0 Then ConfigSDate.SQLToVB(RS2.rdoColumns("EndDate").Value)
        If Not RS2 Is Nothing Then RS2.Close() : RS2 = Nothing
        ' UpdateCTNUM becomes True only when Config has at least one row and IsDaySupTo accepts
        ' today's date against that EndDate. In every other case it is False for all later steps.
        If (NBR2 <= 0) OrElse Not ConfigSDate.IsDaySupTo(New GBDate(Now)) Then UpdateCTNUM = False Else UpdateCTNUM = True

        'Update the table
        GVMDBDAOI = New GVMDBDAO() : GC2 = New GConfig() : CTLanguage = String.Empty
        GC2.Init(GPath & "\INI\GBasic.ini")
        ' The language for the labels comes from GBasic.ini and is "French" when the key is
        ' absent. Messages are read from the GMGData.mdb message database under G7Path.
        Res = GC2.ReadString("Database", "Language", "French", CTLanguage)
        GVMDBDAOI.Init(G7Path & "\Message\GMGData.mdb")

        ' The CTNUM label is replaced by the message that GetMessage returns for 52, 13 in that
        ' language.
        Res = MDB.ExecuteQuery(String.Format("UPDATE MoreInfo SET Label={0} WHERE Code='CTNUM'", VBtoSQL(GetMessage(GVMDBDAOI, 52, 13, CTLanguage))))

        'Update MoreInfo table
        CodeCompany = New GBString()
        ' Inserts a UPID MoreInfo definition for each company in Company. Nothing checks whether
        ' the definition already exists, and each insert's result is only kept in Res.
        GMR = Nothing : Query = "SELECT Code FROM Company" : Res = MDB.ExecuteQueryWithResult(Query, GMR, NBR)
        If Res AndAlso Not GMR Is Nothing AndAlso NBR > 0 Then
            Do While Not GMR.EOF
                CodeCompany.SQLToVB(GMR.rdoColumns("Code").Value)
                ' The values follow the column order: List False, the label GetMessage returns for
                ' 52, 19, MinLength 0, MaxLength 128, empty Format, Type 2, FreeEdit, MultiLine
                ' and ProcessType False, Quantity 0, InfoSys and Visible True, empty default, and
                ' the current time for both dates. Booleans are rendered through GBBoolean for
                ' MDB.BaseType.
                Query = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,InfoList_CompanyCode,List,Label,"
                Query &= " MinLength,MaxLength,Format,Type,FreeEdit,MultiLine,ProcessType,"
                Query &= "Quantity,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate)"
                Query &= " VALUES (" & CodeCompany.VBtoSQL & "," & VBtoSQL("UPID")
                Query &= "," & VBtoSQL("") & "," & VBtoSQL("") & "," & New GBBoolean(False).VBtoSQL(MDB.BaseType)
                Query &= "," & VBtoSQL(GetMessage(GVMDBDAOI, 52, 19, CTLanguage)) & ",0" & ",128" & "," & VBtoSQL("")
                Query &= ",2" & "," & New GBBoolean(False).VBtoSQL(MDB.BaseType) & "," & New GBBoolean(False).VBtoSQL(MDB.BaseType)
                Query &= "," & New GBBoolean(False).VBtoSQL(MDB.BaseType) & ",0" & "," & New GBBoolean(True).VBtoSQL(MDB.BaseType)
                Query &= "," & New GBBoolean(True).VBtoSQL(MDB.BaseType) & "," & VBtoSQL("")
                Query &= "," & New GBDate(Now).DateTimeVBtoSQL(MDB.BaseType)
                Query &= "," & New GBDate(Now).DateTimeVBtoSQL(MDB.BaseType) & ")"
                Res = MDB.ExecuteQuery(Query) : GMR.MoveNext()
            Loop
        End If
        If Not GMR Is Nothing Then GMR.Close() : GMR = Nothing

        ' The system pads are reloaded from their files first, so the ActionId renames and key
        ' conversions that follow also apply to the rows just written.
        UpdateSystemActionPads(MDB)

        ' Maps each old ActionId to its new one. No new value is also a key, so the order in which
        ' the dictionary is walked does not change the result.
        Dim actionIdsToUpdate As New Dictionary(Of String, String)
        actionIdsToUpdate.Add("DisplayAnomaliesReport", "DisplayDefectsReport")
        actionIdsToUpdate.Add("ModifyCurrentConfiguration", "ModifyCurrentPreferences")
        actionIdsToUpdate.Add("ModifyConfigurations", "ShowPreferencesObjectPad")
        actionIdsToUpdate.Add("SwitchKeyboardActionPad", "SwitchToKeyboardActionPad")
        actionIdsToUpdate.Add("ShowOrder", "ShowOrdersObjectPad")

        UpdateActionPadActionId(actionIdsToUpdate, MDB)
        ' Runs on the same ActionPad rows after the ActionId renames.
        UpdateActionPadKeyboardKeys(MDB)

        GVMDBDAOI.Dispose() : GVMDBDAOI = Nothing
        MDB.Dispose() : MDB = Nothing
    End Sub

    ''' <summary>
    ''' Handles every company code and every .xml model file in G7Path\Model\ActionPad. It makes the
    ''' ActionPad row keyed by company and file name match the file, with the $CompanyId$ macro
    ''' replaced by the company code. Nothing happens when the folder does not exist.
    ''' </summary>
    Private Sub UpdateSystemActionPads(ByVal gDataGVMDB As GVMDB)
        For Each companyCode As String In GetAllCompanyCodes()

            Dim realDirectory As String = System.IO.Path.Combine(System.IO.Path.Combine(G7Path, "Model"), "ActionPad")

            If System.IO.Directory.Exists(realDirectory) Then

                Dim files As String() = System.IO.Directory.GetFiles(realDirectory)

                For Each mdcFile As String In files

                    ' String.Compare is case sensitive here, so only the lower-case ".xml"
                    ' extension is taken.
                    If (String.Compare(System.IO.Path.GetExtension(mdcFile), ".xml") = 0) Then

                        ' Is this model already existing in ActionPad table for this company?
                        Dim qry As String = "SELECT [CompanyCode], [Code] FROM [ActionPad] WHERE [Code]" &
                                VBtoSQLEgal(System.IO.Path.GetFileNameWithoutExtension(mdcFile)) &
                                " AND [CompanyCode]" & VBtoSQLEgal(companyCode)
                        Dim GMR As GMDBResultSet = Nothing, NbRec As Integer = 0

                        ' A failed lookup is treated like a missing row and leads to an insert.
                        ' Example: a file Sales.xml for company C1 gives a row C1/Sales labelled
                        ' Sales with IsSystem 1.
                        If Not (gDataGVMDB.ExecuteQueryWithResult(qry, GMR, NbRec) AndAlso NbRec > 0) Then
                            ' Create it!
                            Dim buffer As String = System.IO.File.ReadAllText(mdcFile).Replace(cCompanyIdMacro, companyCode)
                            qry = "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) VALUES(" &
                                VBtoSQL(companyCode) & "," &
                                VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(mdcFile)) & "," &
                                VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(mdcFile)) & "," &
                                VBtoSQL(buffer) & ",1)"
                            gDataGVMDB.ExecuteQuery(qry)
                            If Not GMR Is Nothing Then GMR.Close() : GMR = Nothing
                            ' Moves on to the next file for the same company. GMR was closed just
                            ' above.
                            Continue For
                        End If

                        ' Update the existing model of this company
                        While Not GMR.EOF
                            ' The macro is filled with the row's own CompanyCode, which equals
                            ' companyCode because the lookup filtered on it.
                            Dim buffer As String = System.IO.File.ReadAllText(mdcFile).Replace(cCompanyIdMacro, ConvertFromSQL(GMR.rdoColumns("CompanyCode").Value))
                            qry = "DELETE FROM [ActionPad] WHERE [CompanyCode]" &
                                VBtoSQLEgal(ConvertFromSQL(GMR.rdoColumns("CompanyCode").Value)) &
                                " AND [Code]" &
                                VBtoSQLEgal(System.IO.Path.GetFileNameWithoutExtension(mdcFile))
                            gDataGVMDB.ExecuteQuery(qry)
                            qry = "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) VALUES(" &
                                VBtoSQL(ConvertFromSQL(GMR.rdoColumns("CompanyCode").Value)) & "," &
                                VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(mdcFile)) & "," &
                                VBtoSQL(System.IO.Path.GetFileNameWithoutExtension(mdcFile)) & "," &
                                VBtoSQL(buffer) & ",1)"
                            gDataGVMDB.ExecuteQuery(qry)
                            GMR.MoveNext()
                        End While

                        If Not GMR Is Nothing Then GMR.Close() : GMR = Nothing

                    End If

                Next

            End If

        Next

    End Sub

    ''' <summary>
    ''' Renames ActionId attributes in every ActionPad row, using actionIdsToUpdate as the
    ''' old-to-new map. A row is written back only when updateDatabase is set.
    ''' </summary>
    Private Sub UpdateActionPadActionId(ByVal actionIdsToUpdate As Dictionary(Of String, String), ByVal gDataGVMDB As GVMDB)
        Dim qry As String = "SELECT * FROM [ActionPad]"
        Dim GMR As GMDBResultSet = Nothing, NbRec As Integer = 0

        If gDataGVMDB.ExecuteQueryWithResult(qry, GMR, NbRec) Then
            ' On an empty table the result set is closed and nothing else is done.
            If NbRec <= 0 Then GMR.Close() : GMR = Nothing : Return
            While Not GMR.EOF

                Dim updateDatabase As Boolean = False

                Dim actionPadDescription As String = GBString.ConvertFromSQL(GMR.rdoColumns("XMLDescription").Value)
                ' Only text starting with "<" and ending with ">" is taken as XML. "Empty" is left
                ' as stored. Any other value is trimmed, cut from its first "<" to its last ">" when
                ' both are found in that order, and always written back, even when no ActionId
                ' matches.
                If Not (actionPadDescription.StartsWith("<") AndAlso actionPadDescription.EndsWith(">")) Then
                    ' Last chance to have a legacy definition.
                    If String.Compare(actionPadDescription, "Empty") = 0 Then
                        ' Do nothing in this case.
                    Else
                        updateDatabase = True
                        ' Legacy definition.
                        actionPadDescription = actionPadDescription.Trim
                        Dim startIndex As Integer = actionPadDescription.IndexOf("<")
                        Dim endIndex As Integer = actionPadDescription.LastIndexOf(">")
                        ' Example: "  x<A/>y " is trimmed to "x<A/>y" and then cut to "<A/>". Text
                        ' without a "<" before a ">" is kept whole after trimming.
                        If startIndex >= 0 AndAlso endIndex > startIndex Then actionPadDescription = actionPadDescription.Substring(startIndex, endIndex - startIndex + 1)
                    End If
                End If

                For Each actionId As String In actionIdsToUpdate.Keys
                    ' The quotes on both sides make the match exact, so ShowOrder does not match
                    ' inside ShowOrdersObjectPad. Example: ActionId="ShowOrder" becomes
                    ' ActionId="ShowOrdersObjectPad".
                    Dim lookFor As String = "ActionId=""" & actionId & """"
                    If actionPadDescription.Contains(lookFor) Then
                        actionPadDescription = actionPadDescription.Replace(lookFor, "ActionId=""" & actionIdsToUpdate(actionId) & """")
                        updateDatabase = True
                    End If
                Next

                If updateDatabase Then
                    ' The row is found again by the CompanyCode and Code of the current result
                    ' row.
                    qry = "UPDATE [ActionPad] SET [XMLDescription]" &
                        VBtoSQLEgal(actionPadDescription) &
                        " WHERE [CompanyCode]" &
                        VBtoSQLEgal(GBString.ConvertFromSQL(GMR.rdoColumns("CompanyCode").Value)) &
                        " AND [Code]" &
                        VBtoSQLEgal(GBString.ConvertFromSQL(GMR.rdoColumns("Code").Value))
                    gDataGVMDB.ExecuteQuery(qry)
                End If

                GMR.MoveNext()
            End While

            If Not GMR Is Nothing Then GMR.Close() : GMR = Nothing

        End If

    End Sub


    ''' <summary>
    ''' Rewrites the referenceids entries of every ActionPad row from Keys names to the U+ form that
    ''' GetHexaString produces.
    ''' </summary>
    Private Sub UpdateActionPadKeyboardKeys(ByVal gDataGVMDB As GVMDB)
        Dim qry As String = "SELECT * FROM [ActionPad]"
        Dim GMR As GMDBResultSet = Nothing, NbRec As Integer = 0

        If gDataGVMDB.ExecuteQueryWithResult(qry, GMR, NbRec) Then

            If NbRec <= 0 Then GMR.Close() : GMR = Nothing : Return

            ' Each key is the ToString text of a Windows.Forms.Keys value, and each value is the
            ' character it stands for. Dictionary.Add throws when a key is already present, so
            ' every added Keys value must give a distinct text.
            Dim actionIdsToUpdate As New Dictionary(Of String, String)
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad0.ToString, "0")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad1.ToString, "1")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad2.ToString, "2")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad3.ToString, "3")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad4.ToString, "4")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad5.ToString, "5")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad6.ToString, "6")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad7.ToString, "7")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad8.ToString, "8")
            actionIdsToUpdate.Add(Windows.Forms.Keys.NumPad9.ToString, "9")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Delete.ToString, "Delete")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Decimal.ToString, "Decimal")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Subtract.ToString, "-")
            actionIdsToUpdate.Add(Windows.Forms.Keys.A.ToString, "a")
            actionIdsToUpdate.Add(Windows.Forms.Keys.B.ToString, "b")
            actionIdsToUpdate.Add(Windows.Forms.Keys.C.ToString, "c")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D.ToString, "d")
            actionIdsToUpdate.Add(Windows.Forms.Keys.E.ToString, "e")
            actionIdsToUpdate.Add(Windows.Forms.Keys.F.ToString, "f")
            actionIdsToUpdate.Add(Windows.Forms.Keys.G.ToString, "g")
            actionIdsToUpdate.Add(Windows.Forms.Keys.H.ToString, "h")
            actionIdsToUpdate.Add(Windows.Forms.Keys.I.ToString, "i")
            actionIdsToUpdate.Add(Windows.Forms.Keys.J.ToString, "j")
            actionIdsToUpdate.Add(Windows.Forms.Keys.K.ToString, "k")
            actionIdsToUpdate.Add(Windows.Forms.Keys.L.ToString, "l")
            actionIdsToUpdate.Add(Windows.Forms.Keys.M.ToString, "m")
            actionIdsToUpdate.Add(Windows.Forms.Keys.N.ToString, "n")
            actionIdsToUpdate.Add(Windows.Forms.Keys.O.ToString, "o")
            actionIdsToUpdate.Add(Windows.Forms.Keys.P.ToString, "p")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Q.ToString, "q")
            actionIdsToUpdate.Add(Windows.Forms.Keys.R.ToString, "r")
            actionIdsToUpdate.Add(Windows.Forms.Keys.S.ToString, "s")
            actionIdsToUpdate.Add(Windows.Forms.Keys.T.ToString, "t")
            actionIdsToUpdate.Add(Windows.Forms.Keys.U.ToString, "u")
            actionIdsToUpdate.Add(Windows.Forms.Keys.V.ToString, "v")
            actionIdsToUpdate.Add(Windows.Forms.Keys.W.ToString, "w")
            actionIdsToUpdate.Add(Windows.Forms.Keys.X.ToString, "x")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Y.ToString, "y")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Z.ToString, "z")
            ' The modifiers are OR-ed into one Keys value before ToString, so the lookup text also
            ' carries the modifier names.
            actionIdsToUpdate.Add((Windows.Forms.Keys.E Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "€")
            actionIdsToUpdate.Add((Windows.Forms.Keys.A Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "@")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Clear.ToString, "Clear")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Space.ToString, " ")
            actionIdsToUpdate.Add(Windows.Forms.Keys.CapsLock.ToString, "CapsLock")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Add.ToString, "+")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Multiply.ToString, "*")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Divide.ToString, "/")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemBackslash.ToString, "<")
            actionIdsToUpdate.Add((Windows.Forms.Keys.OemBackslash Or Windows.Forms.Keys.Shift).ToString, ">")
            actionIdsToUpdate.Add((Windows.Forms.Keys.OemPeriod Or Windows.Forms.Keys.Shift).ToString, ".")
            actionIdsToUpdate.Add((Windows.Forms.Keys.Oemcomma Or Windows.Forms.Keys.Shift).ToString, "?")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Oem8.ToString, "!")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D8.ToString, "_")
            actionIdsToUpdate.Add((Windows.Forms.Keys.D3 Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "#")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D5.ToString, "(")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemOpenBrackets.ToString, ")")
            actionIdsToUpdate.Add((Windows.Forms.Keys.D5 Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "[")
            actionIdsToUpdate.Add((Windows.Forms.Keys.OemOpenBrackets Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "]")
            actionIdsToUpdate.Add((Windows.Forms.Keys.F12 Or Windows.Forms.Keys.Alt).ToString, "{")
            actionIdsToUpdate.Add((Windows.Forms.Keys.F14 Or Windows.Forms.Keys.Alt).ToString, "}")
            actionIdsToUpdate.Add((Windows.Forms.Keys.D8 Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "\")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Oemplus.ToString, "=")
            actionIdsToUpdate.Add((Windows.Forms.Keys.D6 Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "|")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemSemicolon.ToString, "$")
            actionIdsToUpdate.Add((Windows.Forms.Keys.Oemtilde Or Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Control).ToString, "%")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemQuestion.ToString, ":")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemPeriod.ToString, ";")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D1.ToString, "&")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D4.ToString, "'")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D3.ToString, """")
            actionIdsToUpdate.Add(Windows.Forms.Keys.OemCloseBrackets.ToString, "â")
            actionIdsToUpdate.Add((Windows.Forms.Keys.R Or Windows.Forms.Keys.F17 Or Windows.Forms.Keys.Alt).ToString, "ê")
            actionIdsToUpdate.Add((Windows.Forms.Keys.W Or Windows.Forms.Keys.F17 Or Windows.Forms.Keys.Alt).ToString, "î")
            actionIdsToUpdate.Add((Windows.Forms.Keys.OemBackslash Or Windows.Forms.Keys.Alt).ToString, "ô")
            actionIdsToUpdate.Add((Windows.Forms.Keys.Multiply Or Windows.Forms.Keys.F17 Or Windows.Forms.Keys.Alt).ToString, "û")
            actionIdsToUpdate.Add((Windows.Forms.Keys.X Or Windows.Forms.Keys.F17 Or Windows.Forms.Keys.Alt).ToString, "ï")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D0.ToString, "à")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D7.ToString, "è")
            actionIdsToUpdate.Add(Windows.Forms.Keys.Oemtilde.ToString, "ù")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D2.ToString, "é")
            actionIdsToUpdate.Add(Windows.Forms.Keys.D9.ToString, "ç")

            While Not GMR.EOF

                Dim updateDatabase As Boolean = False

                Dim actionPadDescription As String = GBString.ConvertFromSQL(GMR.rdoColumns("XMLDescription").Value)
                ' Normalizes XMLDescription the same way as UpdateActionPadActionId: "Empty" is
                ' left alone, and any other non-XML text is trimmed, cut from its first "<" to its
                ' last ">" and always written back.
                If Not (actionPadDescription.StartsWith("<") AndAlso actionPadDescription.EndsWith(">")) Then
                    ' Last chance to have a legacy definition.
                    If String.Compare(actionPadDescription, "Empty") = 0 Then
                        ' Do nothing in this case.
                    Else
                        updateDatabase = True
                        ' Legacy definition.
                        actionPadDescription = actionPadDescription.Trim
                        Dim startIndex As Integer = actionPadDescription.IndexOf("<")
                        Dim endIndex As Integer = actionPadDescription.LastIndexOf(">")
                        If startIndex >= 0 AndAlso endIndex > startIndex Then actionPadDescription = actionPadDescription.Substring(startIndex, endIndex - startIndex + 1)
                    End If
                End If

                For Each keyStr As String In actionIdsToUpdate.Keys

                    ' The whole entry, including the closing " />", must match. Example:
                    ' Value="NumPad1" becomes Value="U+0031;1" and Value="Delete" becomes
                    ' Value="U+007F;Delete". A converted value starts with U+, which no key text
                    ' does, so it is not matched again.
                    Dim lookFor As String = "<StringDictionaryEntry Key=""referenceids"" Value=""" & keyStr & """ />"

                    If actionPadDescription.Contains(lookFor) Then
                        actionPadDescription = actionPadDescription.Replace(lookFor, "<StringDictionaryEntry Key=""referenceids"" Value=""" & GetHexaString(actionIdsToUpdate(keyStr)) & """ />")
                        updateDatabase = True
                    End If
                Next

                If updateDatabase Then
                    qry = "UPDATE [ActionPad] SET [XMLDescription]" &
                        VBtoSQLEgal(actionPadDescription) &
                        " WHERE [CompanyCode]" &
                        VBtoSQLEgal(GBString.ConvertFromSQL(GMR.rdoColumns("CompanyCode").Value)) &
                        " AND [Code]" &
                        VBtoSQLEgal(GBString.ConvertFromSQL(GMR.rdoColumns("Code").Value))
                    gDataGVMDB.ExecuteQuery(qry)
                End If

                GMR.MoveNext()
            End While

            If Not GMR Is Nothing Then GMR.Close() : GMR = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Builds "U+" plus four upper-case hex digits of a character code, then ";" and a name. The
    ''' named keys listed get a fixed code and keep their name, and the four brackets keep their own
    ''' code but get a word as the name. Examples: "a" gives U+0061;a and "&lt;" gives
    ''' U+003C;LowerThan, while " " falls to the default and gives U+0020; followed by a space.
    ''' </summary>
    Private Function GetHexaString(c As String) As String

        Dim delimitor As String = ";"

        Select Case c
            Case "Delete" : Return "U+007F" & delimitor & c
            Case "Clear" : Return "U+239A" & delimitor & c
            Case "Space" : Return "U+" & AscW(" "c).ToString("X4") & delimitor & c
            Case "BackSpace" : Return "U+0008" & delimitor & c
            Case "CapsLock" : Return "U+21EA" & delimitor & c
            Case "Decimal" : Return "U+002E" & delimitor & c
            Case "{" : Return "U+" & AscW(c).ToString("X4") & delimitor & "LeftCurlyBracket"
            Case "}" : Return "U+" & AscW(c).ToString("X4") & delimitor & "RightCurlyBracket"
            Case "<" : Return "U+" & AscW(c).ToString("X4") & delimitor & "LowerThan"
            Case ">" : Return "U+" & AscW(c).ToString("X4") & delimitor & "GreaterThan"
        End Select

        ' Any other string uses the code of its first character only. AscW throws an
        ' ArgumentException on an empty string.
        Return "U+" & AscW(c).ToString("X4") & delimitor & c

    End Function

    ''' <summary>
    ''' Removes the Temp entry from the Copy section of GBasic.ini.
    ''' </summary>
    Private Sub UpdateGBasic()
        Dim GC As New GConfig
        GC.Init(GPath & "\INI\GBasic.ini")
        GC.DeleteKey("Copy", "Temp")
    End Sub

    ''' <summary>
    ''' Creates SaleSupport in GSharedData, then its primary key, then a foreign key to SaleInfo.
    ''' Each step runs only when the previous one succeeded, so if CREATE TABLE fails neither
    ''' constraint is attempted. No version check guards this step.
    ''' </summary>
    Private Sub UpdateGSharedData()
        Dim GC As New GConfig, Res As Boolean
        Dim Connection As String = "", Query As String, MDB As New GVMDB
        'GSharedData.mdb
        GC.Init(GPath & "\Ini\GSharedData.ini")
        Res = GC.ReadString("Database", "GSharedData", "", Connection)
        If Res Then Res = MDB.Init(Connection)

        If Res Then
            Query = "CREATE TABLE SaleSupport (CompanyCode char(5) not null,"
            Query &= " SCashState_InternalRef char(39) not null,"
            Query &= "InternalRef float not null, NumOrder smallint not null,"
            Query &= " SerialNumber varchar(39) null)"
            Res = MDB.ExecuteQuery(Query)
        End If
        If Res Then
            Query = "ALTER TABLE SaleSupport ADD CONSTRAINT SaleSupport_PK PRIMARY KEY (CompanyCode,SCashState_InternalRef,InternalRef,NumOrder)"
            Res = MDB.ExecuteQuery(Query)
        End If
        If Res Then
            Query = "ALTER TABLE SaleSupport ADD CONSTRAINT SaleSupport1_FK FOREIGN KEY "
            Query &= "(CompanyCode,SCashState_InternalRef,InternalRef) REFERENCES SaleInfo(CompanyCode,SCashState_InternalRef,InternalRef)"
            Res = MDB.ExecuteQuery(Query)
        End If

        MDB.Dispose() : MDB = Nothing
    End Sub

    ''' <summary>
    ''' Client variant that writes to ClientSaleMoreInfo, mapping the inherited SaleOperation_
    ''' fields onto the ClientSaleOperation_ columns. Init and Convert are inherited unchanged.
    ''' </summary>
    Private Class TmpClientSaleMoreInfo
        Inherits TmpSaleMoreInfo
        Protected Overrides Function Update(ByVal VMDB As GVMDB) As Boolean
            Dim Query As String
            Query = "UPDATE ClientSaleMoreInfo SET "
            Query &= "  Info=" & VBtoSQL(Info)
            Query &= ", Quantity=" & Quantity
            Query &= ", NumOrder=" & NumOrder
            ' The WHERE clause identifies the row by all its key fields, including MoreInfoCode,
            ' which still holds CTNUM when Convert calls Update.
            Query &= " WHERE ClientSaleOperation_CompanyCode" & VBtoSQLEgal(SaleOperation_CompanyCode)
            Query &= " AND ClientSaleOperation_CashStateRef" & VBtoSQLEgal(SaleOperation_CashStateRef)
            Query &= " AND ClientSaleOperation_InternalRef=" & SaleOperation_InternalRef
            Query &= " AND InternalRef=" & InternalRef
            Query &= " AND MoreInfoCompanyCode" & VBtoSQLEgal(MoreInfoCompanyCode)
            Query &= " AND MoreInfoCode" & VBtoSQLEgal(MoreInfoCode)
            Return VMDB.ExecuteQuery(Query)
        End Function
        Protected Overrides Function AddNew(ByVal VMDB As GVMDB) As Boolean
            Dim Query As String
            Query = "INSERT INTO ClientSaleMoreInfo(ClientSaleOperation_CompanyCode,ClientSaleOperation_CashStateRef,"
            Query &= "ClientSaleOperation_InternalRef,MoreInfoCompanyCode,MoreInfoCode,InternalRef,Info,Quantity,NumOrder)"
            Query &= " VALUES (" & VBtoSQL(SaleOperation_CompanyCode)
            Query &= "," & VBtoSQL(SaleOperation_CashStateRef)
            Query &= "," & SaleOperation_InternalRef
            Query &= "," & VBtoSQL(MoreInfoCompanyCode)
            Query &= "," & VBtoSQL(MoreInfoCode)
            Query &= "," & InternalRef
            Query &= "," & VBtoSQL(Info)
            Query &= "," & Quantity
            Query &= "," & NumOrder
            Query &= ")"
            Return VMDB.ExecuteQuery(Query)
        End Function
    End Class

    ''' <summary>
    ''' Holds one SaleMoreInfo row from the CTNUM join and rewrites it. Init loads the fields.
    ''' Convert changes Info and calls Update, then may change Info, MoreInfoCode and InternalRef
    ''' and call AddNew; the subclass redirects those two writes to another table.
    ''' </summary>
    Private Class TmpSaleMoreInfo
        Public SaleOperation_CompanyCode As String
        Public SaleOperation_CashStateRef As String
        Public SaleOperation_InternalRef As Double
        Public InternalRef As Double
        Public MoreInfoCompanyCode As String
        Public MoreInfoCode As String
        Public Info As String
        Public Quantity As Integer
        Public NumOrder As Integer

        ''' <summary>
        ''' Converts only an Info that splits into exactly three parts around underscores; any other
        ''' Info returns True unchanged. Example: Info "P_Q_R-S" with numControlTicket 100 and
        ''' NumOrder 3 updates the CTNUM row to "R-S", and with InsertUPID adds a UPID row
        ''' "P_Q_102". Returns False as soon as a write fails.
        ''' </summary>
        Public Function Convert(ByVal numControlTicket As Integer, ByVal VMDB As GVMDB, ByVal InsertUPID As Boolean) As Boolean
            Dim s As String() = Info.Split(CChar("_")), Res As Boolean
            If s.Length = 3 Then
                Info = s(2) : Res = Update(VMDB) : If Not Res Then Return False
                If InsertUPID Then
                    ' NumOrder 1 gives numControlTicket itself, NumOrder 2 the next number, and so
                    ' on.
                    Info = s(0) + "_" + s(1) + "_" + (numControlTicket + NumOrder - 1).ToString
                    ' Update has already matched the existing row by its CTNUM code and original
                    ' InternalRef. Only after that are the code and InternalRef changed, so the
                    ' new row gets its own code and a fresh InternalRef from GB.
                    MoreInfoCode = "UPID" : InternalRef = GB.InternalRef : Res = AddNew(VMDB)
                    If Not Res Then Return False
                End If
            End If
            Return True
        End Function

        Protected Overridable Function Update(ByVal VMDB As GVMDB) As Boolean
            Dim Query As String
            Query = "UPDATE SaleMoreInfo SET "
            Query &= "  Info=" & VBtoSQL(Info)
            Query &= ", Quantity=" & Quantity
            Query &= ", NumOrder=" & NumOrder
            Query &= " WHERE SaleOperation_CompanyCode" & VBtoSQLEgal(SaleOperation_CompanyCode)
            Query &= " AND SaleOperation_CashStateRef" & VBtoSQLEgal(SaleOperation_CashStateRef)
            Query &= " AND SaleOperation_InternalRef=" & SaleOperation_InternalRef
            Query &= " AND InternalRef=" & InternalRef
            Query &= " AND MoreInfoCompanyCode" & VBtoSQLEgal(MoreInfoCompanyCode)
            Query &= " AND MoreInfoCode" & VBtoSQLEgal(MoreInfoCode)
            Return VMDB.ExecuteQuery(Query)
        End Function
        Protected Overridable Function AddNew(ByVal VMDB As GVMDB) As Boolean
            Dim Query As String
            Query = "INSERT INTO SaleMoreInfo(SaleOperation_CompanyCode,SaleOperation_CashStateRef,"
            Query &= "SaleOperation_InternalRef,MoreInfoCompanyCode,MoreInfoCode,InternalRef,Info,Quantity,NumOrder)"
            Query &= " VALUES (" & VBtoSQL(SaleOperation_CompanyCode)
            Query &= "," & VBtoSQL(SaleOperation_CashStateRef)
            Query &= "," & SaleOperation_InternalRef
            Query &= "," & VBtoSQL(MoreInfoCompanyCode)
            Query &= "," & VBtoSQL(MoreInfoCode)
            Query &= "," & InternalRef
            Query &= "," & VBtoSQL(Info)
            Query &= "," & Quantity
            Query &= "," & NumOrder
            Query &= ")"
            Return VMDB.ExecuteQuery(Query)
        End Function
        ''' <summary>
        ''' Reads the columns by their SaleOperation_ names, which is why the client query aliases
        ''' its columns. Text values go through GBString.SQLToVB, and numbers through CDbl and CInt.
        ''' </summary>
        Public Sub Init(ByVal result As GMDBResultSet)
            Dim CTVal As New GBString
            CTVal.SQLToVB(result.rdoColumns("SaleOperation_CompanyCode").Value) : SaleOperation_CompanyCode = CTVal.Value
            CTVal.SQLToVB(result.rdoColumns("SaleOperation_CashStateRef").Value) : SaleOperation_CashStateRef = CTVal.Value
            SaleOperation_InternalRef = CDbl(result.rdoColumns("SaleOperation_InternalRef").Value)
            InternalRef = CDbl(result.rdoColumns("InternalRef").Value)
            CTVal.SQLToVB(result.rdoColumns("MoreInfoCompanyCode").Value) : MoreInfoCompanyCode = CTVal.Value
            CTVal.SQLToVB(result.rdoColumns("MoreInfoCode").Value) : MoreInfoCode = CTVal.Value
            CTVal.SQLToVB(result.rdoColumns("Info").Value) : Info = CTVal.Value
            Quantity = CInt(result.rdoColumns("Quantity").Value)
            NumOrder = CInt(result.rdoColumns("NumOrder").Value)
        End Sub
    End Class

    ''' <summary>
    ''' DAO counterpart of TmpSaleMoreInfo for SSaleMoreInfo in the sale files. It uses the same
    ''' split, but always adds the UPID row, and the more-info code lives in Code.
    ''' </summary>
    Private Class TmpSSaleMoreInfo
        Public CompanyCode As String
        Public SCashState_InternalRef As String
        Public SOperation_InternalRef As Double
        Public InternalRef As Double
        Public Code As String
        Public Info As String
        Public Quantity As Integer
        Public NumOrder As Integer

        Public Function Convert(ByVal numControlTicket As Integer, ByVal VMDB As GVMDBDAO) As Boolean
            Dim s As String() = Info.Split(CChar("_")), Res As Boolean
            If s.Length = 3 Then
                Info = s(2) : Res = Update(VMDB) : If Not Res Then Return False
                ' Uses the same ticket arithmetic as TmpSaleMoreInfo.Convert: the first two parts
                ' plus numControlTicket + NumOrder - 1.
                Info = s(0) + "_" + s(1) + "_" + (numControlTicket + NumOrder - 1).ToString
                Code = "UPID" : InternalRef = GB.InternalRef : Res = AddNew(VMDB)
                If Not Res Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Matches the row by the original Code, still CTNUM, and the original InternalRef, so it
        ''' must run before Convert changes them.
        ''' </summary>
        Private Function Update(ByVal VMDB As GVMDBDAO) As Boolean
            Dim Query As String
            Query = "UPDATE SSaleMoreInfo SET "
            Query &= "  Info=" & VBtoSQL(Info)
            Query &= ", Quantity=" & Quantity
            Query &= ", NumOrder=" & NumOrder
            Query &= " WHERE CompanyCode" & VBtoSQLEgal(CompanyCode)
            Query &= " AND SCashState_InternalRef" & VBtoSQLEgal(SCashState_InternalRef)
            Query &= " AND SOperation_InternalRef=" & SOperation_InternalRef
            Query &= " AND InternalRef=" & InternalRef
            Query &= " AND Code" & VBtoSQLEgal(Code)
            Return VMDB.ExecuteQuery(Query)
        End Function
        Private Function AddNew(ByVal VMDB As GVMDBDAO) As Boolean
            Dim Query As String
            Query = "INSERT INTO SSaleMoreInfo(CompanyCode,SCashState_InternalRef,"
            Query &= "SOperation_InternalRef,InternalRef,Code,Info,Quantity,NumOrder)"
            Query &= " VALUES (" & VBtoSQL(CompanyCode)
            Query &= "," & VBtoSQL(SCashState_InternalRef)
            Query &= "," & SOperation_InternalRef
            Query &= "," & InternalRef
            Query &= "," & VBtoSQL(Code)
            Query &= "," & VBtoSQL(Info)
            Query &= "," & Quantity
            Query &= "," & NumOrder
            Query &= ")"
            Return VMDB.ExecuteQuery(Query)
        End Function
        ''' <summary>
        ''' Reads by DAO field names, which match the columns selected in UpdateGSaleCTNUM.
        ''' </summary>
        Public Sub Init(ByVal result As DAO.Recordset)
            Dim CTVal As New GBString
            CTVal.SQLToVB(result.Fields.Item("CompanyCode").Value) : CompanyCode = CTVal.Value
            CTVal.SQLToVB(result.Fields.Item("SCashState_InternalRef").Value) : SCashState_InternalRef = CTVal.Value
            SOperation_InternalRef = CDbl(result.Fields.Item("SOperation_InternalRef").Value)
            InternalRef = CDbl(result.Fields.Item("InternalRef").Value)
            CTVal.SQLToVB(result.Fields.Item("Code").Value) : Code = CTVal.Value
            CTVal.SQLToVB(result.Fields.Item("Info").Value) : Info = CTVal.Value
            Quantity = CInt(result.Fields.Item("Quantity").Value)
            NumOrder = CInt(result.Fields.Item("NumOrder").Value)
        End Sub
    End Class

End Module
