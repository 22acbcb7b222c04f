''' <summary>
''' Maps a contact onto a client record and saves it. It first settles which client the contact
''' stands for, trying in turn the contact's own client code, a "G7CRMCODE" attribute, an
''' "EXTERNALREF" attribute, and finally a newly generated code. It then copies name, phones, mail,
''' address, country and client type over the loaded or fresh client and saves it with Update or
''' AddNew. After a successful save it stores the contact's photo under the client code and writes
''' the contact back with the code or a cleared update flag. Errors are recorded in the shared
''' [Error] object, HistoryLog and trace.
''' </summary>
Public Class GPersonToClient

    ''' <summary>
    '''Use contact information 
    ''' </summary>
    ''' <returns>True when the client was found, created or updated without error</returns>
    Public Shared Function person2Client(ByVal Contact As GDta.GB2CContact, ByRef Cli As GGCLient.GClient, ByVal OrderDate As GBasic.GBDate) As Boolean
        Dim lb_Ret As Boolean
        Dim lb_clientExisting As Boolean = False
        Dim la_Address As New GDta.GAddress
        Dim lb_RegionDone As Boolean = False
        Dim lb_setByReference As Boolean = False

        ' Whatever object the caller passed is discarded; the lookups below fill this fresh
        ' instance, and it is what the caller gets back through ByRef.
        Cli = New GGCLient.GClient


        ' handle User Code
        If Not String.IsNullOrEmpty(Contact.ClientCode.Value) Then
            ' With a client code and no pending update, a client that is found is returned at
            ' once: no contact fields are copied and the contact is not saved.
            If Not Contact.UpdateNeeded.Value Then
                lb_Ret = GGClientGGCGlobal_definst.GGC.FindClient(Contact.CompanyCode, Contact.ClientCode, Cli)
                If lb_Ret Then
                    Return True
                Else
                    lb_clientExisting = False
                    Cli.Code.Value = Contact.ClientCode.Value
                End If
            Else
                ' With an update pending, the lookup only decides between Update and AddNew later;
                ' the contact's code is forced onto the client either way.
                lb_clientExisting = GGClientGGCGlobal_definst.GGC.FindClient(Contact.CompanyCode, Contact.ClientCode, Cli)
                Cli.Code.Value = Contact.ClientCode.Value
            End If
        Else

            ' get G7CRM code if not done by  client software during serveur call (in case of multiple serveur call to create contact)
            Dim la_a As New GDta.GContactAttribute
            Dim lb_found As Boolean
            Dim li_client As Integer
            lb_found = la_a.Find(Contact, New GBasic.GBString("G7CRMCODE"))
            If lb_found Then
                ' Only a 9-character code is accepted. Any other length is logged and replaced by
                ' a generated code, so the attribute's value is not used as the key.
                If la_a.StringValue.Value.Length <> 9 Then
                    ' error in client file
                    [Error].Class = "Person2Client"
                    [Error].Method = System.Reflection.MethodBase.GetCurrentMethod().Name
                    [Error].Info = la_a.StringValue.Value
                    [Error].message.Message = ("Wrong Flexible client code length:" + la_a.StringValue.Value)
                    [Error].Level = (GBasic.GDeclaration.EErrorLevel.eError)
                    HistoryLog.Log([Error].message.Message, True, True)
                    trace.Print(GBasicCS.TraceLevel.TraceError, [Error].message.Message)
                    ' A generated code is the first two characters of ContactID plus the highest
                    ' number found plus one, padded to seven digits. For example, "AB" and 41 give
                    ' "AB0000042". ContactID needs at least two characters.
                    GGClientGGCGlobal_definst.GGC.FindLastClientCodeInDB(New GBasic.GBString(Contact.ContactID.Value.Substring(0, 2)), li_client)
                    li_client = li_client + 1
                    Cli.Code.Value = Contact.ContactID.Value.Substring(0, 2) + li_client.ToString("0000000")
                    lb_clientExisting = False
                Else
                    lb_clientExisting = GGClientGGCGlobal_definst.GGC.FindClient(Contact.CompanyCode, la_a.StringValue, Cli)
                    Cli.Code.Value = la_a.StringValue.Value
                End If
            Else
                ' search by external system ID
                lb_found = la_a.Find(Contact, New GBasic.GBString("EXTERNALREF"))
                If lb_found Then     'EXTERNALREF exist
                    ' Marks the external reference as the lookup key, so the later EXTERNALREF
                    ' read is skipped.
                    lb_setByReference = True
                    lb_clientExisting = GGClientGGCGlobal_definst.GGC.FindClientFromRef(Contact.CompanyCode, la_a.StringValue, Cli)
                    If Not lb_clientExisting Then

                        GGClientGGCGlobal_definst.GGC.FindLastClientCodeInDB(New GBasic.GBString(Contact.ContactID.Value.Substring(0, 2)), li_client)
                        li_client = li_client + 1
                        Cli.Code.Value = Contact.ContactID.Value.Substring(0, 2) + li_client.ToString("0000000")
                        ' Keeps the reference on the new client so that a later FindClientFromRef
                        ' on the same value can find it.
                        Cli.CExternalRef.Value = la_a.StringValue.Value
                    End If
                Else
                    GGClientGGCGlobal_definst.GGC.FindLastClientCodeInDB(New GBasic.GBString(Contact.ContactID.Value.Substring(0, 2)), li_client)
                    li_client = li_client + 1
                    Cli.Code.Value = Contact.ContactID.Value.Substring(0, 2) + li_client.ToString("0000000")
                    lb_clientExisting = False
                End If
            End If
        End If
        ' A found client whose name differs from the contact's last name, ignoring case, is not
        ' reused. A new code is generated and an empty client replaces it, so it will be added
        ' rather than updated.
        If lb_clientExisting And Cli.Name.Value.ToUpper <> Contact.LastName.Value.ToUpper Then
            Dim li_client As Integer
            Dim ls_code As String
            GGClientGGCGlobal_definst.GGC.FindLastClientCodeInDB(New GBasic.GBString(Contact.ContactID.Value.Substring(0, 2)), li_client)
            li_client = li_client + 1
            ls_code = Contact.ContactID.Value.Substring(0, 2) + li_client.ToString("0000000")
            lb_clientExisting = False
            [Error].Class = "Person2Client"
            [Error].Method = System.Reflection.MethodBase.GetCurrentMethod().Name
            [Error].Info = Cli.Code.Value
            ' Built before Cli is replaced, so the message still holds the old client's name and
            ' code.
            [Error].message.Message = "Clients with same Id but different names, creation of new client ==> old : [" + Cli.Name.Value + "-" + Cli.Code.Value + "], new [" + Contact.LastName.Value + "-" + ls_code + "]"
            [Error].Level = (GBasic.GDeclaration.EErrorLevel.eError)
            Cli = New GGCLient.GClient
            Cli.Code.Value = ls_code
            trace.Print(GBasicCS.TraceLevel.TraceError, [Error].message.Message)
            HistoryLog.Log([Error].message.Message, True, True)
            trace.Print(GBasicCS.TraceLevel.TraceError, [Error].message.Message)

        End If

        ' From here on, contact values overwrite anything the lookup loaded into Cli.
        Cli.CardQuantity = GGClientGGCGlobal_definst.GGC.CConfig.CardQuantity
        Cli.CompanyCode.Value = Contact.CompanyCode.Value


        Cli.SurName.Value = Contact.FirstName.Value
        Cli.Name.Value = Contact.LastName.Value
        If String.IsNullOrEmpty(Cli.Name.Value) Then
            ' An empty last name is stored as "." so the client always has a name.
            Cli.Name.Value = "."
        End If

        ' Any gender other than Female becomes "M".
        Cli.Sex.Value = CStr(IIf(Contact.Gender = GDta.GDeclaration.EGender.Female, "F", "M"))
        ' Caps the number at 20 characters: 25 characters become 20, and exactly 20 stay
        ' unchanged. The contact itself is changed, and that shortened value is saved by
        ' Contact.Update below.
        If Not String.IsNullOrEmpty(Contact.MobilePhone.Value) AndAlso Contact.MobilePhone.Value.Length > 19 Then
            Contact.MobilePhone.Value = Contact.MobilePhone.Value.Substring(0, 20)
        End If
        Cli.MobilNumber.Value = Contact.MobilePhone.Value
        Cli.Mail.Value = Contact.EMail.Value

        Cli.Mailing.Value = Contact.AcceptsMailing.Value

        Cli.BirthDate.Value = Contact.BirthDate.Value

        If Not String.IsNullOrEmpty(Contact.Phone.Value) AndAlso Contact.Phone.Value.Length > 19 Then
            Contact.Phone.Value = Contact.Phone.Value.Substring(0, 20)
        End If
        Cli.TelephonNumber.Value = Contact.Phone.Value

        Cli.NPAI.Value = False

        If Not lb_setByReference Then
            ' find sytem external REF if not use as key
            Dim la_a As New GDta.GContactAttribute
            Dim lb_found As Boolean
            lb_found = la_a.Find(Contact, New GBasic.GBString("EXTERNALREF"))
            If lb_found Then     'EXTERNALREF exist
                Cli.CExternalRef.Value = la_a.StringValue.Value
            End If
        End If
        ' make sure there is an external ref
        If String.IsNullOrEmpty(Cli.CExternalRef.Value) Then
            Cli.CExternalRef.Value = Contact.DTAContactID.Value
        End If

        ' Without an address, all address fields keep whatever the lookup loaded.
        lb_Ret = Contact.FindLastAddress(la_Address)
        If lb_Ret Then
            ' True when there is no region to place. The region goes into the first empty slot
            ' among Address3 and Address4. For example, an empty third line, fourth "X" and region
            ' "R" give Address3 "R" and Address4 "X".
            lb_RegionDone = String.IsNullOrEmpty(la_Address.Region.Value)

            Cli.Address1.Value = la_Address.FirstAddress.Value
            ' Address2, Address3, Address4 and Town are only overwritten with non-empty values,
            ' while PostCode is always overwritten.
            If Not String.IsNullOrEmpty(la_Address.SecondAddress.Value) Then
                Cli.Address2.Value = la_Address.SecondAddress.Value
            End If

            If Not String.IsNullOrEmpty(la_Address.ThirdAddress.Value) Then
                Cli.Address3.Value = la_Address.ThirdAddress.Value
            ElseIf Not lb_RegionDone Then
                Cli.Address3.Value = la_Address.Region.Value
                lb_RegionDone = True
            End If

            If Not String.IsNullOrEmpty(la_Address.FourthAddress.Value) Then
                Cli.Address4.Value = la_Address.FourthAddress.Value
            ElseIf Not lb_RegionDone Then
                Cli.Address4.Value = la_Address.Region.Value
                lb_RegionDone = True
            End If

            If Not String.IsNullOrEmpty(la_Address.City.Value) Then
                Cli.Town.Value = la_Address.City.Value
            End If
            Cli.PostCode.Value = la_Address.PostalCode.Value

            ' find correponding country Flexible (via DTA)
            If Not String.IsNullOrEmpty(la_Address.Country.Value) Then
                Dim la_Translater As New GGCLient.GFlexTranslater
                ' Translates through the "COUNT" table. If there is no match, the error is logged,
                ' Country_ListCode keeps its previous value, and the return value is unaffected.
                If la_Translater.Find(New GBasic.GBString("COUNT"), la_Address.Country) Then
                    Cli.Country_ListCode.Value = la_Translater.FCode.Value
                Else
                    ' error in client file
                    [Error].Class = "Person2Client"
                    [Error].Method = System.Reflection.MethodBase.GetCurrentMethod().Name
                    [Error].Info = la_Address.Country.Value
                    [Error].message.Message = ("No corresponding Flexible code to DTA Country code:" + la_Address.Country.Value)
                    [Error].Level = (GBasic.GDeclaration.EErrorLevel.eError)
                    HistoryLog.Log([Error].message.Message, True, True)
                    trace.Print(GBasicCS.TraceLevel.TraceError, [Error].message.Message)
                End If
            End If

        End If

        '' Get information in contact Attribute is any
        ' Find clientType
        Dim la_attribute As New GDta.GContactAttribute
        ' lb_Ret is reused here. It is overwritten by the save below, so a missing attribute does
        ' not make the function fail.
        lb_Ret = la_attribute.Find(Contact, New GBasic.GBString("G7CLIENTTYPE"))

        If lb_Ret Then
            ' find corresponding FInfo code ?
            If Not String.IsNullOrEmpty(la_attribute.StringValue.Value) Then
                Dim la_listItem As New GData.GInfoListItem
                ' The client type is set only when the value exists in the company's "CTYPE" info
                ' list; otherwise it is left as loaded.
                If GDataGDGlobal_definst.GD.FindInfoListItem(Cli.CompanyCode, New GBasic.GBString("CTYPE"), la_attribute.StringValue, la_listItem) Then
                    Cli.ClientType.Value = la_attribute.StringValue.Value
                End If
            End If

        End If


        ' lb_clientExisting is false after the name-mismatch branch, so that case always goes to
        ' AddNew with the generated code.
        If lb_clientExisting Then
            lb_Ret = Cli.Update()
        Else
            lb_Ret = Cli.AddNew(, OrderDate)
        End If

        'Store photo
        If lb_Ret And (Contact.Photo IsNot Nothing) AndAlso (Contact.Photo.Length > 0) Then
            Try
                Dim ls_path As String
                ls_path = GGClientGGCGlobal_definst.GGC.PathPhoto + "\" + Cli.Code.Value + ".jpg"
                Using lo_photo = GBasicCS.Tool.BitmapFromByteArray(Contact.Photo)
                    lo_photo.Save(ls_path, System.Drawing.Imaging.ImageFormat.Jpeg)
                End Using

            Catch ex As Exception
                trace.Print(GBasicCS.TraceLevel.TraceExecpt, ex.ToString)
            End Try
        End If
        ' The client code is written back only when no update was pending; otherwise the flag is
        ' cleared instead. The contact is saved only if the client save succeeded, so the result
        ' reflects both saves.
        If Not Contact.UpdateNeeded.Value Then
            Contact.ClientCode.Value = Cli.Code.Value
            If lb_Ret Then lb_Ret = Contact.Update(True)
        Else
            Contact.UpdateNeeded.Value = False

            If lb_Ret Then lb_Ret = Contact.Update(True)
        End If


        Return lb_Ret

    End Function
End Class
