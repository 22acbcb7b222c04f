Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An installation laid by the stand-in installer in a folder of its own, with its own registry
''' (MONO_REGISTRY_PATH, HOME) and SQL Server data folder, and GVersion run on it as a process.
''' </summary>
Public Class Installation
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    Private Shared ReadOnly Configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)).Parent.Name

    Public ReadOnly Root As String
    Public ReadOnly Env As New Dictionary(Of String, String)

    Public ReadOnly Property G7 As String
        Get
            Return Path.Combine(Root, "G7")
        End Get
    End Property
    Public ReadOnly Property GPath As String
        Get
            Return Path.Combine(Root, "GPath")
        End Get
    End Property
    Public ReadOnly Property GLocal As String
        Get
            Return Path.Combine(Root, "GLocal")
        End Get
    End Property

    Private Shared Function FindRepoRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "BackEnd.slnx"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Shared Function Bin(ByVal project As String, ByVal exe As String) As String
        Return Path.Combine(RepoRoot, project, "bin", Configuration, "net48", exe)
    End Function

    ''' <summary>Lays an installation with the installer's arguments (see stubs/Installer).</summary>
    Public Sub New(ParamArray installArgs As String())
        Me.New(False, installArgs)
    End Sub

    ' inThisProcess: laid in this test process's registry (see UseTestRegistry), for code run in-process.
    Public Sub New(ByVal inThisProcess As Boolean, ByVal installArgs As String())
        Root = Path.Combine(Path.GetTempPath(), "gv-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Root)
        If inThisProcess Then UseTestRegistry()
        Env("MONO_REGISTRY_PATH") = If(inThisProcess, Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), Path.Combine(Root, "registry"))
        Env("HOME") = Path.Combine(Root, "home")
        Env("GSQLSERVER_DATA") = Path.Combine(Root, "sql")
        Env("MONO_IOMAP") = "all"
        Env("PATH") = Path.Combine(RepoRoot, "stubs", "bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        Directory.CreateDirectory(Env("HOME"))
        Dim result = Run(Bin("stubs/Installer", "Install.exe"), Root & " " & String.Join(" ", installArgs))
        Assert.True(result.ExitCode = 0, result.Output)
    End Sub

    ''' <summary>Runs a program under Mono with this installation's environment; returns its exit code and output.</summary>
    Public Function Run(ByVal exe As String, ByVal args As String, Optional ByVal timeoutSeconds As Integer = 300) As (ExitCode As Integer, Output As String)
        Dim psi As ProcessStartInfo = MonoStartInfo(exe, args)
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(timeoutSeconds * 1000) Then
                p.Kill()
                Throw New TimeoutException(exe & " " & args & " did not end")
            End If
            Return (p.ExitCode, out & err.Result)
        End Using
    End Function

    ''' <summary>How a program starts under Mono with this installation's environment.</summary>
    Public Function MonoStartInfo(ByVal exe As String, ByVal args As String) As ProcessStartInfo
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False}
        For Each kv In Env
            psi.EnvironmentVariables(kv.Key) = kv.Value
        Next
        Return psi
    End Function

    Public Function GVersion(ByVal switch As String) As (ExitCode As Integer, Output As String)
        Return Run(Bin("002_GVersion/src", "GVersion.exe"), switch)
    End Function

    ''' <summary>
    ''' Runs GVersion and answers its message boxes in turn: each answer is "caption|keys", the keys
    ''' (xdotool names, e.g. "Return" or "Tab Return") sent once a window of that caption shows.
    ''' </summary>
    Public Function GVersion(ByVal switch As String, ParamArray answers As String()) As (ExitCode As Integer, Output As String)
        Dim task = System.Threading.Tasks.Task.Run(Function() GVersion(switch))
        For Each answer As String In answers
            Dim parts As String() = answer.Split("|"c)
            Dim deadline As Date = Now.AddSeconds(120)
            ' "*caption|keys" answers every such window until GVersion ends.
            If parts(0).StartsWith("*") Then
                While Not task.Wait(300)
                    If XDoTool("search --onlyvisible --name """ & parts(0).Substring(1) & """") <> "" Then XDoTool("key " & parts(1))
                End While
                Exit For
            End If
            Do
                Assert.False(task.IsCompleted, "GVersion ended before showing " & parts(0) & ": " & If(task.IsCompleted, task.Result.Output, ""))
                Assert.True(Now < deadline, "No window " & parts(0))
                System.Threading.Thread.Sleep(300)
            Loop While XDoTool("search --onlyvisible --name """ & parts(0) & """") = ""
            System.Threading.Thread.Sleep(300)
            XDoTool("key " & parts(1))
        Next
        Return task.Result
    End Function

    ''' <summary>Runs xdotool; returns its output, trimmed.</summary>
    Public Shared Function XDoTool(ByVal args As String) As String
        Return Tool("xdotool", args).Output.Trim()
    End Function

    ''' <summary>Runs a tool of this machine (xdotool, xclip); returns its exit code and standard output.</summary>
    Public Shared Function Tool(ByVal exe As String, ByVal args As String) As (ExitCode As Integer, Output As String)
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim out = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(60000) Then
                p.Kill()
                Throw New TimeoutException(exe & " " & args)
            End If
            Return (p.ExitCode, out.Result)
        End Using
    End Function

    ''' <summary>The one GVersion log in GLocal\Log, or Nothing.</summary>
    Public Function LogText() As String
        Dim logs As String() = If(Directory.Exists(Path.Combine(GLocal, "Log")), Directory.GetFiles(Path.Combine(GLocal, "Log"), "GVersion_*.log"), New String() {})
        Return If(logs.Length = 0, Nothing, File.ReadAllText(logs(logs.Length - 1)))
    End Function

    Private Shared _testRegistry As String

    ''' <summary>
    ''' Points this test process's registry and SQL Server stand-in at folders of its own, before
    ''' its first registry access (Mono reads MONO_REGISTRY_PATH once); returns a scratch folder.
    ''' </summary>
    Public Shared Function UseTestRegistry() As String
        If _testRegistry Is Nothing Then
            _testRegistry = Path.Combine(Path.GetTempPath(), "gv-tests-" & Process.GetCurrentProcess().Id)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(_testRegistry, "registry"))
            Environment.SetEnvironmentVariable("GSQLSERVER_DATA", Path.Combine(_testRegistry, "sql"))
        End If
        Dim scratch As String = Path.Combine(_testRegistry, Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(scratch)
        Return scratch
    End Function

    ''' <summary>The rows of a statement on a SQLite (.mdb or stand-in SQL Server) file, values as parameters @p0, @p1, ...</summary>
    Public Shared Function Query(ByVal file As String, ByVal sql As String, ParamArray values As Object()) As DataTable
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim t As New DataTable
                t.Load(cmd.ExecuteReader())
                Return t
            End Using
        End Using
    End Function

    Public Function IniValue(ByVal file As String, ByVal section As String, ByVal key As String) As String
        Dim c As New GBasic.GConfig
        c.Init(file)
        Dim v As String = Nothing
        c.ReadString(section, key, Nothing, v)
        Return v
    End Function
End Class
