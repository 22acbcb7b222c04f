' GdtaSale's caller, on an installation laid by the stand-in installer (run it with that
' installation's MONO_REGISTRY_PATH and HOME): writes two contacts to GDTA, makes their clients
' through person2Client, then updates the first one's client, and prints the client codes.

Module Example
    Private Contacts As Mono.Data.Sqlite.SqliteConnection

    ''' <summary>Runs a statement on the contacts' database, its values as parameters @p0, @p1, ...</summary>
    Private Sub Exec(ByVal sql As String, ByVal ParamArray values As Object())
        Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, Contacts)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function NewContact(ByVal id As String, ByVal lastName As String, ByVal firstName As String) As GDta.GB2CContact
        Exec("INSERT INTO Contact (ContactID, UpdateNeeded) VALUES (@p0, 0)", id)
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
        Dim dsn As GDsn = GDsn.GetDSN("GDTA")
        If dsn Is Nothing OrElse Not IO.File.Exists(GFile.Resolve(dsn.AccessDBQ)) Then
            Console.Error.WriteLine("No GDTA database: lay an installation first")
            Return 2
        End If
        Contacts = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & GFile.Resolve(dsn.AccessDBQ))
        Contacts.Open()
        Dim stamp As String = Now.ToString("yyyyMMddHHmmss")
        Dim ann = NewContact("EX" & stamp & "1", "Martin", "Ann")
        ann.Gender = GDta.GDeclaration.EGender.Female
        Exec("INSERT INTO ContactAddress (ContactID, Region, FirstAddress, City, PostalCode, Country) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
             ann.ContactID.Value, "Brittany", "2 rue de Brest", "Rennes", "35000", "FR")
        Using photo As New System.Drawing.Bitmap(16, 16), ms As New IO.MemoryStream
            photo.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ann.Photo = ms.ToArray()
        End Using
        Dim bob = NewContact("EX" & stamp & "2", "Meyer", "Bob")
        Exec("INSERT INTO ContactAttribute (ContactID, Name, Value) VALUES (@p0, @p1, @p2)", bob.ContactID.Value, "EXTERNALREF", "WEB-" & stamp)
        Dim ok As Boolean = ToClient(ann) And ToClient(bob)
        ' Ann's contact changed: it now knows its client and asks for the client's update.
        ann.Phone.Value = "0299000000"
        ann.UpdateNeeded.Value = True
        ok = ok And ToClient(ann)
        Contacts.Dispose()
        Return If(ok, 0, 1)
    End Function
End Module
