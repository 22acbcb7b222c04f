' Stand-in for the maker's GUI library: its global object and the program shortcuts.
Namespace GUI

    Public Class GUIBasic
        Public Function Init() As Boolean
            Throw New NotImplementedException("GUI.GUIBasic.Init: issue 4")
        End Function
    End Class

    Public Class GUIGlobal
        Public ReadOnly Property GU As New GUIBasic
    End Class

    Public NotInheritable Class GShortcut
        Public Shared Sub CreateAllShortcuts()
            Throw New NotImplementedException("GUI.GShortcut: issue 4")
        End Sub

        Public Shared Sub DeleteAllShortcuts()
            Throw New NotImplementedException("GUI.GShortcut: issue 4")
        End Sub
    End Class

End Namespace
