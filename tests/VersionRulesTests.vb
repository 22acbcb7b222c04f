Imports GVersion

Public Class VersionRulesTests

    <Fact>
    Public Sub CompareVersion_ComparesEachPartAsANumber()
        ' Each part is compared as a number, so 10 beats 9, though "7.10.0" sorts below "7.9.0" as
        ' text.
        Assert.Equal(1, MainGVersion.CompareVersion("7.10.0", "7.9.0"))
        Assert.Equal(-1, MainGVersion.CompareVersion("19.0.0", "21.0.0"))
        Assert.Equal(0, MainGVersion.CompareVersion("21.0.0", "21.0.0"))
        ' Empty input, a two-part version or an empty part gives 255 rather than an exception.
        Assert.Equal(255, MainGVersion.CompareVersion("", "21.0.0"))
        Assert.Equal(255, MainGVersion.CompareVersion("21.0", "21.0.0"))
        Assert.Equal(255, MainGVersion.CompareVersion("21.0.0", ".1.0"))
    End Sub

    <Fact>
    Public Sub GetVersions_ExcludesTheStartAndIncludesTheTarget()
        ' From 11.1.0 to 12.0.0 no 11.4.0 step exists.
        Dim steps = GVVersion.GetVersions("11.1.0", "12.0.0").Select(Function(v) v.Value)
        Assert.Equal({"11.2.0", "11.3.0", "11.5.0", "12.0.0"}, steps)
        Assert.Empty(GVVersion.GetVersions("21.0.0", "21.0.0"))
    End Sub

    <Fact>
    Public Sub GetVersionsForRepair_IncludesTheStartAndExcludesTheTarget()
        ' The same steps shifted by one: the start is repaired, the target is not.
        Dim steps = GVVersion.GetVersionsForRepair("11.1.0", "12.0.0").Select(Function(v) v.Value)
        Assert.Equal({"11.1.0", "11.2.0", "11.3.0", "11.5.0"}, steps)
    End Sub
End Class
