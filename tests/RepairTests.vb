Imports System.IO

''' <summary>
''' GVersion -r on a laid installation, driven as a user would under the test's X display
''' (xvfb-run): xdotool clicks the screen's buttons by their names and answers the message boxes,
''' and the list is read back through the screen's own Copy to Clipboard (xclip; Debian packages
''' xdotool and xclip).
''' </summary>
Public Class RepairTests

    ''' <summary>The repair screen of a running GVersion -r.</summary>
    Private NotInheritable Class RepairScreen
        Implements IDisposable

        Private ReadOnly _process As Process
        Private _list As String = ""

        Public Sub New(ByVal inst As Installation)
            Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "run the tests under xvfb-run")
            _process = Process.Start(inst.MonoStartInfo(Installation.Bin("002_GVersion/src", "GVersion.exe"), "-r"))
            Installation.XDoTool("search --sync --name ""^Close$""")
        End Sub

        ''' <summary>Clicks the control whose text is name.</summary>
        Public Sub Click(ByVal name As String)
            Installation.XDoTool("mousemove --window " & Installation.XDoTool("search --limit 1 --name ""^" & name & "$""") & " 8 8 click 1")
        End Sub

        ''' <summary>Waits for the message box, answers it with Enter and waits for it to go.</summary>
        Public Sub AnswerMessageBox()
            Installation.XDoTool("windowfocus " & Installation.XDoTool("search --sync --onlyvisible --limit 1 --name ""^GVersion$""") & " key Return")
            For i As Integer = 1 To 100
                If Installation.Tool("xdotool", "search --onlyvisible --name ""^GVersion$""").ExitCode <> 0 Then Return
                Threading.Thread.Sleep(100)
            Next
            Throw New TimeoutException("the message box stays")
        End Sub

        ''' <summary>The list as Copy to Clipboard puts it on the clipboard, a line a row.</summary>
        Public Function List() As String()
            Dim previous As String = _list
            Click("Copy to Clipboard")
            For i As Integer = 1 To 100
                _list = Installation.Tool("xclip", "-o -selection clipboard").Output
                If _list <> previous Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Return _list.Replace(vbCr, "").Split(ChrW(10))
        End Function

        Public Function Close() As Integer
            Click("Close")
            Assert.True(_process.WaitForExit(30000), "GVersion -r does not end")
            Return _process.ExitCode
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _process.HasExited Then _process.Kill()
            _process.Dispose()
        End Sub
    End Class

    Private Shared Function Row(ByVal prop As String, ByVal value As String) As String
        Return prop.PadRight(30) & " : " & value
    End Function

    <Fact>
    Public Sub Repair_ListsTheInstallation_ResetDsnWithTheBoxTickedResetsSqlServerToo()
        Dim inst As New Installation("--sql", "GStock")
        Using screen As New RepairScreen(inst)
            Dim rows As String() = screen.List()
            Assert.Equal({Row("Installed Version", "21.0.0"), Row("Current Version (GBasic.ini)", "21.0.0"), Row("Season", "S1 - Season 1"), "".PadRight(30),
                          Row("G7Path", inst.G7), Row("GPath", inst.GPath), Row("GSharedPath", Path.Combine(inst.Root, "GShared")), "".PadRight(30),
                          Row("GGClient", inst.GPath & "\DB\GGClient.mdb"), Row("GDTA", inst.GPath & "\DB\GDTA.mdb"),
                          Row("GSale", inst.GPath & "\DB\GSale.mdb"), Row("GStock", "(local) (GStock)"), ""}, rows)

            screen.Click("Reset also SQL Server DSN")
            screen.Click("Reset DSN")
            screen.AnswerMessageBox()
            ' GStock is now an Access DSN; its missing file came from the models.
            Assert.Contains(Row("GStock", inst.GPath & "\DB\GStock.mdb"), screen.List())
            Assert.True(File.Exists(Path.Combine(inst.GPath, "DB", "GStock.mdb")))
            Assert.Equal(0, screen.Close())
        End Using
    End Sub

    <Fact>
    Public Sub List_TellsAMissingDsnAndAMissingFile_ResetDsnMendsThemAndKeepsSqlServer()
        Dim inst As New Installation("--sql", "GStock")
        Directory.Delete(Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "LocalMachine", "software", "odbc", "odbc.ini", "gsale"), True)
        File.Delete(Path.Combine(inst.GPath, "DB", "GDTA.mdb"))
        Using screen As New RepairScreen(inst)
            Dim rows As String() = screen.List()
            Assert.Contains(Row("GSale", "DSN <GSale> not found"), rows)
            Assert.Contains(Row("GDTA", "File missing: " & inst.GPath & "\DB\GDTA.mdb"), rows)
            Assert.Contains(Row("GStock", "(local) (GStock)"), rows)

            screen.Click("Reset DSN")
            screen.AnswerMessageBox()
            rows = screen.List()
            Assert.Contains(Row("GSale", inst.GPath & "\DB\GSale.mdb"), rows)
            Assert.Contains(Row("GDTA", inst.GPath & "\DB\GDTA.mdb"), rows)
            Assert.Contains(Row("GStock", "(local) (GStock)"), rows)
            Assert.Equal(0, screen.Close())
        End Using
    End Sub
End Class
