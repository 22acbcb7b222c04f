Imports System.IO

Public Class StartTests

    <Fact>
    Public Sub Admin_AtTheModelVersion_EndsNormallyWithItsMarkersAndNoLog()
        Dim inst As New Installation()
        ' With no answers given, any message box would block the run until Run's 300-second
        ' timeout kills it and throws, so this also checks that no box shows.
        Dim result = inst.GVersion("-admin")
        Assert.Equal(0, result.ExitCode)
        Assert.True(File.Exists(Path.Combine(inst.GPath, "UpdateAP")))
        Assert.True(File.Exists(Path.Combine(inst.GPath, "UpdateSL")))
        Assert.True(Directory.Exists(Path.Combine(inst.GLocal, "Log")))
        Assert.Null(inst.LogText())
    End Sub

    <Fact>
    Public Sub WithoutTheInstallationKey_SaysNotInstalledAndStops()
        Dim inst As New Installation()
        ' Only this instance's registry is touched, since the default constructor gives each
        ' installation its own MONO_REGISTRY_PATH folder.
        Directory.Delete(Path.Combine(inst.Env("MONO_REGISTRY_PATH"), "Users"), True)
        Dim result = inst.GVersion("-admin", "GVersion|Return")
        Assert.Equal(0, result.ExitCode)
        Assert.False(File.Exists(Path.Combine(inst.GPath, "UpdateAP")))
    End Sub
End Class
