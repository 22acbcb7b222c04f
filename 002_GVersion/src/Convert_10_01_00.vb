''' <summary>
''' Upgrades the GData database to 10.1.0, changing its schema and rewriting the stored action-pad
''' layouts. Conversion_10_01_00 calls UpdateGData, which reads the database name from GData.ini
''' under GPath, opens one GVMDB and runs its steps in order. The LocalizedLabel primary key is
''' dropped before Code is widened and added back afterwards, because Code is one of its key
''' columns. UpdateActionPads then uses the same open connection to rewrite each ActionPad row's
''' XMLDescription. That work renames TouchButton tags to ActionButton, replaces the row's company
''' code between ## markers with a placeholder, and moves each button's ActionId attribute into
''' UserTagTable entries. The connection is disposed only after the last query.
''' </summary>
Module Convert_10_01_00

  'Convert from V.10.00.00 to V.10.01.00
  Private Const VERSION As String = "10.1.0"

  Public Sub Conversion_10_01_00()

    'Update GData
    Trace("UpdateGData")
    UpdateGData()

  End Sub

  Private Sub UpdateGData()
    Dim configGData As New GBasic.GConfig
    Dim gDataOK As Boolean
    Dim gDataDatabase As String = ""
    Dim gDataGVMDB As New GVMDB
    ' The ini path is built from the global GPath, so GPath must be set before this runs.
    configGData.Init(GPath & "\Ini\GData.ini")
    ' Reads the key GData from the section Database, with an empty default. If this read fails or
    ' Init fails, no change below is made.
    gDataOK = configGData.ReadString("Database", "GData", "", gDataDatabase, False)
    If gDataOK Then gDataOK = gDataGVMDB.Init(gDataDatabase)
    If gDataOK Then
      ' The drop, the widening and the re-add each run only when the step before them succeeded.
      gDataOK = gDataGVMDB.ExecuteQuery("ALTER TABLE LocalizedLabel DROP CONSTRAINT LocalizedLabel_PK")
      If gDataOK Then gDataOK = gDataGVMDB.ExtendColumn("LocalizedLabel", "Code", "char(16) not null")
      If gDataOK Then gDataOK = gDataGVMDB.ExecuteQuery("ALTER TABLE LocalizedLabel ADD CONSTRAINT LocalizedLabel_PK PRIMARY KEY (CompanyCode, Code, Unit, Type, Language)")
      ' From here on, each step runs whatever the earlier ones returned.
      gDataOK = gDataGVMDB.ExtendColumn("Company", "ActivityCode ", "varchar(8) null")
      gDataOK = gDataGVMDB.ExtendColumn("Customer", "ActivityCode ", "varchar(8) null")
      gDataOK = gDataGVMDB.ExtendColumn("ContractCustomer", "ActivityCode ", "varchar(8) null")
      gDataOK = gDataGVMDB.AddColumn("ParamTicket", "LinkedCancelable", "bit not null", "0", Nothing)
      ' Runs on the shared open connection, before the ContractCustomer cleanup and before
      ' Dispose.
      UpdateActionPads(gDataGVMDB)
      ' Clears both CustomerType columns on contracts whose CustomerType is not a CCTYP list item
      ' of the same company. Rows with a NULL CustomerType do not match NOT IN, so they stay as
      ' they are.
      gDataOK = gDataGVMDB.ExecuteQuery("UPDATE ContractCustomer SET CustomerType=NULL, CustomerType_CompanyCode=NULL WHERE CustomerType NOT IN (SELECT Code FROM InfoListItem WHERE InfoList_Code='CCTYP' AND CompanyCode=ContractCustomer.CompanyCode)")
      gDataGVMDB.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Reads every ActionPad row, converts its XMLDescription text and writes it back, identifying
  ''' the row by CompanyCode and Code. Nothing happens if the select fails or returns no rows.
  ''' </summary>
  Private Sub UpdateActionPads(ByVal gDataGVMDB As GVMDB)
    Dim query As String = "SELECT * FROM [ActionPad]"
    Dim rdoResults As GBasic.GMDBResultSet = Nothing
    Dim rowsAffected As Int32 = 0
    If gDataGVMDB.ExecuteQueryWithResult(query, rdoResults, rowsAffected) Then
      ' With no rows, the result set is closed and the method returns before EOF is read.
      If rowsAffected <= 0 Then rdoResults.Close() : Return
      Do Until rdoResults.EOF
        Dim xmlDescription As String = GBasic.GBString.ConvertFromSQL(rdoResults.rdoColumns("XMLDescription").Value)
        ' Strips text around the outermost tags, e.g. "x<Pad/>y" becomes "<Pad/>". The literal
        ' "Empty" is left alone. Without a "<" followed later by a ">" the trimmed text stays as
        ' it is.
        If (Not xmlDescription.StartsWith("<") OrElse Not xmlDescription.EndsWith(">")) AndAlso String.Compare(xmlDescription, "Empty") <> 0 Then
          xmlDescription = xmlDescription.Trim()
          Dim startIndex As Integer = xmlDescription.IndexOf("<")
          Dim endIndex As Integer = xmlDescription.LastIndexOf(">")
          If startIndex >= 0 AndAlso endIndex > startIndex Then xmlDescription = xmlDescription.Substring(startIndex, endIndex - startIndex + 1)
        End If
        'In XMLDescription replace
        'TouchButton with ActionButton
        'touchbutton with ActionButton
        '</TouchButton> with </ActionButton>
        '</touchbutton> with </ActionButton>
        'torvozo:TouchButton with torvozo:ActionButton
        'torvozo:touchbutton with torvozo:ActionButton
        '</torvozo:TouchButton> with </torvozo:ActionButton>
        '</torvozo:touchbutton> with </torvozo:ActionButton>
        xmlDescription = xmlDescription.Replace("<TouchButton ", "<ActionButton ")
        xmlDescription = xmlDescription.Replace("<touchbutton ", "<ActionButton ")
        ' The opening-tag patterns end in a space, so a tag written "<TouchButton>" or
        ' "<TouchButton/>", with no attributes, is not renamed.
        xmlDescription = xmlDescription.Replace("</TouchButton>", "</ActionButton>")
        xmlDescription = xmlDescription.Replace("</touchbutton>", "</ActionButton>")

        ' The prefixed forms need their own replacements, because the patterns above require "<"
        ' or "</" directly before the name.
        xmlDescription = xmlDescription.Replace("<torvozo:TouchButton ", "<torvozo:ActionButton ")
        xmlDescription = xmlDescription.Replace("<torvozo:touchbutton ", "<torvozo:ActionButton ")
        xmlDescription = xmlDescription.Replace("</torvozo:TouchButton>", "</torvozo:ActionButton>")
        xmlDescription = xmlDescription.Replace("</torvozo:touchbutton>", "</torvozo:ActionButton>")

        'Replace references to company number
        'PRV.CFG.Password.NewPassword##1##
        '##$CompanyId$##PRV.CFG.Password.NewPassword
        'company code between ##
        Dim companyCode As String = GBasic.GBString.ConvertFromSQL(rdoResults.rdoColumns("CompanyCode").Value)
        'change company number
        xmlDescription = xmlDescription.Replace("##" & companyCode & "##", "##$CompanyId$##")
        ' The parsed document is worked on in this block. If loading or any step throws,
        ' xmlDescription keeps only the text changes made above and is still written back.
        Try
          Dim xmlDocument As New System.Xml.XmlDocument
          ' With no resolver, external resources referenced by the stored text are not fetched
          ' while loading.
          xmlDocument.XmlResolver = Nothing
          xmlDocument.LoadXml(xmlDescription)
          Dim namespaceManager As New System.Xml.XmlNamespaceManager(xmlDocument.NameTable)
          ' The prefixes are bound to the namespace URIs of the stored layouts, so the XPath
          ' queries below can address the system and torvozo elements.
          namespaceManager.AddNamespace("system", "System.Windows.Forms")
          namespaceManager.AddNamespace("torvozo", "TorvoZo.Windows.Forms")
          ' Only ActionButton elements that still carry ActionId are selected. Each pass removes
          ' that attribute, so running the same query again from the root finds the next button,
          ' and the loop ends when none is left.
          Dim actionButton As System.Xml.XmlNode = xmlDocument.DocumentElement.SelectSingleNode("descendant::torvozo:ActionButton[@ActionId]", namespaceManager)
          Do Until actionButton Is Nothing
            'Change/Convert:
            'each ActionId having DirectPaymentType has to be replaced with PayBySpecifiedPaymentType., Property remains the same
            'each ActionId having PayByCash has to be replaced with PayByPreferredPaymentType. Property remains the same.
            'Any ActionId having one of the property ‘ModifyMainProductQuantity’, ‘ModifyAdditionalProductQuantity’, ‘ModifyUnitPrice’ (both main & additional) has to be replaced with None
            'Any ActionId having ProcessKeyboardKey has to be replaced with property only.

            Dim actionIdName As String = actionButton.Attributes("ActionId").InnerXml
            actionButton.Attributes.Remove(actionButton.Attributes("ActionId"))
            Dim referenceIds As String = String.Empty
            ' The referenceids and listreferenceids entries are read and then removed, so their
            ' values move into the new ActionId entry. A missing entry leaves its value empty.
            Dim nextNode As System.Xml.XmlNode = actionButton.SelectSingleNode("descendant::system:StringDictionaryEntry[@Key='referenceids']", namespaceManager)
            If Not nextNode Is Nothing Then
              referenceIds = nextNode.Attributes("Value").InnerXml
              nextNode.ParentNode.RemoveChild(nextNode)
            End If
            Dim listReferenceIds As String = String.Empty
            nextNode = actionButton.SelectSingleNode("descendant::system:StringDictionaryEntry[@Key='listreferenceids']", namespaceManager)
            If Not nextNode Is Nothing Then
              listReferenceIds = nextNode.Attributes("Value").InnerXml
              nextNode.ParentNode.RemoveChild(nextNode)
            End If
            '<system:UserTagTable>
            '  <system:StringDictionaryEntry Value="02100" Key="ActionId;SelectPriceCategory;0;c8891621-51b4-4f0a-bd85-cb14f9c81c3e" />
            Dim usrTagTbl As System.Xml.XmlNode = actionButton.SelectSingleNode("descendant::system:UserTagTable", namespaceManager)
            ' When a button has no table, one is created in the System.Windows.Forms namespace, so
            ' the new entries always have a parent.
            If usrTagTbl Is Nothing Then
              usrTagTbl = xmlDocument.CreateNode(Xml.XmlNodeType.Element, "UserTagTable", "System.Windows.Forms")
              actionButton.AppendChild(usrTagTbl)
            End If
            ' This combined action becomes two entries. SelectPriceCategory with 0 takes
            ' referenceIds, and ShowProductsActionPad with 1 takes listReferenceIds.
            If actionIdName.ToLower() = "SelectPriceCategoryAndShowProductsActionPad".ToLower() Then
              Dim newNode As System.Xml.XmlNode = xmlDocument.CreateNode(Xml.XmlNodeType.Element, "StringDictionaryEntry", "System.Windows.Forms")
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Key"))
              ' The key format is "ActionId;name;number;GUID", with a fresh GUID each time, as in
              ' the sample above.
              newNode.Attributes("Key").InnerXml = "ActionId;SelectPriceCategory;0;" & System.Guid.NewGuid().ToString()
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Value"))
              newNode.Attributes("Value").InnerXml = referenceIds
              usrTagTbl.AppendChild(newNode)
              newNode = xmlDocument.CreateNode(Xml.XmlNodeType.Element, "StringDictionaryEntry", "System.Windows.Forms")
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Key"))
              newNode.Attributes("Key").InnerXml = "ActionId;ShowProductsActionPad;1;" & System.Guid.NewGuid().ToString()
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Value"))
              newNode.Attributes("Value").InnerXml = listReferenceIds
              usrTagTbl.AppendChild(newNode)
            Else
              If actionIdName.ToLower() = "DirectPaymentType".ToLower() Then
                actionIdName = "PayBySpecifiedPaymentType"
              ElseIf actionIdName.ToLower() = "PayByCash".ToLower() Then
                actionIdName = "PayByPreferredPaymentType"
              ElseIf actionIdName.ToLower() = "ModifyMainProductQuantity".ToLower() OrElse
                     actionIdName.ToLower() = "ModifyAdditionalProductQuantity".ToLower() OrElse
                     actionIdName.ToLower() = "ModifyUnitPrice".ToLower() Then
                ' These actions become None and drop their reference ids, but a non-empty
                ' listReferenceIds still fills the value below.
                actionIdName = "None"
                referenceIds = String.Empty
              ElseIf actionIdName.ToLower() = "ProcessKeyboardKey".ToLower() Then
                ' Only the text after the first ";" is kept, so "A;B;C" becomes "B;C". Without a
                ' ";", the whole value stays.
                If referenceIds.Contains(";") Then
                  referenceIds = referenceIds.Substring(referenceIds.IndexOf(";") + 1)
                End If
              End If
              Dim newNode As System.Xml.XmlNode = xmlDocument.CreateNode(Xml.XmlNodeType.Element, "StringDictionaryEntry", "System.Windows.Forms")
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Key"))
              ' Any name not matched above, including unknown ones, is written unchanged with 0.
              newNode.Attributes("Key").InnerXml = "ActionId;" & actionIdName & ";0;" & System.Guid.NewGuid().ToString()
              newNode.Attributes.Append(xmlDocument.CreateAttribute("Value"))
              ' The value is referenceIds when set, otherwise listReferenceIds, otherwise empty.
              ' IIf returns Object, hence the ToString.
              newNode.Attributes("Value").InnerXml = IIf(Not String.IsNullOrEmpty(referenceIds), _
                                                         referenceIds, _
                                                         IIf(Not String.IsNullOrEmpty(listReferenceIds), listReferenceIds, String.Empty)).ToString()
              usrTagTbl.AppendChild(newNode)
            End If
            actionButton = xmlDocument.DocumentElement.SelectSingleNode("descendant::torvozo:ActionButton[@ActionId]", namespaceManager)
          Loop
          ' Saving to a temporary file and reading it back as UTF-8 yields the serialized document
          ' text. The file is deleted afterwards.
          Dim tmpFileName As String = System.IO.Path.GetTempFileName()
          xmlDocument.Save(tmpFileName)
          xmlDescription = System.IO.File.ReadAllText(tmpFileName, System.Text.Encoding.UTF8)
          System.IO.File.Delete(tmpFileName)
        Catch ex As Exception

        End Try
        'PayByCash should be changed to PayByPreferredPaymentType
        xmlDescription = xmlDescription.Replace("PayByCash", "PayByPreferredPaymentType")
        ' This applies to the whole text, not just ActionId values, and also runs when the XML
        ' step threw. Other casings are left alone.
        xmlDescription = xmlDescription.Replace("paybycash", "PayByPreferredPaymentType")
        'update the xmlDescription
        Dim query2 As String = "UPDATE [ActionPad] SET [XMLDescription]" & GBasic.GBString.VBtoSQLEgal(xmlDescription) & _
                               " WHERE [CompanyCode]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(rdoResults.rdoColumns("CompanyCode").Value)) & _
                               " AND [Code]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(rdoResults.rdoColumns("Code").Value))
        ' Each value passes through VBtoSQLEgal and is appended right after its column name, with
        ' no operator of its own. The update's result is not checked, and the loop moves on to the
        ' next row.
        gDataGVMDB.ExecuteQuery(query2)
        'move to next action pad
        rdoResults.MoveNext()
      Loop
      If Not rdoResults Is Nothing Then rdoResults.Close()
    End If
  End Sub

End Module
