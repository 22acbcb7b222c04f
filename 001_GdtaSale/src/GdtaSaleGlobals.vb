''' <summary>
''' The library's default instances and its error, history and trace objects, which
''' GPersonToClient uses by these names.
''' </summary>
Public Module GdtaSaleGlobals
    Public GGClientGGCGlobal_definst As New GGCLient.GGCGlobal
    Public GDataGDGlobal_definst As New GData.GDGlobal
    Public [Error] As New GBasic.GError
    Public HistoryLog As New GBasic.GHistoryLog
    Public trace As New GBasicCS.GTrace
End Module
