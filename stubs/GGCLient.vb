' Stand-in for the maker's GGCLient library: the client, its global object and the code translation.
Imports GBasic

Namespace GGCLient

    Public Class CConfig
        Public Property CardQuantity As Byte
    End Class

    Public Class GClient
        Public ReadOnly Property Code As New GBString
        Public ReadOnly Property CExternalRef As New GBString
        Public ReadOnly Property Name As New GBString
        Public ReadOnly Property CompanyCode As New GBString
        Public ReadOnly Property SurName As New GBString
        Public ReadOnly Property Sex As New GBString
        Public ReadOnly Property MobilNumber As New GBString
        Public ReadOnly Property Mail As New GBString
        Public ReadOnly Property TelephonNumber As New GBString
        Public ReadOnly Property Address1 As New GBString
        Public ReadOnly Property Address2 As New GBString
        Public ReadOnly Property Address3 As New GBString
        Public ReadOnly Property Address4 As New GBString
        Public ReadOnly Property Town As New GBString
        Public ReadOnly Property PostCode As New GBString
        Public ReadOnly Property Country_ListCode As New GBString
        Public ReadOnly Property ClientType As New GBString
        Public ReadOnly Property Mailing As New GBBoolean
        Public ReadOnly Property NPAI As New GBBoolean
        Public ReadOnly Property BirthDate As New GBDate
        Public Property CardQuantity As Byte

        Public Function Update() As Boolean
            Throw New NotImplementedException("GGCLient.GClient: issue 6")
        End Function

        Public Function AddNew(Optional ByVal first As Boolean = False, Optional ByVal orderDate As GBDate = Nothing) As Boolean
            Throw New NotImplementedException("GGCLient.GClient: issue 6")
        End Function
    End Class

    Public Class GGC
        Public ReadOnly Property CConfig As New CConfig
        Public Property PathPhoto As String = ""

        Public Function FindClient(ByVal company As GBString, ByVal code As GBString, ByRef cli As GClient) As Boolean
            Throw New NotImplementedException("GGCLient.GGC: issue 6")
        End Function

        Public Function FindClientFromRef(ByVal company As GBString, ByVal ref As GBString, ByRef cli As GClient) As Boolean
            Throw New NotImplementedException("GGCLient.GGC: issue 6")
        End Function

        Public Sub FindLastClientCodeInDB(ByVal prefix As GBString, ByRef number As Integer)
            Throw New NotImplementedException("GGCLient.GGC: issue 6")
        End Sub
    End Class

    Public Class GGCGlobal
        Public ReadOnly Property GGC As New GGC
    End Class

    Public Class GFlexTranslater
        Public ReadOnly Property FCode As New GBString

        Public Function Find(ByVal kind As GBString, ByVal code As GBString) As Boolean
            Throw New NotImplementedException("GGCLient.GFlexTranslater: issue 6")
        End Function
    End Class

End Namespace
