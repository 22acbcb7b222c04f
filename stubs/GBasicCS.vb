' Stand-in for the maker's GBasicCS library (C# helpers): only the members the project calls.
Imports Microsoft.Win32

Namespace GBasicCS

    Public Enum TraceLevel
        Query
        TraceError
        TraceExecpt
    End Enum

    ''' <summary>The trace: one line a call on standard error.</summary>
    Public Class GTrace
        Public Sub Print(ByVal level As TraceLevel, ByVal message As String)
            Console.Error.WriteLine(level.ToString() & ": " & message)
        End Sub
    End Class

    Public NotInheritable Class HandleException
        ''' <summary>Unhandled exceptions are written to standard error, then the process goes on dying as usual.</summary>
        Public Shared Sub ActivateExceptionHandler()
            AddHandler AppDomain.CurrentDomain.UnhandledException,
                Sub(s, e) Console.Error.WriteLine("Unhandled exception: " & e.ExceptionObject.ToString())
            AddHandler System.Windows.Forms.Application.ThreadException,
                Sub(s, e) Console.Error.WriteLine("Unhandled exception: " & e.Exception.ToString())
        End Sub
    End Class

    ''' <summary>Reads the installation's values that the product's setup leaves in the registry.</summary>
    Public NotInheritable Class GG7
        Private Const InstallationKey As String = ".Default\Software\IXNOREL\Installation"
        Private Const GeneralKey As String = ".Default\Software\IXNOREL\GENERAL"

        Private Shared Function Read(ByVal key As String, ByVal name As String) As String
            Using k As RegistryKey = Registry.Users.OpenSubKey(key)
                If k Is Nothing Then Return ""
                Dim v As Object = k.GetValue(name)
                If v Is Nothing Then Return ""
                Return CStr(v)
            End Using
        End Function

        Public Shared Function GetLanguageFromSetup() As String
            Return Read(InstallationKey, "Language")
        End Function

        Public Shared Function IsSetupTypeCentral() As Boolean
            Return String.Equals(Read(InstallationKey, "SetupType"), "Central", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function GetAppInstallVersion() As String
            Return Read(InstallationKey, "Version")
        End Function

        Public Shared Function GetG7Path() As String
            Return Read(GeneralKey, "G7PATH")
        End Function

        Public Shared Function GetGPath() As String
            Return Read(GeneralKey, "GPATH")
        End Function

        Public Shared Function GetGLocalPath() As String
            Return Read(GeneralKey, "GLocalPath")
        End Function

        Public Shared Function GetGSharedPath() As String
            Return Read(GeneralKey, "GSharedPATH")
        End Function

        Public Shared Function GetServicePackFolder() As String
            Return System.IO.Path.Combine(GetG7Path(), "ServicePack")
        End Function
    End Class

    Public NotInheritable Class Tool
        ''' <summary>On this machine the administrator is root.</summary>
        Public Shared ReadOnly Property IsUserAdministrator As Boolean
            Get
                Return Environment.UserName = "root"
            End Get
        End Property

        Public Shared Function BitmapFromByteArray(ByVal data As Byte()) As GBitmap
            Using ms As New System.IO.MemoryStream(data)
                Return New GBitmap(New System.Drawing.Bitmap(System.Drawing.Image.FromStream(ms)))
            End Using
        End Function
    End Class

    ''' <summary>An image that saves to a Windows-style path, as Windows would find it.</summary>
    Public Class GBitmap
        Implements IDisposable

        Private ReadOnly _image As System.Drawing.Bitmap

        Public Sub New(ByVal image As System.Drawing.Bitmap)
            _image = image
        End Sub

        Public Sub Save(ByVal path As String, ByVal format As System.Drawing.Imaging.ImageFormat)
            _image.Save(GBasic.GFile.Resolve(path), format)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _image.Dispose()
        End Sub
    End Class

End Namespace
