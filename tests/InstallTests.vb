Imports System.IO

''' <summary>
''' Runs GVersion as a separate process on a laid installation and checks the results through the
''' installed files, the Mono registry files on disk and the log.
''' </summary>
Public Class InstallTests
    Private Const AccessDriver As String = "Microsoft Access Driver (*.mdb)"

    ''' <summary>A value of the installation's Mono registry, read from its files (key folders are lower case), or Nothing.</summary>
    Private Shared Function Reg(ByVal inst As Installation, ByVal hive As String, ByVal key As String, ByVal name As String) As String
        ' Mono's file registry keeps each key as nested lower-case folders holding a values.xml,
        ' so backslashes become slashes. Nothing is returned when the key file is absent, and
        ' FirstOrDefault gives Nothing when the value is absent.
        Dim f As String = Path.Combine(inst.Env("MONO_REGISTRY_PATH"), hive, key.Replace("\"c, "/"c).ToLowerInvariant(), "values.xml")
        If Not File.Exists(f) Then Return Nothing
        Return XDocument.Load(f).Root.Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    Private Shared Function Dsn(ByVal inst As Installation, ByVal name As String, ByVal value As String) As String
        Return Reg(inst, "LocalMachine", "SOFTWARE\ODBC\ODBC.INI\" & name, value)
    End Function

    Private Shared Function Names(ByVal folder As String, ByVal pattern As String) As String()
        ' Names are sorted so that two folders' listings can be compared element by element.
        Return Directory.GetFiles(folder, pattern).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function Desktop(ByVal inst As Installation) As String
        Return Path.Combine(inst.Env("HOME"), "Desktop")
    End Function

    <Fact>
    Public Sub Install_FirstTime_LaysDatabasesSettingsDsnsShortcutsAndTheAssociation()
        Dim inst As New Installation("--first", "--language", "German")
        Dim model As New GBasic.GConfig
        model.Init(Path.Combine(inst.G7, "MODELINI", "GBasic.ini"))
        ' The model says French while the installation was laid with German; after install the
        ' installed GBasic.ini must still say German.
        model.WriteString("Database", "Language", "French")

        Dim result = inst.GVersion("-install")

        Assert.True(result.ExitCode = 0, result.Output)
        ' DB is expected to hold every model .mdb except the three excluded; INI holds every model
        ' .ini except GSeason.ini.
        Dim modelDb = Names(Path.Combine(inst.G7, "MODELDB"), "*.mdb").Except({"GAccount.mdb", "GInvoicing.mdb", "GImportExport.mdb"})
        Assert.Equal(modelDb, Names(Path.Combine(inst.GPath, "DB"), "*"))
        Assert.Equal(Names(Path.Combine(inst.G7, "MODELINI"), "*.ini").Except({"GSeason.ini"}), Names(Path.Combine(inst.GPath, "INI"), "*"))
        Assert.Equal("German", inst.IniValue(Path.Combine(inst.GPath, "INI", "GBasic.ini"), "Database", "Language"))

        Dim sources As String = Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "LocalMachine", "software", "odbc", "odbc.ini", "odbc data sources", "values.xml")
        Dim dsns = XDocument.Load(sources).Root.Elements("value").Select(Function(v) v.@name).ToList()
        ' Every listed DSN must use the Access driver and point at a file that exists once
        ' resolved.
        Assert.Equal(2 + 7 + 29, dsns.Count)
        For Each name As String In dsns
            Assert.Equal(AccessDriver, Dsn(inst, name, "Driver"))
            Assert.True(File.Exists(GBasic.GFile.Resolve(Dsn(inst, name, "DBQ"))), name)
        Next
        ' GGQuery and GReport point into G7's ModelDB and WorkDB, while GSale points into
        ' GPath\DB.
        Assert.Equal(inst.G7 & "\ModelDB\GGQuery.mdb", Dsn(inst, "GGQuery", "DBQ"))
        Assert.Equal(inst.G7 & "\WorkDB\GReport.mdb", Dsn(inst, "GReport", "DBQ"))
        Assert.Equal(inst.GPath & "\DB\GSale.mdb", Dsn(inst, "GSale", "DBQ"))

        Dim exe As String = Installation.Bin("002_GVersion/src", "GVersion.exe")
        ' The desktop entry starts GVersion.exe through mono, and .g7data opens with
        ' GUITransmission.exe from the same folder.
        Assert.Contains("Exec=mono """ & exe & """", File.ReadAllLines(Path.Combine(Desktop(inst), "GVersion.desktop")))
        Assert.Equal("TorvoZo.GuiTransmission.1", Reg(inst, "ClassesRoot", ".g7data", ""))
        Assert.Equal("""" & Path.GetDirectoryName(exe) & "\GUITransmission.exe"" FILE:""%1""",
                     Reg(inst, "ClassesRoot", "TorvoZo.GuiTransmission.1\shell\open\command", ""))

        Dim log As String = inst.LogText()
        ' The step names are checked in French.
        For Each stepName In {"Première installation", "Copie des fichiers sous DB", "Copie des fichiers sous INI", "Création des DSN", "Création des raccourcis", "Fin du GVersion"}
            Assert.Contains(stepName, log)
        Next
    End Sub

    <Fact>
    Public Sub CleanInstall_RemovesTheShortcutsAndTheAssociation()
        Dim inst As New Installation()
        ' A first install lays the shortcuts and the association that cleaninstall must remove.
        Assert.Equal(0, inst.GVersion("-install").ExitCode)
        Assert.NotEmpty(Directory.GetFiles(Desktop(inst), "*.desktop"))
        Assert.NotNull(Reg(inst, "ClassesRoot", ".g7data", ""))

        Dim result = inst.GVersion("-cleaninstall")

        Assert.True(result.ExitCode = 0, result.Output)
        Assert.Empty(Directory.GetFiles(Desktop(inst), "*.desktop"))
        Assert.False(Directory.Exists(Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "ClassesRoot", ".g7data")))
        Assert.False(Directory.Exists(Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "ClassesRoot", "torvozo.guitransmission.1")))
    End Sub

    ''' <summary>AddAllDsn(True) on a reinstall keeps an SQL Server DSN; AddAllDsn(False) on a first install replaces it.</summary>
    <Fact>
    Public Sub Install_KeepsAnSqlServerDsnOnAReinstall_ReplacesItOnAFirstInstall()
        Dim inst As New Installation("--central", "--sql", "GSale")
        ' With the GData DSN and GSeason.ini removed, install is expected to restore both: GData
        ' as Access under GPath\DB, and GSeason with code S1. The GSale SQL Server DSN is kept.
        Directory.Delete(Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "LocalMachine", "software", "odbc", "odbc.ini", "gdata"), True)
        File.Delete(Path.Combine(inst.GPath, "INI", "GSeason.ini"))

        Dim result = inst.GVersion("-install")

        Assert.True(result.ExitCode = 0, result.Output)
        Assert.Equal(GBasic.GDsn.SQLServerDriver, Dsn(inst, "GSale", "Driver"))
        Assert.Equal(inst.GPath & "\DB\GData.mdb", Dsn(inst, "GData", "DBQ"))
        Assert.Equal("S1", inst.IniValue(Path.Combine(inst.GPath, "INI", "GSeason.ini"), "Season", "Code"))
        Assert.True(File.Exists(Path.Combine(Desktop(inst), "GVersion.desktop")))

        ' With DB removed, the next run is expected to act as a first install and replace GSale
        ' with an Access DSN at GPath\DB\GSale.mdb.
        Directory.Delete(Path.Combine(inst.GPath, "DB"), True)
        result = inst.GVersion("-install")

        Assert.True(result.ExitCode = 0, result.Output)
        Assert.Equal(AccessDriver, Dsn(inst, "GSale", "Driver"))
        Assert.Equal(inst.GPath & "\DB\GSale.mdb", Dsn(inst, "GSale", "DBQ"))
        Assert.True(File.Exists(Path.Combine(inst.GPath, "INI", "GSeason.ini")))
    End Sub
End Class
