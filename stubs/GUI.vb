' Stand-in for the maker's GUI library: its global object and the program shortcuts. A shortcut
' is a freedesktop .desktop file in the user's desktop folder (XDG_DESKTOP_DIR, else
' $HOME/Desktop), one per program (.exe) of the program folder, where GVersion.exe itself runs
' (G7Path on the maker's setup); each carries the key X-IXNOREL-Shortcut, by which delete finds them all.
Imports System.IO

Namespace GUI

    Public Class GUIBasic
        ''' <summary>Finds the user's desktop folder and makes it when missing; False when the user has none.</summary>
        Public Function Init() As Boolean
            Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            Try
                If folder = "" Then Throw New IOException("the user has no desktop folder")
                Directory.CreateDirectory(folder)
                GShortcut.Folder = folder
                Return True
            Catch ex As Exception
                GBasic.GError.Current.message.Message = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class GUIGlobal
        Public ReadOnly Property GU As New GUIBasic
    End Class

    Public NotInheritable Class GShortcut
        Private Const Marker As String = "X-IXNOREL-Shortcut=true"
        Friend Shared Folder As String

        Public Shared Sub CreateAllShortcuts()
            For Each exe As String In Directory.GetFiles(GBasic.GGBasic.GetExePath(), "*.exe")
                Dim name As String = Path.GetFileNameWithoutExtension(exe)
                File.WriteAllLines(Path.Combine(Folder, name & ".desktop"), {"[Desktop Entry]", "Type=Application", "Name=" & name,
                    "Exec=mono """ & exe & """", "Path=" & Path.GetDirectoryName(exe), Marker})
            Next
        End Sub

        Public Shared Sub DeleteAllShortcuts()
            For Each f As String In Directory.GetFiles(Folder, "*.desktop")
                If File.ReadAllLines(f).Contains(Marker) Then File.Delete(f)
            Next
        End Sub
    End Class

End Namespace
