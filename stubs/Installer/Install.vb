' Stand-in for the product's setup: lays in a folder what the product's installer leaves behind
' (registry values, model folders, installed settings and databases, DSNs) so that GVersion has
' something to work on. An .mdb is a SQLite file; a SQL Server database is the SQLite file
' <Name>.db in $GSQLSERVER_DATA/(local). Tables come from schema/<Database>.sql and
' schema/<Database>.*.sql next to Install.exe.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Mono.Data.Sqlite

Module Install
    Private Const Usage As String = "Install.exe <root> [--version X.Y.Z] [--first] [--central] [--language L] [--only-ixnorel] [--sql Name1,Name2] [--accounts ACCESS|SQL] [--company C1,C2]"
    ''' <summary>The newest step of GVVersion's list: the models' version and the installed program's.</summary>
    Private Const ModelVersion As String = "21.0.0"
    Private Const SqlServer As String = "(local)"

    ' MainGVersion.AddAllDsn's lists.
    Private ReadOnly GUISeasonList As String() = {"GUIInvoicing", "GReport", "GReportRental", "GReportClient", "GReportExport", "GReportStock", "GReportImport"}
    Private ReadOnly GDataList As String() = {"GData", "GDCBedDay", "GDCBlock", "GDCComm", "GDCRide", "GDCReservation", "GDevice",
        "GUIAccount", "GSDControl", "GSafe", "GGResource", "GCard", "GTempo", "GClub", "GCmq", "GAction", "GHobbies", "GGCardSystem",
        "GGArticle", "GGExport", "GGImport", "GSTGMLoyalty", "GFreeTime", "GICSector", "GDTA", "GStock", "GACDTA", "GLoyaltyMiles", "GSale"}
    Private ReadOnly ModelExtra As String() = {"GTransmission", "GGQuery", "GGClient", "GAccount", "GInvoicing", "GImportExport"}
    Private ReadOnly PerCompany As String() = {"GAccount", "GInvoicing", "GImportExport"}

    Private Root, G7, GPath, GLocal, GShared, SqlFolder As String
    Private Version As String = ModelVersion
    Private Language As String = "English"
    Private Accounts As String = "ACCESS"
    Private Companies As String() = {"01"}
    Private ReadOnly SqlNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private First, Central, OnlyIxnorel As Boolean
    ''' <summary>The file of each installed database, by name.</summary>
    Private ReadOnly Installed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Function Main(ByVal args As String()) As Integer
        Try
            ParseArgs(args)
            Lay()
            Console.WriteLine("Installation laid in " & Root & " (version " & Version & If(First, ", first install", "") & ")")
            Return 0
        Catch ex As ArgumentException
            Console.Error.WriteLine("Install: " & ex.Message)
            Console.Error.WriteLine("Usage: " & Usage)
            Return 1
        End Try
    End Function

    Private Sub ParseArgs(ByVal args As String())
        Dim i As Integer = 0
        While i < args.Length
            Dim a As String = args(i)
            Select Case a
                Case "--first" : First = True
                Case "--central" : Central = True
                Case "--only-ixnorel" : OnlyIxnorel = True
                Case "--version", "--language", "--sql", "--accounts", "--company"
                    i += 1
                    If i >= args.Length Then Throw New ArgumentException(a & " needs a value")
                    Dim v As String = args(i)
                    Select Case a
                        Case "--version" : Version = v
                        Case "--language" : Language = v
                        Case "--accounts" : Accounts = v.ToUpperInvariant()
                        Case "--company" : Companies = v.Split(","c)
                        Case "--sql" : SqlNames.UnionWith(v.Split(","c))
                    End Select
                Case Else
                    If a.StartsWith("-") OrElse Root IsNot Nothing Then Throw New ArgumentException("unexpected argument " & a)
                    Root = a
            End Select
            i += 1
        End While

        If Root Is Nothing OrElse Not Path.IsPathRooted(Root) Then Throw New ArgumentException("<root> must be an absolute folder")
        If Not Regex.IsMatch(Version, "^\d+\.\d+\.\d+$") Then Throw New ArgumentException("--version must be X.Y.Z")
        ' The language names a column of the Message table.
        If Not Regex.IsMatch(Language, "^[A-Za-z]+$") Then Throw New ArgumentException("--language must be a word")
        If Accounts <> "ACCESS" AndAlso Accounts <> "SQL" Then Throw New ArgumentException("--accounts must be ACCESS or SQL")
        For Each c As String In Companies
            If Not Regex.IsMatch(c, "^[A-Za-z0-9]{1,5}$") Then Throw New ArgumentException("company code <" & c & "> must be 1 to 5 letters or digits")
        Next
        For Each n As String In SqlNames
            If Not GDataList.Concat({"GGClient", "GGClientLocal"}).Contains(n, StringComparer.OrdinalIgnoreCase) Then Throw New ArgumentException("--sql: " & n & " is not a DSN of the installation")
        Next

        Root = Path.GetFullPath(Root)
        G7 = Path.Combine(Root, "G7") : GPath = Path.Combine(Root, "GPath")
        GLocal = Path.Combine(Root, "GLocal") : GShared = Path.Combine(Root, "GShared")

        If Not First AndAlso (SqlNames.Count > 0 OrElse Accounts = "SQL") Then
            Dim data As String = Environment.GetEnvironmentVariable(GBasic.GSQLServer.DataVariable)
            If String.IsNullOrEmpty(data) Then Throw New ArgumentException(GBasic.GSQLServer.DataVariable & " must name the SQL Server stand-in's data folder")
            SqlFolder = Path.Combine(data, SqlServer)
        End If
    End Sub

    Private Sub Lay()
        For Each d As String In {GPath, GShared, Path.Combine(G7, "MODELINI"), Path.Combine(G7, "MODELDB"), Path.Combine(G7, "MODELADMIN"),
                                 Path.Combine(G7, "Message"), Path.Combine(G7, "WorkDB"), Path.Combine(GLocal, "Log"),
                                 Path.Combine(GLocal, "ADMIN"), Path.Combine(GLocal, "LocalIni"), Path.Combine(GLocal, "DB")}
            Directory.CreateDirectory(d)
        Next
        If SqlFolder IsNot Nothing Then Directory.CreateDirectory(SqlFolder)

        Using k As RegistryKey = Registry.Users.CreateSubKey(".Default\Software\IXNOREL\Installation")
            k.SetValue("Language", Language)
            k.SetValue("SetupType", If(Central, "Central", "Standard"))
            k.SetValue("Version", ModelVersion)
        End Using
        Using k As RegistryKey = Registry.Users.CreateSubKey(".Default\Software\IXNOREL\GENERAL")
            k.SetValue("G7PATH", G7)
            k.SetValue("GPATH", GPath)
            k.SetValue("GLocalPath", GLocal)
            k.SetValue("GSharedPATH", GShared)
        End Using

        ' Models, always at the newest version.
        Dim modelIni As String = Path.Combine(G7, "MODELINI")
        WriteIni(modelIni, "GBasic.ini", "[IXNOREL]", "VERSION=" & ModelVersion, "[Database]", "Language=" & Language)
        WriteIni(modelIni, "GSeason.ini", "[Season]", "Code=S1", "Label=Season 1")
        WriteIni(modelIni, "GSDControl.ini", "[Database]", "GSDControl=GSDControl", "[SD370]", "Login=gsdlogin")
        For Each n As String In {"GAccount", "GInvoicing"}
            WriteIni(modelIni, n & ".ini", "[Database]", "DriverType=ACCESS", "Server=" & SqlServer)
        Next
        For Each n As String In {"GData", "GStock", "GDTA", "GGRental", "GSafe", "GLoyaltyMiles", "GGExport", "GICSector"}
            WriteIni(modelIni, n & ".ini", "[Database]", n & "=" & n)
        Next
        File.WriteAllText(Path.Combine(G7, "MODELADMIN", "GAdmin.ini"), "")
        For Each n As String In GDataList.Concat(ModelExtra)
            CreateDb(Path.Combine(G7, "MODELDB", n & ".mdb"), n, ModelVersion)
        Next
        For Each n As String In GUISeasonList
            CreateDb(Path.Combine(G7, "WorkDB", n & ".mdb"), n, ModelVersion)
        Next
        AddMessages(CreateDb(Path.Combine(G7, "Message", "GMGData.mdb"), "GMGData", ModelVersion))

        WriteIni(Path.Combine(GLocal, "LocalIni"), "GGClient.ini", "[LocalDatabase]", "GGClient=GGClient", "GGClientLocal=GGClientLocal", "[Database]", "GGClient=GGClient")
        WriteIni(Path.Combine(GLocal, "LocalIni"), "GGClientLocal.ini", "[LocalDatabase]", "GGClientLocal=GGClientLocal")

        ' A first install has only the models: GVersion -install lays the rest.
        If First Then Return

        Directory.CreateDirectory(Path.Combine(GPath, "INI"))
        For Each f As String In Directory.GetFiles(modelIni)
            File.Copy(f, Path.Combine(GPath, "INI", Path.GetFileName(f)), True)
        Next
        SetIni("GBasic.ini", "IXNOREL", "VERSION", Version)
        SetIni("GAccount.ini", "Database", "DriverType", Accounts)
        SetIni("GInvoicing.ini", "Database", "DriverType", Accounts)

        For Each n As String In GDataList.Concat(ModelExtra).Except(PerCompany)
            InstallDb(n, Path.Combine(GPath, "DB", n & ".mdb"))
        Next
        InstallDb("GGClientLocal", Path.Combine(GLocal, "DB", "GGClientLocal.mdb"))

        For Each c As String In Companies
            For Each n As String In {"GAccount", "GInvoicing"}
                If Accounts = "SQL" Then
                    CreateDb(Path.Combine(SqlFolder, n & c & ".db"), n, Version)
                Else
                    CreateDb(Path.Combine(GPath, "DB", c, n & ".mdb"), n, Version)
                End If
            Next
            If OnlyIxnorel Then Continue For
            Execute(Installed("GData"), "INSERT INTO Company (Code) VALUES (@p0)", c)
            Execute(Installed("GData"), "INSERT INTO CompanyService (Company_Code, Service_Code) VALUES (@p0, @p1)", c, "SGDUser")
            Execute(Installed("GData"), "INSERT INTO MoreInfo (CompanyCode, Code) VALUES (@p0, @p1)", c, "MI1")
            Execute(Installed("GSafe"), "INSERT INTO ProfileService (Profile_CompanyCode, Profile_Code, Service_Code) VALUES (@p0, @p1, @p2)", c, "ADMIN", "SGDUser")
        Next

        ' The DSNs of MainGVersion.AddAllDsn, with the same targets, then GGClient and GGClientLocal.
        For Each n As String In {"GTransmission", "GGQuery"}
            AddDsn(n, G7 & "\ModelDB\" & n & ".mdb")
        Next
        For Each n As String In GUISeasonList
            AddDsn(n, G7 & "\WorkDB\" & n & ".mdb")
        Next
        For Each n As String In GDataList.Concat({"GGClient"})
            AddDsn(n, GPath & "\DB\" & n & ".mdb")
        Next
        AddDsn("GGClientLocal", GLocal & "\DB\GGClientLocal.mdb")
    End Sub

    Private Sub WriteIni(ByVal folder As String, ByVal name As String, ByVal ParamArray lines As String())
        File.WriteAllText(Path.Combine(folder, name), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Private Sub SetIni(ByVal name As String, ByVal section As String, ByVal key As String, ByVal value As String)
        Dim ini As New GBasic.GConfig
        ini.Init(Path.Combine(GPath, "INI", name))
        If Not ini.WriteString(section, key, value) Then Throw New IOException("cannot write " & name)
    End Sub

    ''' <summary>An installed database: on the SQL Server stand-in when --sql names it, else the .mdb file.</summary>
    Private Sub InstallDb(ByVal name As String, ByVal mdb As String)
        Installed(name) = CreateDb(If(SqlNames.Contains(name), Path.Combine(SqlFolder, name & ".db"), mdb), name, Version)
    End Sub

    ''' <summary>A new database holding Ixnorel at that version, then its schema files unless --only-ixnorel.</summary>
    Private Function CreateDb(ByVal file As String, ByVal name As String, ByVal dbVersion As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.Delete(file)
        Execute(file, "CREATE TABLE Ixnorel (VersionNumber varchar(15) null, VersionDate datetime null)")
        Execute(file, "INSERT INTO Ixnorel (VersionNumber, VersionDate) VALUES (@p0, @p1)", dbVersion, Now.ToString("yyyy-MM-dd HH:mm:ss"))
        If OnlyIxnorel Then Return file

        Dim schema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema")
        Dim files As New List(Of String)(Directory.GetFiles(schema, "*.sql").Where(
            Function(f) Regex.IsMatch(Path.GetFileName(f), "^" & Regex.Escape(name) & "(\..+)?\.sql$", RegexOptions.IgnoreCase)))
        files.Sort(StringComparer.OrdinalIgnoreCase)
        For Each f As String In files
            For Each statement As String In Regex.Split(IO.File.ReadAllText(f), "^\s*;\s*$", RegexOptions.Multiline)
                If Regex.Replace(statement, "--.*", "").Trim() <> "" Then Execute(file, statement)
            Next
        Next
        Return file
    End Function

    ''' <summary>The service labels that AddNewServiceCompanyAndUser reads (domain 59), and a column for the setup's language.</summary>
    Private Sub AddMessages(ByVal file As String)
        If OnlyIxnorel Then Return
        If Not {"French", "English"}.Contains(Language, StringComparer.OrdinalIgnoreCase) Then
            Execute(file, "ALTER TABLE Message ADD " & Language & " varchar(255) null")
        End If
        Dim labels As String(,) = {{"247", "Nouvelle caisse", "New cash desk"}, {"281", "Serveur web fidélité", "Loyalty web server"},
                                   {"282", "Feuilles Excel", "Excel sheets"}}
        For i As Integer = 0 To labels.GetUpperBound(0)
            Execute(file, "INSERT INTO Message (Domain, Code, French, English) VALUES (@p0, @p1, @p2, @p3)", 59, CInt(labels(i, 0)), labels(i, 1), labels(i, 2))
        Next
    End Sub

    Private Sub Execute(ByVal file As String, ByVal sql As String, ByVal ParamArray values As Object())
        Using cn As New SqliteConnection("Data Source=" & file)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddDsn(ByVal name As String, ByVal dbq As String)
        Dim dsn As New GBasic.GDsn
        If SqlNames.Contains(name) Then dsn.InitSQLServer(name, SqlServer, name) Else dsn.InitAccess(name, dbq)
        If Not dsn.Save(False) Then Throw New IOException("cannot write the DSN " & name)
    End Sub

End Module
