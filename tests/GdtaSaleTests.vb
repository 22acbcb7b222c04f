Imports System.IO
Imports GBasic

''' <summary>One installation for GdtaSale's tests, laid in this process's registry: person2Client
''' runs in this process.</summary>
Public Class GdtaSaleInstallation
    ''' <summary>
    ''' The fixture builds one Installation, and every test in GdtaSaleTests shares it.
    ''' </summary>
    Public ReadOnly Inst As New Installation(True, {})

    Public Sub New()
        ' HOME is pointed at the installation's home, and the assertion confirms that GetGPath
        ' then resolves to Inst.GPath, so person2Client running in this process uses the laid
        ' installation.
        Environment.SetEnvironmentVariable("HOME", Inst.Env("HOME"))
        Assert.Equal(Inst.GPath, GFile.Resolve(GBasicCS.GG7.GetGPath()))
    End Sub
End Class

''' <summary>person2Client on a laid installation. Each test's contacts start with their own two
''' letters, which are the prefix of the client codes made for them.</summary>
Public Class GdtaSaleTests
    Implements IClassFixture(Of GdtaSaleInstallation)

    Private ReadOnly Inst As Installation
    ''' <summary>
    ''' Not set here; after each ToClient the tests read the client that person2Client gave back
    ''' through this field.
    ''' </summary>
    Private Cli As GGCLient.GClient

    Public Sub New(ByVal fixture As GdtaSaleInstallation)
        Inst = fixture.Inst
    End Sub

    ''' <summary>The rows of a statement on the database behind a DSN, values as parameters @p0, @p1, ...</summary>
    Private Shared Function Sql(ByVal dsn As String, ByVal text As String, ParamArray values As Object()) As DataTable
        ' The DSN's DBQ path is resolved and the file is queried directly, so tests seed data and
        ' check results without going through person2Client.
        Return Installation.Query(GFile.Resolve(GDsn.GetDSN(dsn).AccessDBQ), text, values)
    End Function

    Private Shared Function ClientRow(ByVal code As String) As DataRow
        ' Rows(0) throws when no client has the code, so a client that is missing fails the test
        ' here.
        Return Sql("GGClient", "SELECT * FROM Client WHERE Code=@p0", code).Rows(0)
    End Function

    Private Shared Function ContactRow(ByVal id As String) As DataRow
        Return Sql("GDTA", "SELECT * FROM Contact WHERE ContactID=@p0", id).Rows(0)
    End Function

    Private Shared Sub AddClient(ByVal code As String, ByVal name As String, Optional ByVal ref As String = Nothing)
        Sql("GGClient", "INSERT INTO Client (Code, CompanyCode, Name, CExternalRef) VALUES (@p0, '01', @p1, @p2)", code, name, ref)
    End Sub

    ''' <summary>A contact's row with its attributes (name, value, ...) and the contact its caller fills.</summary>
    Private Shared Function NewContact(ByVal id As String, ByVal lastName As String, ParamArray attributes As String()) As GDta.GB2CContact
        ' Attributes come as name/value pairs: entry i is the name and entry i+1 the value.
        Sql("GDTA", "INSERT INTO Contact (ContactID, UpdateNeeded) VALUES (@p0, 0)", id)
        For i As Integer = 0 To attributes.Length - 1 Step 2
            Sql("GDTA", "INSERT INTO ContactAttribute (ContactID, Name, Value) VALUES (@p0, @p1, @p2)", id, attributes(i), attributes(i + 1))
        Next
        Dim c As New GDta.GB2CContact
        c.ContactID.Value = id
        ' The DTA id is "DTA-" plus the contact id; the first test expects it in the client's
        ' CExternalRef, for example "DTA-JA1".
        c.DTAContactID.Value = "DTA-" & id
        c.CompanyCode.Value = "01"
        c.LastName.Value = lastName
        Return c
    End Function

    Private Shared Sub AddAddress(ByVal id As String, ByVal region As String, ByVal third As String, ByVal country As String)
        Sql("GDTA", "INSERT INTO ContactAddress (ContactID, Region, FirstAddress, ThirdAddress, City, PostalCode, Country) VALUES (@p0, @p1, '1 rue Haute', @p2, 'Rennes', '35000', @p3)", id, region, third, country)
    End Sub

    Private Function ToClient(ByVal c As GDta.GB2CContact) As Boolean
        ' Every conversion uses 1 March 2024, which the first test expects as the client's
        ' OrderDate.
        Return GdtaSale.GPersonToClient.person2Client(c, Cli, New GBDate(#3/1/2024#))
    End Function

    Private Function HistoryLog() As String
        Return File.ReadAllText(GFile.Resolve(Path.Combine(Inst.GLocal, "Log", "History.log")))
    End Function

    <Fact>
    Public Sub Person2Client_MakesTheClientOfANewContactAndMarksTheContact()
        ' Putting VIP in the CTYPE list lets the client type be set;
        ' ClientType_OutsideTheCTYPEListIsNotSet shows that a value outside the list is left
        ' empty.
        Sql("GData", "INSERT INTO InfoListItem (CompanyCode, ListCode, ItemCode) VALUES ('01', 'CTYPE', @p0)", "VIP")
        Dim c = NewContact("JA1", "Martin", "G7CLIENTTYPE", "VIP")
        c.FirstName.Value = "Ann"
        c.Gender = GDta.GDeclaration.EGender.Female
        c.MobilePhone.Value = New String("6"c, 25)
        AddAddress("JA1", "Brittany", Nothing, "FR")

        Assert.True(ToClient(c))
        Dim row = ClientRow("JA0000001")
        ' Expected mappings: the 25-character mobile is cut to 20, Female becomes "F", FR becomes
        ' "FRA", and Brittany fills Address3 because there is no third address line. The code is
        ' prefix JA plus seven digits, 0000001, because no JA client exists.
        Assert.Equal({"01", "Martin", "Ann", "F", New String("6"c, 20), "1 rue Haute", "Brittany", "Rennes", "35000", "FRA", "VIP", "DTA-JA1", "1"},
                     {"CompanyCode", "Name", "SurName", "Sex", "MobilNumber", "Address1", "Address3", "Town", "PostCode", "Country_ListCode", "ClientType", "CExternalRef", "CardQuantity"}.Select(Function(n) CStr(row(n))))
        Assert.Equal(#3/1/2024#, CDate(row("OrderDate")))
        Assert.Equal("JA0000001", ContactRow("JA1")("ClientCode"))
    End Sub

    <Fact>
    Public Sub ClientCode_TheFoundClientIsReturnedAsIsWithoutUpdateNeededAndUpdatedWithIt()
        ' With UpdateNeeded false, the found client is returned unchanged (Name DURAND, SurName
        ' NULL) and the contact's ClientCode is not written. With UpdateNeeded true, the client
        ' takes the contact's names and UpdateNeeded is cleared in both the object and the row. An
        ' unknown code, CC0000077, makes a new client with that code.
        AddClient("CC0000001", "DURAND")
        Dim c = NewContact("CC1", "Durand")
        c.ClientCode.Value = "CC0000001"
        c.FirstName.Value = "Paul"
        Assert.True(ToClient(c))
        Assert.Equal("DURAND", Cli.Name.Value)
        Assert.True(IsDBNull(ClientRow("CC0000001")("SurName")))
        Assert.True(IsDBNull(ContactRow("CC1")("ClientCode")))

        Sql("GDTA", "UPDATE Contact SET ClientCode=@p0, UpdateNeeded=1 WHERE ContactID=@p1", "CC0000001", "CC1")
        c.UpdateNeeded.Value = True
        Assert.True(ToClient(c))
        Assert.Equal({"Durand", "Paul"}, {ClientRow("CC0000001")("Name"), ClientRow("CC0000001")("SurName")})
        Assert.False(c.UpdateNeeded.Value)
        ' SQLite returns integers as Long, hence 0L.
        Assert.Equal(0L, ContactRow("CC1")("UpdateNeeded"))

        Dim unknown = NewContact("CC2", "Roux")
        unknown.ClientCode.Value = "CC0000077"
        Assert.True(ToClient(unknown))
        Assert.Equal("Roux", ClientRow("CC0000077")("Name"))
    End Sub

    <Fact>
    Public Sub G7CrmCode_ANineCharacterCodeFindsTheClientAnotherLengthIsLoggedAndGetsANewCode()
        AddClient("CR0000005", "Blanc")
        ' The nine-character CR0000005 finds the existing client. The seven-character CR00006 is
        ' logged as a wrong length, and a new code follows the highest CR number, 5, giving
        ' CR0000006.
        Dim c = NewContact("CR1", "Blanc", "G7CRMCODE", "CR0000005")
        c.FirstName.Value = "Eve"
        Assert.True(ToClient(c))
        Assert.Equal("Eve", ClientRow("CR0000005")("SurName"))
        Assert.Equal("CR0000005", ContactRow("CR1")("ClientCode"))

        Assert.True(ToClient(NewContact("CR2", "Noir", "G7CRMCODE", "CR00006")))
        Assert.Equal("CR0000006", Cli.Code.Value)
        Assert.Equal("Noir", ClientRow("CR0000006")("Name"))
        Assert.Contains("Wrong Flexible client code length:CR00006", HistoryLog())
    End Sub

    <Fact>
    Public Sub ExternalRef_FindsTheClientOrGoesOnTheNewOne()
        ' WEB-7 matches a client's CExternalRef. WEB-8 matches none, so a new client XR0000004 is
        ' made and WEB-8 is stored on it.
        AddClient("XR0000003", "Petit", "WEB-7")
        Dim c = NewContact("XR1", "Petit", "EXTERNALREF", "WEB-7")
        c.FirstName.Value = "Luc"
        Assert.True(ToClient(c))
        Assert.Equal({"XR0000003", "Luc"}, {Cli.Code.Value, ClientRow("XR0000003")("SurName")})

        Assert.True(ToClient(NewContact("XR2", "Grand", "EXTERNALREF", "WEB-8")))
        Assert.Equal({"XR0000004", "WEB-8"}, {Cli.Code.Value, ClientRow("XR0000004")("CExternalRef")})
    End Sub

    <Fact>
    Public Sub NewCode_IsThePrefixAndItsLastNumberPlusOne()
        ' AC0000099 has another prefix and is not counted, so AB's highest number, 41, gives
        ' AB0000042.
        AddClient("AB0000041", "Un")
        AddClient("AC0000099", "Deux")
        Assert.True(ToClient(NewContact("AB1", "Trois")))
        Assert.Equal("AB0000042", Cli.Code.Value)
        Assert.Equal("Trois", ClientRow("AB0000042")("Name"))
    End Sub

    <Fact>
    Public Sub FoundClientWithAnotherName_IsLeftAndANewClientIsMade()
        ' The CRM code finds NM0000005, but its name Durand differs from Dupont. That client is
        ' left as it is, a new NM0000006 is made and linked to the contact, and both name-code
        ' pairs are logged.
        AddClient("NM0000005", "Durand")
        Assert.True(ToClient(NewContact("NM1", "Dupont", "G7CRMCODE", "NM0000005")))
        Assert.Equal("NM0000006", Cli.Code.Value)
        Assert.Equal({"Durand", "Dupont"}, {ClientRow("NM0000005")("Name"), ClientRow("NM0000006")("Name")})
        Assert.Equal("NM0000006", ContactRow("NM1")("ClientCode"))
        Assert.Contains("old : [Durand-NM0000005], new [Dupont-NM0000006]", HistoryLog())
    End Sub

    <Fact>
    Public Sub Address_RegionTakesTheFirstFreeLineAndAnUnknownCountryIsLoggedButTheClientSaved()
        ' The third line "Bat C" takes Address3, so the region Alsace goes to the next free line,
        ' Address4. XX has no mapping: Country_ListCode is empty and the message is logged, yet
        ' the conversion still returns True.
        AddAddress("AD1", "Alsace", "Bat C", "XX")
        Assert.True(ToClient(NewContact("AD1", "Weber")))
        Dim row = ClientRow(Cli.Code.Value)
        Assert.Equal({"Bat C", "Alsace", ""}, {row("Address3"), row("Address4"), row("Country_ListCode")})
        Assert.Contains("No corresponding Flexible code to DTA Country code:XX", HistoryLog())
    End Sub

    <Fact>
    Public Sub ClientType_OutsideTheCTYPEListIsNotSet()
        Assert.True(ToClient(NewContact("CT1", "Morel", "G7CLIENTTYPE", "NOTINLIST")))
        Assert.Equal("", ClientRow(Cli.Code.Value)("ClientType"))
    End Sub

    <Fact>
    Public Sub Photo_IsSavedAsTheClientCodeJpgInThePhotoFolder()
        Dim c = NewContact("PH1", "Leroy")
        ' A 4x4 PNG is the photo; it is expected to be saved as PH0000001.jpg, the new client's
        ' code, under GPath\Photo.
        Using bmp As New System.Drawing.Bitmap(4, 4), ms As New MemoryStream
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            c.Photo = ms.ToArray()
        End Using
        Assert.True(ToClient(c))
        Assert.True(File.Exists(Path.Combine(Inst.GPath, "Photo", "PH0000001.jpg")))
    End Sub
End Class
