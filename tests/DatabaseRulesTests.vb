Imports System.IO
Imports GDeclaration = GBasic.GDeclaration
Imports GDsn = GBasic.GDsn
Imports GVersion

''' <summary>GVMDB's schema rules on a database reached through a DSN of each driver.</summary>
Public Class DatabaseRulesTests

    ''' <summary>A database with T(K, Main) holding (1,'a') and (2,NULL), index IX, and Ixnorel rows; opened by DSN.</summary>
    Private Shared Function OpenDb(ByVal driver As GDeclaration.EDBDriverType, ParamArray versions As String()) As (Db As GVMDB, File As String)
        ' The DSN name and the database name are both the scratch folder's name prefixed with "T",
        ' so each call registers its own DSN.
        Dim scratch As String = Installation.UseTestRegistry()
        Dim name As String = "T" & Path.GetFileName(scratch)
        Dim dsn As New GDsn
        Dim file As String
        ' For SQL Server the file is named after the database and placed under a "srv" folder in
        ' GSQLSERVER_DATA; for any other driver it is an .mdb in the scratch folder, handed to
        ' InitAccess. Either way the file is then written with SQLite, so the test can read back
        ' what GVMDB did.
        If driver = GDeclaration.EDBDriverType.EDBSQLServer Then
            Dim server As String = Path.Combine(Environment.GetEnvironmentVariable("GSQLSERVER_DATA"), "srv")
            Directory.CreateDirectory(server)
            dsn.InitSQLServer(name, "srv", name)
            file = Path.Combine(server, name & ".db")
        Else
            file = Path.Combine(scratch, name & ".mdb")
            dsn.InitAccess(name, file)
        End If
        ' The DSN has to be registered before GVMDB.Init, which finds the database by DSN name
        ' alone.
        Assert.True(dsn.AddNew(False))
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            cn.Open()
            ' Row K=1 has Main set and row K=2 has Main NULL, so tests can tell rows that should
            ' receive a value from rows that should not.
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("CREATE TABLE T (K int, Main varchar(1) null); INSERT INTO T VALUES (1,'a'); INSERT INTO T VALUES (2,NULL); CREATE INDEX IX ON T (K); CREATE TABLE Ixnorel (VersionNumber varchar(20), VersionDate datetime)", cn)
                cmd.ExecuteNonQuery()
            End Using
            ' Each version string becomes one Ixnorel row with a NULL date. No strings leaves the
            ' table empty and two strings give two rows, which GetVersionNumber_NeedsExactlyOneRow
            ' relies on.
            For Each v In versions
                Using cmd As New Mono.Data.Sqlite.SqliteCommand("INSERT INTO Ixnorel VALUES (@v, NULL)", cn)
                    cmd.Parameters.AddWithValue("@v", v)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim db As New GVMDB
        Assert.True(db.Init(name))
        ' This checks that the driver was taken from the DSN and not assumed.
        Assert.Equal(driver, db.BaseType)
        Return (db, file)
    End Function

    Private Shared Function Column(ByVal file As String, ByVal col As String) As String()
        ' Because of ORDER BY K, index 0 is the K=1 row and index 1 is the K=2 row. DBNull becomes
        ' Nothing so NULLs can be compared inside arrays.
        Return Installation.Query(file, "SELECT " & col & " FROM T ORDER BY K").Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray()
    End Function

    <Theory>
    <InlineData(GDeclaration.EDBDriverType.EDBJet)>
    <InlineData(GDeclaration.EDBDriverType.EDBSQLServer)>
    Public Sub AddColumn_GivesExistingRowsTheValue_OnlyWhereMainFieldIsSetWhenGiven(ByVal driver As GDeclaration.EDBDriverType)
        Dim t = OpenDb(driver, "19.0.0")
        ' C gets 5 in both rows. D gets 7 only where Main is set, so row 2 stays NULL. E has no
        ' default, so both rows stay NULL.
        Assert.True(t.Db.AddColumn("T", "C", "int not null", "5"))
        Assert.True(t.Db.AddColumn("T", "D", "int null", "7", "Main"))
        Assert.True(t.Db.AddColumn("T", "E", "varchar(10) null"))
        ' The database is disposed before the file is read through a separate connection.
        t.Db.Dispose()
        Assert.Equal({"5", "5"}, Column(t.File, "C"))
        Assert.Equal({"7", Nothing}, Column(t.File, "D"))
        Assert.Equal(New String() {Nothing, Nothing}, Column(t.File, "E"))
    End Sub

    <Fact>
    Public Sub ExtendColumn_OnJet_KeepsTheValuesAndDropsTheTemporaryColumn()
        Dim t = OpenDb(GDeclaration.EDBDriverType.EDBJet, "19.0.0")
        Assert.True(t.Db.ExtendColumn("T", "Main", "varchar(50) null"))
        t.Db.Dispose()
        Assert.Equal({"a", Nothing}, Column(t.File, "Main"))
        ' table_info lists the columns, and names are compared in lower case; the temporary column
        ' coltmpbidon must be gone.
        Assert.DoesNotContain(Installation.Query(t.File, "PRAGMA table_info(T)").Rows.Cast(Of DataRow), Function(r) CStr(r("name")).ToLower() = "coltmpbidon")
    End Sub

    <Fact>
    Public Sub DropIndex_SendsEachDriversForm()
        ' The SQL Server statement is only seen through the log, so logging is set up before any
        ' database is opened.
        MainGVersion.GLocalPath = Installation.UseTestRegistry()
        MainGVersion.InitLog()
        Dim jet = OpenDb(GDeclaration.EDBDriverType.EDBJet, "19.0.0")
        Assert.True(jet.Db.DropIndex("T", "IX"))
        jet.Db.Dispose()
        ' On Jet the index must be absent from sqlite_master. On SQL Server only the
        ' table-qualified form "DROP INDEX T.IX" in the log is checked, not the return value.
        Assert.Equal(0, Installation.Query(jet.File, "SELECT * FROM sqlite_master WHERE type='index' AND name='IX'").Rows.Count)
        Dim sql = OpenDb(GDeclaration.EDBDriverType.EDBSQLServer, "19.0.0")
        sql.Db.DropIndex("T", "IX")
        sql.Db.Dispose()
        Assert.Contains("DROP INDEX T.IX", File.ReadAllText(MainGVersion.GetLogFileName()))
    End Sub

    <Fact>
    Public Sub CreateTable_OnSqlServer_TurnsTheByteTypeIntoTinyintButNotAColumnName()
        Dim t = OpenDb(GDeclaration.EDBDriverType.EDBSQLServer, "19.0.0")
        ' ByteCount contains the word BYTE but is a column name and must stay as it is; only Qty's
        ' type should become Tinyint.
        Assert.True(t.Db.CreateTable("CREATE TABLE U (Code char(5) not null, ByteCount int null, Qty BYTE not null)"))
        t.Db.Dispose()
        Dim columns = Installation.Query(t.File, "PRAGMA table_info(U)").Rows.Cast(Of DataRow)
        Assert.Equal({"Code", "ByteCount", "Qty"}, columns.Select(Function(r) CStr(r("name"))))
        Assert.Equal("Tinyint", CStr(columns.Last()("type")))
    End Sub

    <Fact>
    Public Sub GetVersionNumber_NeedsExactlyOneRow()
        Dim version As String = Nothing
        ' The padded " 19.0.0 " is expected to come back trimmed. Two rows give False and set
        ' version to "", and an empty table gives False.
        Dim one = OpenDb(GDeclaration.EDBDriverType.EDBJet, " 19.0.0 ")
        Assert.True(one.Db.GetVersionNumber(version))
        Assert.Equal("19.0.0", version)
        Dim two = OpenDb(GDeclaration.EDBDriverType.EDBJet, "19.0.0", "20.0.0")
        Assert.False(two.Db.GetVersionNumber(version))
        Assert.Equal("", version)
        Dim none = OpenDb(GDeclaration.EDBDriverType.EDBJet)
        Assert.False(none.Db.GetVersionNumber(version))
    End Sub

    <Fact>
    Public Sub IsUpdatable_ForOlderVersions_OrAnyReadableOneWhenForced()
        Dim db = OpenDb(GDeclaration.EDBDriverType.EDBJet, "20.0.0").Db
        Dim unreadable = OpenDb(GDeclaration.EDBDriverType.EDBJet).Db
        Try
            ' db is at 20.0.0: 21.0.0 is newer and updatable, and the same version is not unless
            ' forced. A database with no version row stays not updatable even when forced.
            Assert.True(db.IsUpdatable("21.0.0"))
            Assert.False(db.IsUpdatable("20.0.0"))
            MainGVersion.bForceUpdateSQLDatabases = True
            Assert.True(db.IsUpdatable("20.0.0"))
            Assert.False(unreadable.IsUpdatable("21.0.0"))
        Finally
            ' The shared flag is reset in Finally so it cannot leak into other tests, even after a
            ' failed assertion.
            MainGVersion.bForceUpdateSQLDatabases = False
        End Try
    End Sub
End Class
