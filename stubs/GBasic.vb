' Stand-in for the maker's GBasic library (base classes): settings files, folders, the global
' object and the error record. Only the members the project calls.
Imports System.IO

Namespace GBasic

    Public NotInheritable Class GDeclaration
        ''' <summary>Driver of a database or a DSN.</summary>
        Public Enum EDBDriverType
            EDBUNDEFINED = 0
            EDBJet = 1
            EDBSQLServer = 2
        End Enum

        Public Enum EErrorLevel
            eError
        End Enum
    End Class

    Public Class GMessage
        Public Property Message As String = ""
    End Class

    ''' <summary>The last error: what failed and why. GError.Current is the one GGBasic.Error shows.</summary>
    Public Class GError
        Public Shared ReadOnly Property Current As New GError
        Public Property [Class] As String = ""
        Public Property Method As String = ""
        Public Property Info As String = ""
        Public Property Level As GDeclaration.EErrorLevel
        Public ReadOnly Property message As New GMessage

        Public Overrides Function ToString() As String
            Return message.Message
        End Function
    End Class

    ''' <summary>The history log: dated lines in GLocalPath\Log\History.log.</summary>
    Public Class GHistoryLog
        Public Sub Log(ByVal message As String, ByVal withDate As Boolean, ByVal flush As Boolean)
            Dim folder As String = GFile.Resolve(GBasicCS.GG7.GetGLocalPath() & "\Log")
            Directory.CreateDirectory(folder)
            File.AppendAllText(System.IO.Path.Combine(folder, "History.log"), If(withDate, Now.ToString("yyyy-MM-dd HH:mm:ss") & " ", "") & message & Environment.NewLine)
        End Sub
    End Class

    ''' <summary>Case-insensitive file lookup, as Windows finds a file whatever the case of its path.</summary>
    Public NotInheritable Class GFile
        Public Shared Function Resolve(ByVal path As String) As String
            If String.IsNullOrEmpty(path) Then Return path
            path = path.Replace("\"c, "/"c)
            If File.Exists(path) OrElse Directory.Exists(path) Then Return path
            Dim parts As String() = path.Split("/"c)
            Dim current As String = If(path.StartsWith("/"), "/", ".")
            For i As Integer = 0 To parts.Length - 1
                If parts(i) = "" Then Continue For
                Dim candidate As String = System.IO.Path.Combine(current, parts(i))
                If Not (File.Exists(candidate) OrElse Directory.Exists(candidate)) AndAlso Directory.Exists(current) Then
                    For Each entry As String In Directory.GetFileSystemEntries(current)
                        If String.Equals(System.IO.Path.GetFileName(entry), parts(i), StringComparison.OrdinalIgnoreCase) Then
                            candidate = entry
                            Exit For
                        End If
                    Next
                End If
                current = candidate
            Next
            Return current
        End Function
    End Class

    ''' <summary>A Windows-style .ini file: sections and keys without case.</summary>
    Public Class GConfig
        Private _path As String

        Public Function Init(ByVal path As String) As Boolean
            _path = GFile.Resolve(path)
            Return File.Exists(_path)
        End Function

        Private Function ReadLines() As List(Of String)
            If Not File.Exists(_path) Then Return New List(Of String)
            Return New List(Of String)(File.ReadAllLines(_path))
        End Function

        Private Shared Function IsSection(ByVal line As String, ByRef name As String) As Boolean
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                name = t.Substring(1, t.Length - 2).Trim()
                Return True
            End If
            Return False
        End Function

        ''' <summary>Index of the key's line within the section, or -1; sectionEnd is where a new key goes.</summary>
        Private Shared Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String, ByRef sectionEnd As Integer) As Integer
            Dim inSection As Boolean = False
            sectionEnd = -1
            For i As Integer = 0 To lines.Count - 1
                Dim name As String = Nothing
                If IsSection(lines(i), name) Then
                    If inSection Then Return -1
                    inSection = String.Equals(name, section, StringComparison.OrdinalIgnoreCase)
                    If inSection Then sectionEnd = i + 1
                ElseIf inSection Then
                    Dim eq As Integer = lines(i).IndexOf("="c)
                    If eq > 0 AndAlso String.Equals(lines(i).Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
                    If lines(i).Trim() <> "" Then sectionEnd = i + 1
                End If
            Next
            Return -1
        End Function

        ''' <summary>True when the key is found; otherwise value takes the default.</summary>
        Public Function ReadString(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByRef value As String, Optional ByVal showError As Boolean = False) As Boolean
            Dim lines As List(Of String) = ReadLines()
            Dim i As Integer = FindKey(lines, section, key, Nothing)
            If i < 0 Then
                value = defaultValue
                Return False
            End If
            value = lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
            Return True
        End Function

        Public Function WriteString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
            Try
                Dim lines As List(Of String) = ReadLines()
                Dim sectionEnd As Integer
                Dim i As Integer = FindKey(lines, section, key, sectionEnd)
                If i >= 0 Then
                    lines(i) = lines(i).Substring(0, lines(i).IndexOf("="c)) & "=" & value
                ElseIf sectionEnd >= 0 Then
                    lines.Insert(sectionEnd, key & "=" & value)
                Else
                    lines.Add("[" & section & "]")
                    lines.Add(key & "=" & value)
                End If
                File.WriteAllLines(_path, lines)
                Return True
            Catch ex As Exception
                GError.Current.message.Message = ex.Message
                Return False
            End Try
        End Function

        Public Function DeleteKey(ByVal section As String, ByVal key As String) As Boolean
            Dim lines As List(Of String) = ReadLines()
            Dim i As Integer = FindKey(lines, section, key, Nothing)
            If i < 0 Then Return False
            lines.RemoveAt(i)
            File.WriteAllLines(_path, lines)
            Return True
        End Function
    End Class

    ''' <summary>Walks the subfolders of Root, giving their full paths.</summary>
    Public Class GDirectory
        Public Property Root As String
        Private _subs As String()
        Private _index As Integer

        Public Function FindFirstSubDirectory(ByRef path As String) As Boolean
            Dim dir As String = GFile.Resolve(Root)
            _subs = If(Directory.Exists(dir), Directory.GetDirectories(dir), New String() {})
            Array.Sort(_subs, StringComparer.Ordinal)
            _index = -1
            Return FindNextSubDirectory(path)
        End Function

        Public Function FindNextSubDirectory(ByRef path As String) As Boolean
            _index += 1
            If _subs Is Nothing OrElse _index >= _subs.Length Then Return False
            path = Root & "\" & System.IO.Path.GetFileName(_subs(_index))
            Return True
        End Function
    End Class

    ''' <summary>The global object: where the installation is, its season and its language.</summary>
    Public Class GGBasic
        Public Property GPath As String = ""
        Public Property Language As String = ""
        Public Property ActiveSeasonCode As String = ""
        Public Property ActiveSeasonLabel As String = ""
        Public Property IsSeasonCurrent As Boolean = True
        Public Property UserName As String = ""
        Public Property Password As String = ""

        Public ReadOnly Property [Error] As GError
            Get
                Return GError.Current
            End Get
        End Property

        Private Shared _lastRef As Double

        ''' <summary>A new unique number at each read, growing with time.</summary>
        Public ReadOnly Property InternalRef As Double
            Get
                Dim ref As Double = CDbl(Now.ToString("yyyyMMddHHmmssfff"))
                If ref <= _lastRef Then ref = _lastRef + 1
                _lastRef = ref
                Return ref
            End Get
        End Property

        Public Shared Function GetExePath() As String
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)
        End Function

        ''' <summary>Reads GPath from the registry, then GPath\INI\GBasic.ini and GSeason.ini when they are there.</summary>
        Public Function Init(ByVal showError As Boolean) As Boolean
            GPath = GBasicCS.GG7.GetGPath()
            If GPath = "" Then
                GError.Current.message.Message = "GPATH not found"
                Return False
            End If
            Dim ini As New GConfig
            ini.Init(GPath & "\INI\GBasic.ini")
            ini.ReadString("Database", "Language", "French", _Language)
            ini.ReadString("Database", "User", "", _UserName)
            ini.ReadString("Database", "Password", "", _Password)
            Dim season As New GConfig
            Dim current As String = ""
            season.Init(GPath & "\INI\GSeason.ini")
            season.ReadString("Season", "Code", "", _ActiveSeasonCode)
            season.ReadString("Season", "Label", "", _ActiveSeasonLabel)
            season.ReadString("Season", "Current", "1", current)
            IsSeasonCurrent = current <> "0"
            Return True
        End Function
    End Class

    Public Class GBGlobal
        Public ReadOnly Property GB As New GGBasic
    End Class

End Namespace
