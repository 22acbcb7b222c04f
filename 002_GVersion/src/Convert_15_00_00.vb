''' <summary>
''' Carries the installed databases to 15.0.0. Conversion_15_00_00 is the only public entry, and it
''' runs the private steps in a fixed order, tracing each one first. Each step finds its own
''' database, either from the list GetGInvoicingDatabases returns or from a name read from an INI
''' file under GPath. It opens that database as a GVMDB and disposes it when done. Only the
''' GInvoicing and GDTA steps check IsUpdatable against VERSION, and only GInvoicing stores the new
''' version. The GSDControl step calls GetParentCompanies, which recurses to expand each domain into
''' all its ancestors.
''' </summary>
Module Convert_15_00_00
    Const VERSION As String = "15.0.0"
    ''' <summary>
    ''' Update from 14.0.3 to 15.0.0
    ''' </summary>
    Public Sub Conversion_15_00_00()
        Trace("AddNewServices")
        AddNewServices()
        Trace("Update GInvoicing")
        UpdateGInvoicing()
        Trace("Update GDTA")
        UpdateGDta()
        Trace("Update GSDControl")
        UpdateGSDControl()
        Trace("Update GData")
        UpdateGData()
    End Sub

    Private Sub AddNewServices()
        ' Registers the SSRAttribute service through the shared AddNewServiceCompanyAndUser
        ' helper, for the back-office cash desk type with the company-default option; the numeric
        ' and mask arguments are passed on as given.
        AddNewServiceCompanyAndUser("SSRAttribute", "40000000000000000000000000200042", 278, GDeclaration.ECashDeskType.ECDTBackOffice _
                                    , True, GDeclaration.EAddNewService.EANSCompanyDefault, "")
    End Sub

    Private Sub UpdateGInvoicing()
        ' Every listed database is disposed at the end of its pass, whether it was updated or not.
        For Each vmdb As GVMDB In GetGInvoicingDatabases(True)
            If vmdb.IsUpdatable(VERSION) Then
                ' When the marker check reports the change as already present, the IComment
                ' extension is skipped, but the version is still stamped below.
                If Not IsDataBaseAlreadyUpdated(vmdb) Then
                    If vmdb.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
                        vmdb.ExtendColumn("Config", "IComment", "varchar (512) null")
                    Else
                        vmdb.ExtendColumn("Config", "IComment", "LONGTEXT null")
                    End If
                End If
                vmdb.SetVersionNumber(VERSION)
            End If
            vmdb.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Reads the Comment column of Geski and looks only at the first row returned. If its trimmed
    ''' text equals the marker, Comment is cleared in every row and True comes back. A NULL comment,
    ''' other text or a failed query gives False. The result set is closed on each path, including a
    ''' failed query that still handed one back.
    ''' </summary>
    Private Function IsDataBaseAlreadyUpdated(vmdb As GVMDB) As Boolean
        Dim rs As GBasic.GMDBResultSet = Nothing
        Dim nbr As Integer
        If vmdb.ExecuteQueryWithResult("SELECT Comment FROM Geski", rs, nbr) Then

            If Not IsDBNull(rs.rdoColumns("Comment").Value) Then
                If Trim(rs.rdoColumns("Comment").Value) = "MAJ GSEV-4822" Then
                    rs.Close()
                    vmdb.ExecuteQuery("UPDATE Geski set Comment = NULL")
                    Return True
                End If
            End If
            rs.Close()
        Else
            If rs IsNot Nothing Then rs.Close()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the database name from the GDTA key of GDTA.ini, with "GDTA" as the fallback value.
    ''' The body runs only for SQL Server and only when IsUpdatable is true for 15.0.0.
    ''' </summary>
    Private Sub UpdateGDta()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As New GVMDB, bOk As Boolean, sSQL As String, rs As GBasic.GMDBResultSet
        gconfig.Init(GPath & "\INI\GDTA.ini")
        bOk = gconfig.ReadString("Database", "GDTA", "GDTA", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)
        If bOk And vmdb.IsUpdatable(VERSION) Then
            If vmdb.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
                '---------------- Needed for the SKI Solution
                sSQL = "SELECT ACPermissionSerialNumber FROM TicketItem WHERE TicketItemID IS NULL"
                rs = Nothing
                ' Probes for the column by selecting it. A failing query is taken to mean
                ' ACPermissionSerialNumber is absent, and only then is the column added.
                bOk = vmdb.ExecuteQueryWithResultNoNbr(sSQL, rs)
                If bOk Then rs.Close()
                If Not bOk Then bOk = vmdb.AddColumn("TicketItem", "ACPermissionSerialNumber", "varchar(32) null", Nothing, Nothing)
                ' The first CompanyCode found supplies a real key value for the test insert. An
                ' empty table leaves gs without a value, which skips the key rebuild and the Geski
                ' reset.
                sSQL = "SELECT TOP 1 CompanyCode FROM [370WebCashDesk]"
                bOk = vmdb.ExecuteQueryWithResultNoNbr(sSQL, rs)
                Dim gs As New GBasic.GBString
                If bOk AndAlso Not rs.EOF Then gs.SQLToVB(rs.rdoColumns("CompanyCode").Value)
                If bOk Then rs.Close()
                If Not String.IsNullOrEmpty(gs.Value) Then
                    vmdb.BeginTransaction()
                    ' Only TicketSellerName is NULL in this row; the other fields get fixed filler
                    ' values so the insert tests that column alone.
                    sSQL = "INSERT INTO [370WebCashDesk] (CompanyCode,ContractorId,CashDeskId,ClientID,UserName,TicketSellerName) VALUES (" & gs.VBtoSQL
                    sSQL &= ",0,0,'X','X',NULL)"
                    bOk = vmdb.ExecuteQuery(sSQL)
                    ' The placeholder row only tests that TicketSellerName still takes NULL: it is
                    ' rolled back whether or not it went in.
                    vmdb.EndTransaction(False)
                    If bOk Then
                        ' Order matters: the row is inserted and rolled back, then
                        ' TicketSellerName is made not null, then the old key is dropped and
                        ' rebuilt. Each step runs only if the one before succeeded.
                        bOk = vmdb.ExtendColumn("[370WebCashDesk]", "TicketSellerName", "Varchar(15) not null")
                        If bOk Then
                            bOk = vmdb.ExecuteQuery("ALTER TABLE [370WebCashDesk] DROP CONSTRAINT [370WebCashDesk_PK]")
                        End If
                        If bOk Then
                            sSQL = "ALTER TABLE [370WebCashDesk] ADD CONSTRAINT [370WebCashDesk_PK] PRIMARY KEY"
                            sSQL &= " (CompanyCode,ContractorID,TicketSellerName)"
                            bOk = vmdb.ExecuteQuery(sSQL)
                        End If
                    End If

                    ' Runs whenever a company code was found, whether or not the key rebuild
                    ' succeeded, and clears Comment in every Geski row.
                    vmdb.ExecuteQuery("UPDATE Geski SET Comment = NULL")
                End If
            End If
        End If
        vmdb.Dispose()
    End Sub

    ''' <summary>
    ''' Creates ACSkiPool and fills it only if both the table and its primary key were created, so a
    ''' run where CreateTable fails inserts nothing. For each ACSkiCompany row, one row is written
    ''' per ancestor of its SDCompanyCode, with the ancestor as SDDomainOrg and the company's own
    ''' domain as SDDomainEmit. A company without parents gets no rows.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = String.Empty, vmdb As New GVMDB, bOk As Boolean, SDCompanyCode As Short, sGcompanyCode As New GBasic.GBString
        gconfig.Init(GPath & "\Ini\GSDControl.ini")
        If gconfig.ReadString("Database", "GSDControl", "", sDatabaseName, False) Then
            If vmdb.Init(sDatabaseName) Then
                bOk = vmdb.CreateTable("CREATE TABLE ACSkiPool(CompanyCode CHAR(5) NOT NULL, SDDomainOrg SMALLINT NOT NULL,SDDomainEmit SMALLINT NOT NULL)")
                If bOk Then bOk = vmdb.ExecuteQuery("ALTER TABLE ACSkiPool ADD CONSTRAINT ACSkiPool_PK PRIMARY KEY (CompanyCode,SDDomainOrg)")
                If bOk Then
                    Dim sSQL As String = "SELECT GCompanyCode, SDCompanyCode FROM ACSkiCompany", mdbrs As GBasic.GMDBResultSet = Nothing

                    If vmdb.ExecuteQueryWithResultNoNbr(sSQL, mdbrs) Then
                        While Not mdbrs.EOF
                            SDCompanyCode = mdbrs.rdoColumns("SDCompanyCode").Value
                            sGcompanyCode.SQLToVB(mdbrs.rdoColumns("GCompanyCode").Value)
                            'Recursive loop to look for parent-child Tree starting with the code 
                            Dim listSD As List(Of Short) = GetParentCompanies(SDCompanyCode, vmdb)
                            If listSD.Count > 0 Then
                                For Each sd As Short In listSD
                                    ' For example, SDCompanyCode 10 with ancestors [5, 2] gives
                                    ' two rows under that company code: SDDomainOrg 5 and
                                    ' SDDomainOrg 2, both with SDDomainEmit 10.
                                    sSQL = "INSERT INTO ACSkiPool (CompanyCode, SDDomainOrg, SDDomainEmit) VALUES (" & sGcompanyCode.VBtoSQL
                                    sSQL &= "," & sd.ToString
                                    sSQL &= "," & SDCompanyCode.ToString & ")"
                                    vmdb.ExecuteQuery(sSQL)
                                Next
                            End If
                            mdbrs.MoveNext()
                        End While
                        mdbrs.Close()
                    End If
                End If
                vmdb.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows ACSkiDomainLinks upward. The direct parents come first, in query order, followed by
    ''' the ancestors gathered from each parent in turn. With links 10→5, 10→7 and 5→2, a call with
    ''' 10 finds [5, 7], then adds [2] from 5 and nothing from 7, giving [5, 7, 2]. Recursion stops
    ''' at a code with no parent row, and a code reached through two paths is listed twice.
    ''' </summary>
    Private Function GetParentCompanies(childCompany As Short, mdb As GVMDB) As List(Of Short)
        Dim sSQL As String = "SELECT SDDomainCodeParent FROM ACSkiDomainLinks WHERE SDDomainCodeChild = " & childCompany.ToString, mdbrs As GBasic.GMDBResultSet = Nothing, iNbr As Integer, bOk As Boolean, parentCompany As Short
        Dim resultat As New List(Of Short)
        bOk = mdb.ExecuteQueryWithResult(sSQL, mdbrs, iNbr)
        If bOk And iNbr > 0 Then
            While Not mdbrs.EOF
                parentCompany = mdbrs.rdoColumns("SDDomainCodeParent").Value
                resultat.Add(parentCompany)
                mdbrs.MoveNext()
            End While
        End If
        If bOk Then mdbrs.Close()
        'For all parents found, look for the parents of each one
        If resultat.Count > 0 Then
            Dim listOfParent As New List(Of Short)
            For Each parentCom As Short In resultat
                listOfParent.AddRange(GetParentCompanies(parentCom, mdb))
            Next
            resultat.AddRange(listOfParent)
        End If
        Return resultat
    End Function

    ''' <summary>
    ''' Adds four nullable char(5) columns with no version check. Each result overwrites bOk, so a
    ''' failing column does not stop the others.
    ''' </summary>
    Private Sub UpdateGData()
        Dim gconfig As New GBasic.GConfig, sDatabaseName As String = "", vmdb As New GVMDB, bOk As Boolean
        gconfig.Init(GPath & "\Ini\GData.ini")
        bOk = gconfig.ReadString("Database", "GData", "", sDatabaseName, False)
        If bOk Then bOk = vmdb.Init(sDatabaseName)
        If bOk Then
            bOk = vmdb.AddColumn("Company", "AddReportInfo_CompanyCode", "Char(5) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("Company", "AddReportInfo_Code", "Char(5) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("Config", "BlockingReason_CompanyCode", "Char(5) null", Nothing, Nothing)
            bOk = vmdb.AddColumn("Config", "BlockingReason_Code", "Char(5) null", Nothing, Nothing)
            vmdb.Dispose() : vmdb = Nothing
        End If
    End Sub

End Module
