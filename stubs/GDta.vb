' Stand-in for the maker's GDta library: a contact, its addresses and attributes. The caller fills
' the contact; its row (Contact), attributes (ContactAttribute) and addresses (ContactAddress),
' keyed by ContactID, are tables of the database behind the DSN GDTA.
' Text fields start empty (""), as the caller reads them (e.g. a new client's Name.Value.ToUpper).
Imports System.Data
Imports GBasic
Imports GData

Namespace GDta

    Public NotInheritable Class GDeclaration
        Public Enum EGender
            Male
            Female
        End Enum
    End Class

    Public Class GAddress
        Public ReadOnly Property Region As New GBString("")
        Public ReadOnly Property FirstAddress As New GBString("")
        Public ReadOnly Property SecondAddress As New GBString("")
        Public ReadOnly Property ThirdAddress As New GBString("")
        Public ReadOnly Property FourthAddress As New GBString("")
        Public ReadOnly Property City As New GBString("")
        Public ReadOnly Property PostalCode As New GBString("")
        Public ReadOnly Property Country As New GBString("")
    End Class

    Public Class GB2CContact
        Public ReadOnly Property ClientCode As New GBString("")
        Public ReadOnly Property CompanyCode As New GBString("")
        Public ReadOnly Property ContactID As New GBString("")
        Public ReadOnly Property LastName As New GBString("")
        Public ReadOnly Property FirstName As New GBString("")
        Public ReadOnly Property EMail As New GBString("")
        Public ReadOnly Property DTAContactID As New GBString("")
        Public ReadOnly Property MobilePhone As New GBString("")
        Public ReadOnly Property Phone As New GBString("")
        Public ReadOnly Property UpdateNeeded As New GBBoolean
        Public ReadOnly Property AcceptsMailing As New GBBoolean
        Public ReadOnly Property BirthDate As New GBDate
        Public Property Gender As GDeclaration.EGender
        Public Property Photo As Byte()

        ''' <summary>Fills address from the contact's newest address; False when it has none.</summary>
        Public Function FindLastAddress(ByVal address As GAddress) As Boolean
            Dim t As DataTable = DsnDB.Rows("GDTA", "SELECT * FROM ContactAddress WHERE ContactID=@p0 ORDER BY AddressID DESC LIMIT 1", ContactID.Value)
            If t Is Nothing OrElse t.Rows.Count = 0 Then Return False
            Dim row As DataRow = t.Rows(0)
            address.Region.SQLToVB(row("Region"))
            address.FirstAddress.SQLToVB(row("FirstAddress"))
            address.SecondAddress.SQLToVB(row("SecondAddress"))
            address.ThirdAddress.SQLToVB(row("ThirdAddress"))
            address.FourthAddress.SQLToVB(row("FourthAddress"))
            address.City.SQLToVB(row("City"))
            address.PostalCode.SQLToVB(row("PostalCode"))
            address.Country.SQLToVB(row("Country"))
            Return True
        End Function

        ''' <summary>Writes ClientCode and UpdateNeeded to the contact's row; False when there is no such row.</summary>
        Public Function Update(ByVal showError As Boolean) As Boolean
            Return DsnDB.Execute("GDTA", "UPDATE Contact SET ClientCode=@p0, UpdateNeeded=@p1 WHERE ContactID=@p2", ClientCode.Value, UpdateNeeded.Value, ContactID.Value) = 1
        End Function
    End Class

    Public Class GContactAttribute
        Public ReadOnly Property StringValue As New GBString("")

        ''' <summary>Reads the value of the contact's attribute of that name; False when it has none.</summary>
        Public Function Find(ByVal contact As GB2CContact, ByVal name As GBString) As Boolean
            Dim t As DataTable = DsnDB.Rows("GDTA", "SELECT Value FROM ContactAttribute WHERE ContactID=@p0 AND Name=@p1", contact.ContactID.Value, name.Value)
            If t Is Nothing OrElse t.Rows.Count = 0 Then Return False
            StringValue.SQLToVB(t.Rows(0)(0))
            Return True
        End Function
    End Class

End Namespace
