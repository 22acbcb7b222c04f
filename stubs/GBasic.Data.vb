' Stand-in for the maker's GBasic library: DSNs, databases and the SQL Server stand-in.
' An Access (.mdb) database here is a SQLite file; a SQL Server database is a SQLite file
' <database>.db in the folder <GSQLSERVER_DATA>/<server>. Without GSQLSERVER_DATA no SQL Server
' is reachable. Every statement goes through OnTrace with its status.
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Mono.Data.Sqlite

Namespace GBasic

    ''' <summary>An ODBC DSN, kept where Windows keeps system DSNs: HKLM\SOFTWARE\ODBC\ODBC.INI\name.</summary>
    Public Class GDsn
        Public Const AccessDriver As String = "Microsoft Access Driver (*.mdb)"
        Public Const SQLServerDriver As String = "SQL Server"
        Private Const OdbcIni As String = "SOFTWARE\ODBC\ODBC.INI"

        Public Property Name As String = ""
        Public Property Type As GDeclaration.EDBDriverType
        Public Property AccessDBQ As String = ""
        Public Property AccessSystemDB As String = ""
        Public Property SQLServer As String = ""
        Public Property SQLDatabase As String = ""

        Public Sub InitAccess(ByVal name As String, ByVal dbq As String)
            Me.Name = name
            Type = GDeclaration.EDBDriverType.EDBJet
            AccessDBQ = dbq
        End Sub

        Public Sub InitSQLServer(ByVal name As String, ByVal server As String, ByVal database As String)
            Me.Name = name
            Type = GDeclaration.EDBDriverType.EDBSQLServer
            SQLServer = server
            SQLDatabase = database
        End Sub

        ''' <summary>The DSN of that name, or Nothing when there is none.</summary>
        Public Shared Function GetDSN(ByVal name As String) As GDsn
            Dim dsn As New GDsn
            If Not dsn.Find(name, GDeclaration.EDBDriverType.EDBUNDEFINED) Then Return Nothing
            Return dsn
        End Function

        ''' <summary>Loads the DSN of that name when it exists and is of that type (any type for EDBUNDEFINED).</summary>
        Public Function Find(ByVal name As String, ByVal type As GDeclaration.EDBDriverType) As Boolean
            If String.IsNullOrEmpty(name) Then Return False
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(OdbcIni & "\" & name)
                If key Is Nothing Then Return False
                Dim driver As String = CStr(key.GetValue("Driver", ""))
                Dim found As GDeclaration.EDBDriverType = If(driver = SQLServerDriver, GDeclaration.EDBDriverType.EDBSQLServer, GDeclaration.EDBDriverType.EDBJet)
                If type <> GDeclaration.EDBDriverType.EDBUNDEFINED AndAlso type <> found Then Return False
                Me.Name = name
                Me.Type = found
                AccessDBQ = CStr(key.GetValue("DBQ", ""))
                AccessSystemDB = CStr(key.GetValue("SystemDB", ""))
                SQLServer = CStr(key.GetValue("Server", ""))
                SQLDatabase = CStr(key.GetValue("Database", ""))
                Return True
            End Using
        End Function

        ''' <summary>Writes the DSN, replacing one of the same name.</summary>
        Public Function Save(ByVal showError As Boolean) As Boolean
            Try
                Registry.LocalMachine.DeleteSubKeyTree(OdbcIni & "\" & Name, False)
                Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(OdbcIni & "\" & Name)
                    If Type = GDeclaration.EDBDriverType.EDBSQLServer Then
                        key.SetValue("Driver", SQLServerDriver)
                        key.SetValue("Server", SQLServer)
                        key.SetValue("Database", SQLDatabase)
                    Else
                        key.SetValue("Driver", AccessDriver)
                        key.SetValue("DBQ", AccessDBQ)
                        key.SetValue("SystemDB", AccessSystemDB)
                    End If
                End Using
                Using sources As RegistryKey = Registry.LocalMachine.CreateSubKey(OdbcIni & "\ODBC Data Sources")
                    sources.SetValue(Name, If(Type = GDeclaration.EDBDriverType.EDBSQLServer, SQLServerDriver, AccessDriver))
                End Using
                Return True
            Catch ex As Exception
                GError.Current.message.Message = ex.Message
                Return False
            End Try
        End Function

        Public Function AddNew(ByVal showError As Boolean) As Boolean
            Return Save(showError)
        End Function

        Public Function Delete(ByVal showError As Boolean) As Boolean
            Registry.LocalMachine.DeleteSubKeyTree(OdbcIni & "\" & Name, False)
            Using sources As RegistryKey = Registry.LocalMachine.CreateSubKey(OdbcIni & "\ODBC Data Sources")
                sources.DeleteValue(Name, False)
            End Using
            Return True
        End Function

        ''' <summary>The SQLite file behind the DSN, or "" when it cannot be reached.</summary>
        Friend Function FilePath() As String
            If Type = GDeclaration.EDBDriverType.EDBSQLServer Then
                Return GSQLServer.DatabaseFile(SQLServer, SQLDatabase)
            End If
            Return GFile.Resolve(AccessDBQ)
        End Function
    End Class

    ''' <summary>The SQL Server stand-in: a folder per server under GSQLSERVER_DATA, a SQLite file per database.</summary>
    Public Class GSQLServer
        Public Const DataVariable As String = "GSQLSERVER_DATA"

        Private _server As String

        ''' <summary>The server's folder, or "" when no such server is reachable.</summary>
        Friend Shared Function ServerFolder(ByVal server As String) As String
            Dim root As String = Environment.GetEnvironmentVariable(DataVariable)
            If String.IsNullOrEmpty(root) OrElse String.IsNullOrEmpty(server) Then Return ""
            Dim folder As String = Path.Combine(root, server.Replace("\"c, "_"c))
            Return If(Directory.Exists(folder), folder, "")
        End Function

        Friend Shared Function DatabaseFile(ByVal server As String, ByVal database As String) As String
            Dim folder As String = ServerFolder(server)
            If folder = "" Then Return ""
            Return Path.Combine(folder, database & ".db")
        End Function

        Public Function Connect(ByVal server As String, ByVal user As String, ByVal password As String) As Boolean
            If ServerFolder(server) = "" Then
                GError.Current.message.Message = "SQL Server " & server & " is not reachable"
                Return False
            End If
            _server = server
            Return True
        End Function

        Public Function IsExistDatabase(ByVal name As String) As Boolean
            Return File.Exists(DatabaseFile(_server, name))
        End Function

        Public Function RenameDatabase(ByVal oldName As String, ByVal newName As String) As Boolean
            Try
                File.Move(DatabaseFile(_server, oldName), DatabaseFile(_server, newName))
                Return True
            Catch ex As Exception
                GError.Current.message.Message = ex.Message
                Return False
            End Try
        End Function
    End Class

    ''' <summary>The statements Jet takes and SQLite refuses, rewritten one rule a line.</summary>
    Friend NotInheritable Class JetRewrite
        ''' <summary>
        ''' SQLite refuses some Jet SQL, so each rule here rewrites one form, applied in order over
        ''' the whole statement by Apply. Jet takes SELECT TOP n, while SQLite wants LIMIT n at the
        ''' end; for example "SELECT DISTINCT TOP 5 Code FROM Client" becomes "SELECT DISTINCT Code
        ''' FROM Client LIMIT 5". Jet writes DROP INDEX name ON table, while SQLite takes DROP INDEX
        ''' name alone. DEFAULT is a keyword SQLite will not take as a bare alias, so it gets
        ''' brackets. The last rule adds a DEFAULT only to an ALTER TABLE ... NOT NULL that has
        ''' none, because SQLite refuses to add a NOT NULL column without a non-null default.
        ''' </summary>
        Private Shared ReadOnly Rules As (Pattern As Regex, Replacement As MatchEvaluator)() = {
            (New Regex("^\s*(SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline), Function(m) m.Groups(1).Value & m.Groups(3).Value & " LIMIT " & m.Groups(2).Value),
            (New Regex("^\s*DROP\s+INDEX\s+(\S+)\s+ON\s+\S+\s*$", RegexOptions.IgnoreCase), Function(m) "DROP INDEX " & m.Groups(1).Value),
            (New Regex("\bAS\s+Default\b", RegexOptions.IgnoreCase), Function(m) "AS [Default]"),
            (New Regex("^(?!.*\bDEFAULT\b)(\s*ALTER\s+TABLE\s+\S+\s+ADD\s+(?:COLUMN\s+)?\S+\s+([A-Za-z]+)[^,]*?\bNOT\s+NULL)\s*$", RegexOptions.IgnoreCase), Function(m) m.Value & " DEFAULT " & ZeroOf(m.Groups(2).Value))
        }

        ''' <summary>The value SQLite gives the rows already there when Jet would leave them empty.</summary>
        Private Shared Function ZeroOf(ByVal type As String) As String
            ' The type is the word after the column name, as the last rule captures it. For
            ' example, "ALTER TABLE Client ADD Flag byte NOT NULL" gives type "byte", which falls
            ' to Case Else, so the statement gains " DEFAULT 0". A VARCHAR column would get ''
            ' instead, and a DATETIME column a fixed date literal.
            Select Case type.ToUpperInvariant()
                Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "MEMO" : Return "''"
                Case "DATETIME", "DATE" : Return "'1900-01-01 00:00:00'"
                Case Else : Return "0"
            End Select
        End Function

        Public Shared Function Apply(ByVal sql As String) As String
            For Each rule In Rules
                sql = rule.Pattern.Replace(sql, rule.Replacement)
            Next
            Return sql
        End Function
    End Class

    ''' <summary>What GMDB and GMDBDAO share: a SQLite connection, the rewrite, the trace.</summary>
    Public MustInherit Class GSqliteBase
        Implements IDisposable

        Private _cn As SqliteConnection
        Private _tx As SqliteTransaction
        Protected BaseName As String = ""

        Public Overridable Sub OnTrace(level As GBasicCS.TraceLevel, baseName As String, method As String, executionTime As Double, status As String, query As String)
        End Sub

        ''' <summary>Opens an existing file; a missing file does not open.</summary>
        Protected Function Open(ByVal file As String, ByVal name As String) As Boolean
            Dispose()
            BaseName = name
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
                GError.Current.message.Message = "Database " & name & " not found: " & file
                OnTrace(GBasicCS.TraceLevel.TraceError, name, "Init", 0, GError.Current.message.Message, "")
                Return False
            End If
            Try
                _cn = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
                _cn.Open()
                Return True
            Catch ex As Exception
                _cn = Nothing
                GError.Current.message.Message = ex.Message
                OnTrace(GBasicCS.TraceLevel.TraceError, name, "Init", 0, ex.Message, "")
                Return False
            End Try
        End Function

        ''' <summary>Runs a statement; rows are read when table is given. Fails (False) on a closed database.</summary>
        Protected Function Run(ByVal method As String, ByVal sql As String, ByVal table As DataTable, Optional ByVal parameters As Object() = Nothing) As Boolean
            Dim started As Date = Now
            Dim status As String = "OK"
            Dim ok As Boolean = False
            Try
                If _cn Is Nothing Then Throw New InvalidOperationException("Database is not open")
                Using cmd As New SqliteCommand(JetRewrite.Apply(sql), _cn, _tx)
                    If parameters IsNot Nothing Then
                        For i As Integer = 0 To parameters.Length - 1
                            cmd.Parameters.AddWithValue("@p" & i, parameters(i))
                        Next
                    End If
                    If table Is Nothing Then
                        cmd.ExecuteNonQuery()
                    Else
                        Using reader As SqliteDataReader = cmd.ExecuteReader()
                            table.Load(reader)
                        End Using
                    End If
                End Using
                ok = True
            Catch ex As Exception
                status = "ERROR: " & ex.Message
                GError.Current.message.Message = ex.Message
            End Try
            OnTrace(GBasicCS.TraceLevel.Query, BaseName, method, (Now - started).TotalMilliseconds, status, sql)
            Return ok
        End Function

        Public Function ExecuteQuery(ByVal sql As String) As Boolean
            Return Run("ExecuteQuery", sql, Nothing)
        End Function

        Protected Function Query(ByVal method As String, ByVal sql As String) As DataTable
            Dim table As New DataTable
            Return If(Run(method, sql, table), table, Nothing)
        End Function

        Public Sub BeginTransaction()
            If _cn IsNot Nothing AndAlso _tx Is Nothing Then _tx = _cn.BeginTransaction()
        End Sub

        Public Sub EndTransaction(ByVal commit As Boolean)
            If _tx Is Nothing Then Return
            If commit Then _tx.Commit() Else _tx.Rollback()
            _tx.Dispose()
            _tx = Nothing
        End Sub

        ''' <summary>Sets a text column of the rows that where selects, the value passed as a parameter.</summary>
        Public Function UpdateBlob(ByVal table As String, ByVal column As String, ByVal where As String, ByVal value As String) As Boolean
            Return Run("UpdateBlob", "UPDATE " & table & " SET " & column & "=@p0 WHERE " & where, Nothing, New Object() {value})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _tx IsNot Nothing Then EndTransaction(False)
            If _cn IsNot Nothing Then
                _cn.Close()
                _cn.Dispose()
                _cn = Nothing
            End If
        End Sub
    End Class

    ''' <summary>A database opened through its DSN.</summary>
    Public Class GMDB
        Inherits GSqliteBase

        Public Property BaseType As GDeclaration.EDBDriverType = GDeclaration.EDBDriverType.EDBUNDEFINED

        ''' <summary>SQLite keeps every text in Unicode whatever its declared type, so no N types are needed.</summary>
        Public ReadOnly Property IsSQLServerUnicode As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function Init(ByVal dsn As String) As Boolean
            Dim d As GDsn = GDsn.GetDSN(dsn)
            If d Is Nothing Then
                GError.Current.message.Message = "DSN " & dsn & " not found"
                OnTrace(GBasicCS.TraceLevel.TraceError, dsn, "Init", 0, GError.Current.message.Message, "")
                Return False
            End If
            BaseType = d.Type
            Return Open(d.FilePath(), dsn)
        End Function

        ''' <summary>The stand-ins keep no passwords, so this is Init.</summary>
        Public Function InitAndTryOldPasswords(ByVal dsn As String) As Boolean
            Return Init(dsn)
        End Function

        Public Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As GMDBResultSet, ByRef count As Integer) As Boolean
            Dim table As DataTable = Query("ExecuteQueryWithResult", sql)
            If table Is Nothing Then Return False
            rs = New GMDBResultSet(table)
            count = table.Rows.Count
            Return True
        End Function

        Public Function ExecuteQueryWithResultNoNbr(ByVal sql As String, ByRef rs As GMDBResultSet) As Boolean
            Return ExecuteQueryWithResult(sql, rs, 0)
        End Function
    End Class

    Public Class GMDBColumn
        Public Property Value As Object
    End Class

    Public Class GMDBResultSet
        Private ReadOnly _table As DataTable
        Private _row As Integer

        Public Sub New(ByVal table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _row >= _table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            _row += 1
        End Sub

        Public Sub Close()
            _row = Integer.MaxValue
        End Sub

        Public ReadOnly Property rdoColumns(ByVal name As String) As GMDBColumn
            Get
                Return New GMDBColumn With {.Value = _table.Rows(_row)(name)}
            End Get
        End Property
    End Class

    ''' <summary>An Access database opened by the path of its .mdb file.</summary>
    Public Class GMDBDAO
        Inherits GSqliteBase

        Public Function Init(ByVal path As String, Optional ByVal exclusive As Boolean = False) As Boolean
            Return Open(GFile.Resolve(path), IO.Path.GetFileName(path))
        End Function

        Public Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As DAO.Recordset, ByRef count As Integer) As Boolean
            Dim table As DataTable = Query("ExecuteQueryWithResult", sql)
            If table Is Nothing Then Return False
            rs = New DAO.Recordset(table)
            count = table.Rows.Count
            Return True
        End Function

        Public Sub SafeCloseResult(ByRef rs As DAO.Recordset)
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
        End Sub

        ''' <summary>Adds the column; with a value, the rows (those whose mainField is set, when given) take it.</summary>
        Public Function AddColumn(ByVal table As String, ByVal column As String, ByVal type As String, Optional ByVal value As String = Nothing, Optional ByVal mainField As String = Nothing) As Boolean
            If Not ExecuteQuery("ALTER TABLE " & table & " ADD " & column & " " & type) Then Return False
            If String.IsNullOrEmpty(value) Then Return True
            Dim sql As String = "UPDATE " & table & " SET " & column & "=" & value
            If Not String.IsNullOrEmpty(mainField) Then sql &= " WHERE " & mainField & " IS NOT NULL"
            Return ExecuteQuery(sql)
        End Function
    End Class

End Namespace
