' Holds the ordered table of database versions, each paired with the routine that converts a
' database to it. It picks the slice of that table lying between two versions. GetVersions and
' GetVersionsForRepair both filter the shared table with MainGVersion.CompareVersion. The lists
' they return keep table order, which is ascending as written.
Option Strict Off
Option Explicit On

Friend Class GVVersion

    Public ReadOnly Property Value As String
        Get
            Return Me.m_value
        End Get
    End Property
    ''' <summary>
    ''' Conversion steps take no arguments and return nothing.
    ''' </summary>
    Delegate Sub DelegateConvert()

    Private m_value As String
    Private m_convert As DelegateConvert

    ''' <summary>
    ''' The entries must stay in ascending order, because the returned lists follow it. The 4.2.0
    ''' entry has Nothing as its routine, so Convert on it throws NullReferenceException.
    ''' GetVersions never returns it when fromVersion is 4.2.0 or later.
    ''' </summary>
    Private Shared _versions() As GVVersion = _
        {New GVVersion("4.2.0", Nothing) _
        , New GVVersion("10.1.0", AddressOf Convert_10_01_00.Conversion_10_01_00) _
        , New GVVersion("11.0.0", AddressOf Convert_11_00_00.Conversion_11_00_00) _
        , New GVVersion("11.1.0", AddressOf Convert_11_01_00.Conversion_11_01_00) _
        , New GVVersion("11.2.0", AddressOf Convert_11_02_00.Conversion_11_02_00) _
        , New GVVersion("11.3.0", AddressOf Convert_11_03_00.Conversion_11_03_00) _
        , New GVVersion("11.5.0", AddressOf Convert_11_05_00.Conversion_11_05_00) _
        , New GVVersion("12.0.0", AddressOf Convert_12_00_00.Conversion_12_00_00) _
        , New GVVersion("12.1.0", AddressOf Convert_12_01_00.Conversion_12_01_00) _
        , New GVVersion("12.2.0", AddressOf Convert_12_02_00.Conversion_12_02_00) _
        , New GVVersion("12.3.0", AddressOf Convert_12_03_00.Conversion_12_03_00) _
        , New GVVersion("13.0.0", AddressOf Convert_13_00_00.Conversion_13_00_00) _
        , New GVVersion("14.0.0", AddressOf Convert_14_00_00.Conversion_14_00_00) _
        , New GVVersion("15.0.0", AddressOf Convert_15_00_00.Conversion_15_00_00) _
        , New GVVersion("16.0.0", AddressOf Convert_16_00_00.Conversion_16_00_00) _
        , New GVVersion("17.0.0", AddressOf Convert_17_00_00.Conversion_17_00_00) _
        , New GVVersion("18.0.0", AddressOf Convert_18_00_00.Conversion_18_00_00) _
        , New GVVersion("19.0.0", AddressOf Convert_19_00_00.Conversion_19_00_00) _
        , New GVVersion("20.0.0", AddressOf Convert_20_00_00.Conversion_20_00_00) _
        , New GVVersion("21.0.0", AddressOf Convert_21_00_00.Conversion_21_00_00) _
        }

    Public Sub New(ByVal value As String, ByVal convert As DelegateConvert)
        Me.m_value = value
        Me.m_convert = convert
    End Sub

    Public Sub Convert()
        Me.m_convert.Invoke()
    End Sub

    Public Overrides Function ToString() As String
        Return Me.m_value
    End Function

    ''' <summary>
    ''' Keeps versions above fromVersion up to and including toVersion. And evaluates both
    ''' comparisons on each entry. When CompareVersion ranks versions by number, "11.0.0" to
    ''' "12.0.0" gives 11.1.0, 11.2.0, 11.3.0, 11.5.0 and 12.0.0.
    ''' </summary>
    Public Shared Function GetVersions(ByVal fromVersion As String, ByVal toVersion As String) As System.Collections.Generic.List(Of GVVersion)
        Dim result As New System.Collections.Generic.List(Of GVVersion)()
        For Each version In _versions
            If MainGVersion.CompareVersion(version.Value, fromVersion) > 0 And MainGVersion.CompareVersion(version.Value, toVersion) <= 0 Then
                result.Add(version)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Keeps versions from fromVersion up to but excluding toVersion. The starting version's own
    ''' step is kept: "11.0.0" to "12.0.0" gives 11.0.0, 11.1.0, 11.2.0, 11.3.0 and 11.5.0. A
    ''' fromVersion at or below 4.2.0 includes the entry whose routine is Nothing.
    ''' </summary>
    Friend Shared Function GetVersionsForRepair(ByVal fromVersion As String, ByVal toVersion As String) As System.Collections.Generic.List(Of GVVersion)
        Dim result As New System.Collections.Generic.List(Of GVVersion)
        For Each version In _versions
            If MainGVersion.CompareVersion(version.Value, fromVersion) >= 0 And MainGVersion.CompareVersion(version.Value, toVersion) < 0 Then
                result.Add(version)
            End If
        Next
        Return result
    End Function

End Class
