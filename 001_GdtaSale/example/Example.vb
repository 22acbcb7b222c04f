' GdtaSale's caller, on an installation laid by the stand-in installer (run it with that
' installation's MONO_REGISTRY_PATH and HOME): writes two contacts to GDTA, makes their clients
' through person2Client, then updates the first one's client, and prints the client codes.
Imports GBasic

Module Example
    Private ReadOnly Contacts As New GMDB

    Private Sub Exec(ByVal ParamArray sql As String())
        If Not Contacts.ExecuteQuery(String.Join("", sql)) Then Throw New Exception(GError.Current.message.Message)
    End Sub

    Private Function NewContact(ByVal id As String, ByVal lastName As String, ByVal firstName As String) As GDta.GB2CContact
        Exec("INSERT INTO Contact (ContactID, UpdateNeeded) VALUES (", GBString.VBtoSQL(id), ", 0)")
        Dim c As New GDta.GB2CContact
        c.ContactID.Value = id
        c.DTAContactID.Value = id
        c.CompanyCode.Value = "01"
        c.LastName.Value = lastName
        c.FirstName.Value = firstName
        Return c
    End Function

    Private Function ToClient(ByVal c As GDta.GB2CContact) As Boolean
        Dim cli As GGCLient.GClient = Nothing
        Dim ok As Boolean = GdtaSale.GPersonToClient.person2Client(c, cli, New GBDate(Today))
        Console.WriteLine(c.ContactID.Value & " " & c.LastName.Value & " -> client " & cli.Code.Value & If(ok, "", " (FAILED)"))
        Return ok
    End Function

    Function Main() As Integer
        If Not Contacts.Init("GDTA") Then
            Console.Error.WriteLine("No GDTA database: " & GError.Current.message.Message)
            Return 2
        End If
        Dim stamp As String = Now.ToString("yyyyMMddHHmmss")
        Dim ann = NewContact("EX" & stamp & "1", "Martin", "Ann")
        ann.Gender = GDta.GDeclaration.EGender.Female
        Exec("INSERT INTO ContactAddress (ContactID, Region, FirstAddress, City, PostalCode, Country) VALUES (",
             GBString.VBtoSQL(ann.ContactID.Value), ", 'Brittany', '2 rue de Brest', 'Rennes', '35000', 'FR')")
        Using photo As New System.Drawing.Bitmap(16, 16), ms As New IO.MemoryStream
            photo.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ann.Photo = ms.ToArray()
        End Using
        Dim bob = NewContact("EX" & stamp & "2", "Meyer", "Bob")
        Exec("INSERT INTO ContactAttribute (ContactID, Name, Value) VALUES (", GBString.VBtoSQL(bob.ContactID.Value), ", 'EXTERNALREF', ", GBString.VBtoSQL("WEB-" & stamp), ")")
        Dim ok As Boolean = ToClient(ann) And ToClient(bob)
        ' Ann's contact changed: it now knows its client and asks for the client's update.
        ann.Phone.Value = "0299000000"
        ann.UpdateNeeded.Value = True
        ok = ok And ToClient(ann)
        Contacts.Dispose()
        Return If(ok, 0, 1)
    End Function
End Module
