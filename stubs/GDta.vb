' Stand-in for the maker's GDta library: a contact, its addresses and attributes.
Imports GBasic

Namespace GDta

    Public NotInheritable Class GDeclaration
        Public Enum EGender
            Male
            Female
        End Enum
    End Class

    Public Class GAddress
        Public ReadOnly Property Region As New GBString
        Public ReadOnly Property FirstAddress As New GBString
        Public ReadOnly Property SecondAddress As New GBString
        Public ReadOnly Property ThirdAddress As New GBString
        Public ReadOnly Property FourthAddress As New GBString
        Public ReadOnly Property City As New GBString
        Public ReadOnly Property PostalCode As New GBString
        Public ReadOnly Property Country As New GBString
    End Class

    Public Class GB2CContact
        Public ReadOnly Property ClientCode As New GBString
        Public ReadOnly Property CompanyCode As New GBString
        Public ReadOnly Property ContactID As New GBString
        Public ReadOnly Property LastName As New GBString
        Public ReadOnly Property FirstName As New GBString
        Public ReadOnly Property EMail As New GBString
        Public ReadOnly Property DTAContactID As New GBString
        Public ReadOnly Property MobilePhone As New GBString
        Public ReadOnly Property Phone As New GBString
        Public ReadOnly Property UpdateNeeded As New GBBoolean
        Public ReadOnly Property AcceptsMailing As New GBBoolean
        Public ReadOnly Property BirthDate As New GBDate
        Public Property Gender As GDeclaration.EGender
        Public Property Photo As Byte()

        Public Function FindLastAddress(ByVal address As GAddress) As Boolean
            Throw New NotImplementedException("GDta.GB2CContact: issue 6")
        End Function

        Public Function Update(ByVal showError As Boolean) As Boolean
            Throw New NotImplementedException("GDta.GB2CContact: issue 6")
        End Function
    End Class

    Public Class GContactAttribute
        Public ReadOnly Property StringValue As New GBString

        Public Function Find(ByVal contact As GB2CContact, ByVal name As GBString) As Boolean
            Throw New NotImplementedException("GDta.GContactAttribute: issue 6")
        End Function
    End Class

End Namespace
