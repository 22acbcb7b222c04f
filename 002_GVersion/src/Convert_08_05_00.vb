' Runs the 8.5.0 conversion across several databases whose connection strings come from INI files.
' GData gets field-code changes and action pad rewrites, two services are added, GDTA gets new
' tables, rebuilt keys and moved data, GGExport's Batch table gets offset columns, and each
' GGClient local database gets one column. Conversion_08_05_00 calls the parts in a fixed order
' and traces each name first. Each database part opens its own GVMDB, returns quietly when the INI
' read or Init fails, and disposes the connection when done. Only the GDTA and GGClient parts are
' gated by IsUpdatable(VERSION) and end with SetVersionNumber(VERSION).
Imports GBasic
Imports GBasicCS
Imports GVersion.MainGVersion
Imports System.Windows.Forms

Module Convert_08_05_00

    ''' <summary>
    ''' Version string passed to IsUpdatable and SetVersionNumber, so GDTA and GGClient are
    ''' converted once and then marked as being at this version.
    ''' </summary>
    Private Const VERSION As String = "8.5.0"

    ''' <summary>
    ''' Placeholder in the slot XML files. It is replaced by the target company code before a pad
    ''' row is inserted.
    ''' </summary>
    Private Const cCompanyIdMacro = "$CompanyId$"

    ' Defined in UpdateGData
    Private DefaultCompanyCode As New GBString

    ''' <summary>
    ''' Entry point. Each step ends its own work by returning when its database cannot be opened, so
    ''' a failure in one step does not stop the steps after it.
    ''' </summary>
    Public Sub Conversion_08_05_00()
        ' If among these updates a table is created, then the version number has to be set
        ' Please see update of GDTA with the SetVersionNumber() Call

        Trace("UpdateGData")

        ' Also fills the module-level DefaultCompanyCode from the Company table.
        UpdateGData()

        Trace("AddNewServices")

        AddNewServices()

        Trace("UpdateGDTA")

        UpdateGDTA()

        Trace("UpdateGGExport")

        UpdateGGExport()

        Trace("UpdateGGClient")

        UpdateGGClient()
    End Sub

    ''' <summary>
    ''' Registers two services through AddNewServiceCompanyAndUser. The calls differ only in code,
    ''' identifier string and number; the cash-desk type, flag, user option and filter text are the
    ''' same in both.
    ''' </summary>
    Private Sub AddNewServices()
        AddNewServiceCompanyAndUser("SSRRecycledDataCarriers", "40000000000000000000000000200021", 248, CType(31, GDeclaration.ECashDeskType),
                                    False,
                                    GDeclaration.EAddNewService.EANSUserDefault,
                                    "Service_Code = 'SSReport'")
        AddNewServiceCompanyAndUser("SSRDefects", "40000000000000000000000000200041", 249, CType(31, GDeclaration.ECashDeskType),
                                    False,
                                    GDeclaration.EAddNewService.EANSUserDefault,
                                    "Service_Code = 'SSReport'")
    End Sub

    ''' <summary>
    ''' Opens GData from the connection string in GData.ini and applies all GData changes in one
    ''' connection. Return codes of the individual statements are stored but not checked, so one
    ''' failing statement does not stop the rest.
    ''' </summary>
    Private Sub UpdateGData()
        Dim gblnReturnCode As Boolean
        Dim gvmdbGVMDB As New GVMDB
        Dim gstrQuery As String
        Dim gcolResultSet As GMDBResultSet
        Dim gstrMessage As String = ""
        Dim gintNumberOfRecord As Integer
        Dim gConfig As New GBasic.GConfig
        Dim gstrDefaultCompanyCode As GBString

        'Récupére GData.ini
        gConfig.Init(GPath & "\Ini\GData.ini")

        ' récupère GData via la V7 pour l'initialisation de GED (mdate)
        gblnReturnCode = gConfig.ReadString("Database", "GData", "", gstrMessage)
        ' The short-circuit keeps the result False when the INI read failed, so Init is never
        ' called with an empty connection string.
        If gblnReturnCode Then gblnReturnCode = gvmdbGVMDB.Init(gstrMessage)

        If Not gblnReturnCode Then Exit Sub

        gstrDefaultCompanyCode = New GBString
        gcolResultSet = Nothing
        ' Only the first returned row is read. With no ORDER BY, the database decides which
        ' company that is. If there are no rows, DefaultCompanyCode keeps its initial value.
        gstrQuery = "SELECT Code FROM Company"
        gblnReturnCode = gvmdbGVMDB.ExecuteQueryWithResult(gstrQuery,
                                                           gcolResultSet,
                                                           gintNumberOfRecord)
        If gblnReturnCode And gintNumberOfRecord > 0 Then
            gstrDefaultCompanyCode.SQLToVB(gcolResultSet.rdoColumns("Code").Value)
            ' Assigning Value keeps the same module-level GBString instance instead of replacing
            ' it.
            DefaultCompanyCode.Value = gstrDefaultCompanyCode.Value ' cannot use constructor..
        End If
        ' The result set may still be Nothing if the query failed, hence the check before Close.
        If Not IsNothing(gcolResultSet) Then gcolResultSet.Close()

        ' =====================================
        ' Modification de l'infocode GVMTextField.AddressErrorCadiaAllowed
        ' =====================================
        gstrQuery = "UPDATE TextField"
        ' Every TextField row with InfoCode 21 is moved to InfoCode 16; rows already at 16 are not
        ' affected.
        gstrQuery = gstrQuery & " SET InfoCode=16"
        gstrQuery = gstrQuery & " WHERE InfoCode = 21"
        gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

        ' Removes BarCodeField rows with either of the two listed info codes.
        gstrQuery = "DELETE FROM BarCodeField WHERE InfoCode = 47 or InfoCode = 48"
        gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

        ' Runs before the two rewrite passes below. Those passes select every ActionPad row, so
        ' pads inserted here also get their ActionIds and key references converted.
        UpdateSystemActionPads(gvmdbGVMDB)

        ' Maps each old ActionId to its new name. No new name is also an old name, so a single
        ' pass is enough and a renamed id is never renamed a second time.
        Dim actionIdsToUpdate As Dictionary(Of String, String) =
            New Dictionary(Of String, String) From {
                {"DisplayAnomaliesReport", "DisplayDefectsReport"},
                {"ModifyCurrentConfiguration", "ModifyCurrentPreferences"},
                {"ModifyConfigurations", "ShowPreferencesObjectPad"}
            }

        UpdateActionPadActionId(actionIdsToUpdate, gvmdbGVMDB)

        UpdateActionPadKeyboardKeys(gvmdbGVMDB)

        ' Dispose runs only on this normal path; the early Exit Sub above happens before any query
        ' is made.
        gvmdbGVMDB.Dispose()

    End Sub

    ''' <summary>
    ''' Makes sure each company has one ActionPad row for every .xml file in G7Path\Model\ActionPad.
    ''' The row's Code and Label are the file name without extension, XMLDescription is the file
    ''' text with the company macro filled in, and IsSystem is 1. Missing rows are inserted and
    ''' existing ones are replaced, so running this twice leaves the same result.
    ''' </summary>
    Private Sub UpdateSystemActionPads(gDataGVMDB As GVMDB)
        ' GetAllCompanyCodes decides the company list. The whole directory is scanned again for
        ' each company.
        For Each companyCode As String In GetAllCompanyCodes()
            ' GBasic generated System actionpads directory
            Dim slotPath As String = IO.Path.Combine(IO.Path.Combine(G7Path, "Model"), "ActionPad")
            ' A missing directory means no pads are touched for that company.
            If IO.Directory.Exists(slotPath) Then
                Dim slotFiles As String() = IO.Directory.GetFiles(slotPath)
                For Each slotFilePath As String In slotFiles
                    ' String.Compare is case-sensitive here, so "Main.xml" is processed but
                    ' "Main.XML" is skipped.
                    If String.Compare(IO.Path.GetExtension(slotFilePath), ".xml") = 0 Then
                        ' VBtoSQLEgal supplies the comparison that follows each column name, so
                        ' the query matches one pad code within one company.
                        Dim gstrQuery As String =
                            "SELECT [CompanyCode], [Code] " &
                            "FROM [ActionPad] " &
                            "WHERE [Code]" & GBString.VBtoSQLEgal(IO.Path.GetFileNameWithoutExtension(slotFilePath)) &
                            " AND [CompanyCode]" & GBString.VBtoSQLEgal(companyCode)
                        Dim gcolRs As GMDBResultSet = Nothing
                        Dim gintNumberOfRecord As Integer = 0

                        ' A failed select is treated like an empty result, and in both cases
                        ' the pad is inserted for companyCode.
                        If Not (gDataGVMDB.ExecuteQueryWithResult(gstrQuery, gcolRs, gintNumberOfRecord) AndAlso gintNumberOfRecord > 0) Then
                            ' The slot actionpad does not exist in GData - insert it for this company
                            Dim xmlContent As String = IO.File.ReadAllText(slotFilePath).Replace(cCompanyIdMacro, companyCode)
                            ' Label is set to the same value as Code.
                            gstrQuery =
                                 "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) " &
                                 "VALUES(" & GBString.VBtoSQL(companyCode) & "," & GBString.VBtoSQL(IO.Path.GetFileNameWithoutExtension(slotFilePath)) & "," &
                                 GBString.VBtoSQL(IO.Path.GetFileNameWithoutExtension(slotFilePath)) & "," & GBString.VBtoSQL(xmlContent) & ",1)"
                            gDataGVMDB.ExecuteQuery(gstrQuery)
                            ' Closing here matters because Continue For skips the Close that
                            ' follows the loop below.
                            If gcolRs IsNot Nothing Then gcolRs.Close()
                            Continue For
                        End If

                        ' The slot actionpad is already present in GData - replace it
                        While Not gcolRs.EOF()
                            ' CompanyCode is read back from the current row; the select filtered
                            ' on companyCode, so it is the same company.
                            Dim xmlContent As String = IO.File.ReadAllText(slotFilePath).Replace(cCompanyIdMacro, GBString.ConvertFromSQL(gcolRs.rdoColumns("CompanyCode").Value))
                            ' The row is deleted and inserted again instead of updated, so Label
                            ' and IsSystem are also reset to their file-based values, not just the
                            ' XML.
                            gstrQuery = "DELETE FROM [ActionPad] WHERE [CompanyCode]" & GBString.VBtoSQLEgal(GBString.ConvertFromSQL(gcolRs.rdoColumns("CompanyCode").Value)) &
                            " AND [Code]" & GBString.VBtoSQLEgal(IO.Path.GetFileNameWithoutExtension(slotFilePath))
                            gDataGVMDB.ExecuteQuery(gstrQuery)
                            gstrQuery =
                                "INSERT INTO ActionPad(CompanyCode, Code, Label, XMLDescription, IsSystem) " &
                                "VALUES(" & GBString.VBtoSQL(GBString.ConvertFromSQL(gcolRs.rdoColumns("CompanyCode").Value)) & "," & GBString.VBtoSQL(IO.Path.GetFileNameWithoutExtension(slotFilePath)) & "," &
                                GBString.VBtoSQL(IO.Path.GetFileNameWithoutExtension(slotFilePath)) & "," & GBString.VBtoSQL(xmlContent) & ",1)"
                            gDataGVMDB.ExecuteQuery(gstrQuery)
                            ' Each matching row is replaced in turn; with the code and company
                            ' filter this is normally a single row.
                            gcolRs.MoveNext()
                        End While
                        ' Closes the result set for this file before the next file is checked.
                        If gcolRs IsNot Nothing Then gcolRs.Close()
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renames ActionId attributes in the XML of every ActionPad row, across all companies, using
    ''' the old-to-new map. A row is written back only when its XML was cleaned or at least one id
    ''' changed.
    ''' </summary>
    Private Sub UpdateActionPadActionId(actionIdsToUpdate As Dictionary(Of String, String), gDataGVMDB As GVMDB)
        Dim gstrQuery As String
        Dim gcolRs As GMDBResultSet = Nothing
        Dim gintNumberOfRecord As Integer = 0
        gstrQuery = "SELECT * FROM [ActionPad]"

        ' A failed select changes nothing. An empty table closes the result set and returns before
        ' the loop.
        If gDataGVMDB.ExecuteQueryWithResult(gstrQuery, gcolRs, gintNumberOfRecord) Then
            If gintNumberOfRecord <= 0 Then
                If gcolRs IsNot Nothing Then gcolRs.Close()
                Exit Sub
            End If
            While Not gcolRs.EOF
                Dim updated As Boolean = False
                Dim xmlContent As String = GBString.ConvertFromSQL(gcolRs.rdoColumns("XMLDescription").Value)
                ' The literal text "Empty" is left alone. Any other value not framed by angle
                ' brackets is trimmed and cut down to its outer brackets, and the row is saved
                ' even if no ActionId matches.
                If Not xmlContent.StartsWith("<") OrElse Not xmlContent.EndsWith(">") Then
                    ' Pourquoi certains sont vides ?
                    If String.Compare(xmlContent, "Empty") <> 0 Then
                        ' The xml can contain characters between " and < if the file comes from an import from 7.2.2.
                        updated = True
                        xmlContent = xmlContent.Trim()
                        Dim startIndex As Integer = xmlContent.IndexOf("<")
                        Dim endIndex As Integer = xmlContent.LastIndexOf(">")
                        ' Both bounds must be found and in order; otherwise the text stays trimmed
                        ' only. Example: "ab<x/>cd" has "<" at 2 and ">" at 5, so Substring(2, 4)
                        ' gives "<x/>".
                        If startIndex >= 0 AndAlso endIndex > startIndex Then xmlContent = xmlContent.Substring(startIndex, endIndex - startIndex + 1)
                    End If
                End If
                For Each actionIdToUpdate As String In actionIdsToUpdate.Keys
                    ' The match includes the attribute name and both quotes. So
                    ' ActionId="ModifyConfigurations" is renamed, but a longer id that only starts
                    ' with it is not.
                    Dim strToReplace As String = "ActionId=""" + actionIdToUpdate + """"
                    If xmlContent.Contains(strToReplace) Then
                        xmlContent = xmlContent.Replace(strToReplace, "ActionId=""" + actionIdsToUpdate(actionIdToUpdate) + """")
                        updated = True
                    End If
                Next
                ' The row is updated by its CompanyCode and Code, read from the current result
                ' row.
                If updated Then
                    ' Update the actionpad xml
                    gstrQuery = "UPDATE [ActionPad] SET [XMLDescription]" & GBString.VBtoSQLEgal(xmlContent) & " WHERE [CompanyCode]" &
                    GBString.VBtoSQLEgal(GBString.ConvertFromSQL(gcolRs.rdoColumns("CompanyCode").Value)) & " AND [Code]" &
                    GBString.VBtoSQLEgal(GBString.ConvertFromSQL(gcolRs.rdoColumns("Code").Value))
                    gDataGVMDB.ExecuteQuery(gstrQuery)
                End If
                ' Moves to the next pad; the loop ends when EOF is reached.
                gcolRs.MoveNext()
            End While
            If gcolRs IsNot Nothing Then gcolRs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites key references in every ActionPad's XML. A referenceids entry whose Value is a
    ''' Windows Forms Keys name becomes the "U+hex;label" form built by GetHexaString, where the
    ''' label comes from the map below. It uses the same cleaning and write-back rules as the
    ''' ActionId pass.
    ''' </summary>
    Private Sub UpdateActionPadKeyboardKeys(gDataGVMDB As GVMDB)
        Dim gstrQuery As String
        Dim gcolRs As GMDBResultSet = Nothing
        Dim gintNumberOfRecord As Integer = 0
        gstrQuery = "SELECT * FROM [ActionPad]"
        ' As in the ActionId pass, a failed select does nothing and an empty table returns early.
        If gDataGVMDB.ExecuteQueryWithResult(gstrQuery, gcolRs, gintNumberOfRecord) Then
            If gintNumberOfRecord <= 0 Then
                If gcolRs IsNot Nothing Then gcolRs.Close()
                Exit Sub
            End If
            ' Keys are Keys.ToString() strings and values are the characters or names they stand
            ' for. Keys is a flags enum, so combined values use its flags string form, and a
            ' stored Value matches only if it was written in exactly that form. Dictionary.Add
            ' throws on a duplicate key, so every entry must produce a distinct string.
            Dim keysToReplace As New Dictionary(Of String, String)()
            ' Number-pad keys map to the plain digits.
            keysToReplace.Add(Keys.NumPad0.ToString(), "0")
            keysToReplace.Add(Keys.NumPad1.ToString(), "1")
            keysToReplace.Add(Keys.NumPad2.ToString(), "2")
            keysToReplace.Add(Keys.NumPad3.ToString(), "3")
            keysToReplace.Add(Keys.NumPad4.ToString(), "4")
            keysToReplace.Add(Keys.NumPad5.ToString(), "5")
            keysToReplace.Add(Keys.NumPad6.ToString(), "6")
            keysToReplace.Add(Keys.NumPad7.ToString(), "7")
            keysToReplace.Add(Keys.NumPad8.ToString(), "8")
            keysToReplace.Add(Keys.NumPad9.ToString(), "9")
            keysToReplace.Add(Keys.Delete.ToString(), "Delete")
            keysToReplace.Add(Keys.Decimal.ToString(), "Decimal")
            keysToReplace.Add(Keys.Subtract.ToString(), "-")
            ' Letter keys map to lower-case letters.
            keysToReplace.Add(Keys.A.ToString(), "a")
            keysToReplace.Add(Keys.B.ToString(), "b")
            keysToReplace.Add(Keys.C.ToString(), "c")
            keysToReplace.Add(Keys.D.ToString(), "d")
            keysToReplace.Add(Keys.E.ToString(), "e")
            keysToReplace.Add(Keys.F.ToString(), "f")
            keysToReplace.Add(Keys.G.ToString(), "g")
            keysToReplace.Add(Keys.H.ToString(), "h")
            keysToReplace.Add(Keys.I.ToString(), "i")
            keysToReplace.Add(Keys.J.ToString(), "j")
            keysToReplace.Add(Keys.K.ToString(), "k")
            keysToReplace.Add(Keys.L.ToString(), "l")
            keysToReplace.Add(Keys.M.ToString(), "m")
            keysToReplace.Add(Keys.N.ToString(), "n")
            keysToReplace.Add(Keys.O.ToString(), "o")
            keysToReplace.Add(Keys.P.ToString(), "p")
            keysToReplace.Add(Keys.Q.ToString(), "q")
            keysToReplace.Add(Keys.R.ToString(), "r")
            keysToReplace.Add(Keys.S.ToString(), "s")
            keysToReplace.Add(Keys.T.ToString(), "t")
            keysToReplace.Add(Keys.U.ToString(), "u")
            keysToReplace.Add(Keys.V.ToString(), "v")
            keysToReplace.Add(Keys.W.ToString(), "w")
            keysToReplace.Add(Keys.X.ToString(), "x")
            keysToReplace.Add(Keys.Y.ToString(), "y")
            keysToReplace.Add(Keys.Z.ToString(), "z")
            ' Combinations with modifiers map to symbols, so their exact ToString text is what
            ' gets matched.
            keysToReplace.Add((Keys.E Or Keys.Control Or Keys.Shift).ToString(), "€")
            keysToReplace.Add((Keys.A Or Keys.Control Or Keys.Shift).ToString(), "@")
            keysToReplace.Add(Keys.Clear.ToString(), "Clear")
            keysToReplace.Add(Keys.Space.ToString(), " ")
            keysToReplace.Add(Keys.Capital.ToString(), "CapsLock")
            keysToReplace.Add(Keys.Add.ToString(), "+")
            keysToReplace.Add(Keys.Multiply.ToString(), "*")
            keysToReplace.Add(Keys.Divide.ToString(), "/")
            keysToReplace.Add(Keys.OemBackslash.ToString(), "<")
            keysToReplace.Add((Keys.OemBackslash Or Keys.Shift).ToString(), ">")
            keysToReplace.Add((Keys.OemPeriod Or Keys.Shift).ToString(), ".")
            keysToReplace.Add((Keys.OemComma Or Keys.Shift).ToString(), "?")
            keysToReplace.Add(Keys.Oem8.ToString(), "!")
            keysToReplace.Add(Keys.D8.ToString(), "_")
            keysToReplace.Add((Keys.D3 Or Keys.Shift Or Keys.Control).ToString(), "#")
            keysToReplace.Add(Keys.D5.ToString(), "(")
            keysToReplace.Add(Keys.OemOpenBrackets.ToString(), ")")
            keysToReplace.Add((Keys.D5 Or Keys.Shift Or Keys.Control).ToString(), "[")
            keysToReplace.Add((Keys.OemOpenBrackets Or Keys.Shift Or Keys.Control).ToString(), "]")
            keysToReplace.Add((Keys.F12 Or Keys.Alt).ToString(), "{")
            keysToReplace.Add((Keys.F14 Or Keys.Alt).ToString(), "}")
            keysToReplace.Add((Keys.D8 Or Keys.Shift Or Keys.Control).ToString(), "\")
            keysToReplace.Add(Keys.Oemplus.ToString(), "=")
            keysToReplace.Add((Keys.D6 Or Keys.Shift Or Keys.Control).ToString(), "|")
            keysToReplace.Add(Keys.OemSemicolon.ToString(), "$")
            keysToReplace.Add((Keys.Oemtilde Or Keys.Shift Or Keys.Control).ToString(), "%")
            keysToReplace.Add(Keys.OemQuestion.ToString(), ":")
            keysToReplace.Add(Keys.OemPeriod.ToString(), ";")
            keysToReplace.Add(Keys.D1.ToString(), "&")
            keysToReplace.Add(Keys.D4.ToString(), "'")
            keysToReplace.Add(Keys.D3.ToString(), """")
            keysToReplace.Add(Keys.OemCloseBrackets.ToString(), "â")
            keysToReplace.Add((Keys.R Or Keys.F17 Or Keys.Alt).ToString(), "ê")
            keysToReplace.Add((Keys.W Or Keys.F17 Or Keys.Alt).ToString(), "î")
            keysToReplace.Add((Keys.OemBackslash Or Keys.Alt).ToString(), "ô")
            keysToReplace.Add((Keys.Multiply Or Keys.F17 Or Keys.Alt).ToString(), "û")
            keysToReplace.Add((Keys.X Or Keys.F17 Or Keys.Alt).ToString(), "ï")
            ' Digit-row keys without modifiers map to accented letters or punctuation, as listed.
            keysToReplace.Add(Keys.D0.ToString(), "à")
            keysToReplace.Add(Keys.D7.ToString(), "è")
            keysToReplace.Add(Keys.Oemtilde.ToString(), "ù")
            keysToReplace.Add(Keys.D2.ToString(), "é")
            keysToReplace.Add(Keys.D9.ToString(), "ç")
            While Not gcolRs.EOF
                Dim updated As Boolean = False
                Dim xmlContent As String = GBString.ConvertFromSQL(gcolRs.rdoColumns("XMLDescription").Value)
                ' Text that does not start with "<" and end with ">" is trimmed and cut to run
                ' from the first "<" to the last ">". For example, ` x<Pad/>y` becomes
                ' `<Pad/>`. Text without a "<" followed by a ">" is only trimmed, and the
                ' literal "Empty" is left as it is. Setting updated here saves
                ' the cleaned XML even when no key matches.
                If Not xmlContent.StartsWith("<") OrElse Not xmlContent.EndsWith(">") Then
                    ' Pourquoi certains sont vides ?
                    If String.Compare(xmlContent, "Empty") <> 0 Then
                        ' The xml can contain characters between " and < if the file comes from an import from 7.2.2.
                        updated = True
                        xmlContent = xmlContent.Trim()
                        Dim startIndex As Integer = xmlContent.IndexOf("<")
                        Dim endIndex As Integer = xmlContent.LastIndexOf(">")
                        If startIndex >= 0 AndAlso endIndex > startIndex Then xmlContent = xmlContent.Substring(startIndex, endIndex - startIndex + 1)
                    End If
                End If
                ' Every map entry is tried on each row, so one pad can have several references
                ' rewritten.
                For Each kToReplace As String In keysToReplace.Keys
                    ' The match is the whole self-closing element with a single space before "/>".
                    ' An element written with other spacing or attribute order is not changed.
                    Dim strToReplace As String = "<StringDictionaryEntry Key=""referenceids"" Value=""" + kToReplace + """ />"
                    If xmlContent.Contains(strToReplace) Then
                        ' Example: Value="NumPad1" maps to "1". AscW("1") is 49, or 31 in hex, so
                        ' the element becomes Value="U+0031;1".
                        xmlContent = xmlContent.Replace(strToReplace, "<StringDictionaryEntry Key=""referenceids"" Value=""" +
                                                        GetHexaString(keysToReplace(kToReplace)) + """ />")
                        updated = True
                    End If
                Next
                ' Write-back uses the same CompanyCode and Code key as the ActionId pass.
                If updated Then
                    ' Update the actionpad xml
                    gstrQuery = "UPDATE [ActionPad] SET [XMLDescription]" & GBString.VBtoSQLEgal(xmlContent) & " WHERE [CompanyCode]" &
                    GBString.VBtoSQLEgal(GBString.ConvertFromSQL(gcolRs.rdoColumns("CompanyCode").Value)) & " AND [Code]" &
                    GBString.VBtoSQLEgal(GBString.ConvertFromSQL(gcolRs.rdoColumns("Code").Value))
                    gDataGVMDB.ExecuteQuery(gstrQuery)
                End If
                gcolRs.MoveNext()
            End While
            If gcolRs IsNot Nothing Then gcolRs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds "U+" plus the character's UTF-16 code as four upper-case hex digits, then ";" and a
    ''' label. Named keys get fixed code points and their name as the label. Example: "é" has code
    ''' 233, or E9 in hex, so the result is "U+00E9;é", and "Decimal" gives "U+002E;Decimal".
    ''' </summary>
    Private Function GetHexaString(c As String) As String
        Dim separator As String = ";"
        Select Case c
            Case "Delete"
                Return "U+007F" & separator & "Delete"
            Case "Clear"
                Return "U+239A" & separator & "Clear"
            Case "Space"
                ' AscW(" ") is 32, so this gives "U+0020;Space".
                Return "U+" & AscW(" ").ToString("X4") & separator & "Space"
            Case "BackSpace"
                Return "U+0008" & separator & "BackSpace"
            Case "CapsLock"
                Return "U+21EA" & separator & "CapsLock"
            Case "Decimal"
                Return "U+002E" & separator & "Decimal"
            Case "{"
                Return "U+" & AscW(c).ToString("X4") & separator & "LeftCurlyBracket"
            Case "}"
                Return "U+" & AscW(c).ToString("X4") & separator & "RightCurlyBracket"
            Case "<"
                ' A raw "<" is not allowed inside an XML attribute value, so a word is used as the
                ' label.
                Return "U+" & AscW(c).ToString("X4") & separator & "LowerThan"
            Case ">"
                Return "U+" & AscW(c).ToString("X4") & separator & "GreaterThan"
            ' An ampersand or a double quote is written as its XML entity, so the attribute
            ' stays well-formed and still reads back as the character itself.
            Case "&"
                Return "U+" & AscW(c).ToString("X4") & separator & "&amp;"
            Case """"
                Return "U+" & AscW(c).ToString("X4") & separator & "&quot;"
        End Select
        ' Any other input uses its own text as the label. AscW takes only the first character, so
        ' an unlisted string of several characters is coded by its first character alone.
        Return "U+" & AscW(c).ToString("X4") & separator & c
    End Function

    ''' <summary>
    ''' Adds the BadgeHisto.UnpaidCard column to the GGClientLocal and GGClient databases named in
    ''' the local GGClient.ini. Each database is opened, converted and disposed in turn.
    ''' </summary>
    Private Sub UpdateGGClient()
        Dim gConfig As New GBasic.GConfig
        Dim gstrMessage As String = ""

        ' Index 0 is left unused so the array indices match the 1-to-2 loop.
        Dim gstrLocalDatabase(2) As String
        gstrLocalDatabase(1) = "GGClientLocal"
        gstrLocalDatabase(2) = "GGClient"

        gConfig.Init(GLocalPath & "\LocalIni\GGClient.ini")

        ' GGClientLocal/GGClient
        For i As Short = 1 To 2
            Dim gblnReturnCode As Boolean
            Dim gvmdbGVMDB As New GVMDB

            ' récupère GGClientLocal.
            gblnReturnCode = gConfig.ReadString("LocalDatabase", gstrLocalDatabase(i), "", gstrMessage)
            If gblnReturnCode Then gblnReturnCode = gvmdbGVMDB.Init(gstrMessage)

            ' If the first database cannot be opened, the loop ends and the second one is not
            ' tried either.
            If Not gblnReturnCode Then Exit For

            ' Start GGClientLocal Modifications

            ' Conversion GGCL only
            If gvmdbGVMDB.IsUpdatable(VERSION) Then
                ' The default is False, converted into the SQL literal for this database's base
                ' type, so existing rows get a value for the not-null column.
                gblnReturnCode = gvmdbGVMDB.AddColumn("BadgeHisto", "UnpaidCard", "bit not null",
                                       (New GBasic.GBBoolean(False)).VBtoSQL(gvmdbGVMDB.BaseType))

                ' The version is set whatever AddColumn returned.
                gblnReturnCode = gvmdbGVMDB.SetVersionNumber(VERSION)
            End If

            ' End GGClientLocal Modifications

            gvmdbGVMDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Adds two integer offset columns, defaulting to 0, to GGExport's Batch table, then moves two
    ''' old DefaultStartDate and DefaultEndDate codes to new codes with an offset of 1. This part is
    ''' not gated by a version check.
    ''' </summary>
    Private Sub UpdateGGExport()
        Dim gblnReturnCode As Boolean
        Dim gConfig As New GBasic.GConfig
        Dim gstrMessage As String = ""
        Dim gvmdbGVMDB As New GVMDB

        gConfig.Init(GPath & "\Ini\GGExport.ini")

        gblnReturnCode = gConfig.ReadString("Database", "GGExport", "", gstrMessage)
        If gblnReturnCode Then gblnReturnCode = gvmdbGVMDB.Init(gstrMessage)

        If Not gblnReturnCode Then Exit Sub

        ' The check below depends only on the DefaultEndDateOffset add, because its result
        ' overwrites the first one.
        gblnReturnCode = gvmdbGVMDB.AddColumn("Batch", "DefaultStartDateOffset", "int not null", "0")
        gblnReturnCode = gvmdbGVMDB.AddColumn("Batch", "DefaultEndDateOffset", "int not null", "0")
        If gblnReturnCode Then
            ' Match the current values to the datepickerpoints of a year (1-to-1-previous to 3-to1-previous)
            ' if a project uses values -1 or -2 for defaultstartdate as a specific choice, we will notice we broke it as well as the truncdate migration
            ' as the value -1, -2 are unlikely to be used by a project we apply a duplicated version of the dateconvertion

            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE Batch SET DefaultStartDate=27, DefaultStartDateOffset=1 WHERE DefaultStartDate=4")
            ' Start and end are converted separately. Example: a row with start 4 and end 3 ends
            ' with start 27, end 26 and both offsets 1. The new codes are neither 4 nor 3, so the
            ' later statements cannot match rows already converted.
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE Batch SET DefaultEndDate=27, DefaultEndDateOffset=1 WHERE DefaultEndDate=4")

            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE Batch SET DefaultStartDate=26, DefaultStartDateOffset=1 WHERE DefaultStartDate=3")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE Batch SET DefaultEndDate=26, DefaultEndDateOffset=1 WHERE DefaultEndDate=3")
        End If
        gvmdbGVMDB.Dispose()
        Return
    End Sub

    ''' <summary>
    ''' Converts GDTA in one connection: removes old GIEI files, adds SaleTimeLimit, creates
    ''' Counter, HS2Config, 370Config and 370WebCashDesk, and moves Config and ACWebCashDesk data
    ''' into them. It then turns the InternalRef keys of PublishedTicket, PublishedProperty and
    ''' Address into GUID strings and adds columns to PartnerContract and OrderItem. Statement
    ''' results are overwritten, not checked, so later steps run even when earlier ones fail.
    ''' </summary>
    Private Sub UpdateGDTA()
        Dim gConfig As New GBasic.GConfig
        Dim gstrMessage As String
        Dim gintLastProgression As Integer
        Dim gblnReturnCode, gblnReturnCode2 As Boolean
        Dim gintNumberOfRecord As Integer
        Dim gstrQuery As String
        Dim gcolRs As GMDBResultSet
        Dim gvmdbGVMDB As New GVMDB

        gstrMessage = ""
        gcolRs = Nothing
        gintLastProgression = 0
        Try
            ' File.Delete does not throw for a missing file, but it does for a missing folder or
            ' denied access. All three deletes share one Try, so an exception on one skips those
            ' after it.
            IO.File.Delete(GPath & "\INI\GIEI.ini")
            IO.File.Delete(GPath & "\INI\GIEISale.ini")
            IO.File.Delete(GPath & "\DB\GIEI.mdb")
        Catch ex As Exception

        End Try

        gConfig.Init(GPath & "\INI\GDTA.ini")

        ' If the key is missing, "GDTA" is used as the connection value.
        gblnReturnCode = gConfig.ReadString("Database", "GDTA", "GDTA", gstrMessage)
        If gblnReturnCode Then gblnReturnCode = gvmdbGVMDB.Init(gstrMessage)

        If Not gblnReturnCode Then Exit Sub

        If gvmdbGVMDB.IsUpdatable(VERSION) Then

            Dim gConfigIniSale As New GBasic.GConfig
            Dim gValue As New GBDate
            Dim gstrResultValue As String = ""
            ' SaleTimeLimit defaults to a null date unless TimeForSale parses.
            gValue.SetDateTimeNull()
            gConfigIniSale.Init(GPath & "\INI\GDTASale.ini")
            gblnReturnCode = gConfigIniSale.ReadString("Parameter", "TimeForSale", "", gstrResultValue)
            ' Only a value that contains ":" is parsed.
            If gblnReturnCode Then gblnReturnCode = (InStr(gstrResultValue, ":") > 0)
            If gblnReturnCode Then
                Dim tabTime() As String = gstrResultValue.Split(":"c)
                Try
                    ' Example: "18:30" gives today at 18:30:00. Extra parts such as seconds are
                    ' ignored. Non-numeric text or an out-of-range hour like "25:00" throws, and
                    ' the exception is caught, so the null date is kept.
                    gValue.Value = New DateTime(Today.Year, Today.Month, Today.Day, CType(tabTime(0), Integer), CType(tabTime(1), Integer), 0)
                Catch ex As Exception
                End Try
            End If

            ' The parsed or null date, converted for the base type, fills the new not-null column
            ' in existing rows.
            gblnReturnCode = gvmdbGVMDB.AddColumn("Config", "SaleTimeLimit", "datetime not null", gValue.DateTimeVBtoSQL(gvmdbGVMDB.BaseType))

            gstrQuery = "CREATE TABLE Counter ("
            gstrQuery = gstrQuery & "CKey varchar(32) not null,"
            gstrQuery = gstrQuery & "CValue int not null"
            gstrQuery = gstrQuery & ")"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            ' The primary key is added as a separate statement after the table exists.
            gstrQuery = "ALTER TABLE Counter ADD CONSTRAINT Counter_PK PRIMARY KEY(CKey)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            gstrQuery = "CREATE TABLE HS2Config ("
            gstrQuery = gstrQuery & "CompanyCode char(5) not null,"
            gstrQuery = gstrQuery & "HostName varchar(255) null,"
            gstrQuery = gstrQuery & "PortNumber int not null,"
            gstrQuery = gstrQuery & "IssuerId int not null,"
            gstrQuery = gstrQuery & "ReceiverId int not null"
            gstrQuery = gstrQuery & ")"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            ' HS2Config has one row per company and references Config, so the foreign key needs an
            ' existing Config.CompanyCode.
            gstrQuery = "ALTER TABLE HS2Config ADD CONSTRAINT [HS2Config_PK] PRIMARY KEY(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            gstrQuery = "ALTER TABLE HS2Config ADD CONSTRAINT [HS2Config1_FK] FOREIGN KEY(CompanyCode) REFERENCES Config(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            gstrQuery = "CREATE TABLE [370Config] ("
            gstrQuery = gstrQuery & "CompanyCode char(5) not null,"
            gstrQuery = gstrQuery & "Url varchar(255) null"
            gstrQuery = gstrQuery & ")"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            ' 370Config must have its primary key before 370WebCashDesk can declare a foreign key
            ' to it below.
            gstrQuery = "ALTER TABLE [370Config] ADD CONSTRAINT [370Config_PK] PRIMARY KEY(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            gstrQuery = "ALTER TABLE [370Config] ADD CONSTRAINT [370Config1_FK] FOREIGN KEY(CompanyCode) REFERENCES Config(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            gstrQuery = "CREATE TABLE [370WebCashDesk] ("
            gstrQuery = gstrQuery & "CompanyCode char(5) not null,"
            gstrQuery = gstrQuery & "ContractorID smallint not null,"
            gstrQuery = gstrQuery & "ClientID varchar(50) not null,"
            gstrQuery = gstrQuery & "UserName varchar(15) not null,"
            gstrQuery = gstrQuery & "Password varchar(15) null"
            gstrQuery = gstrQuery & ")"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            gstrQuery = "ALTER TABLE [370WebCashDesk] ADD CONSTRAINT [370WebCashDesk_PK] PRIMARY KEY(CompanyCode, ContractorID)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
            gstrQuery = "ALTER TABLE [370WebCashDesk] ADD CONSTRAINT [370WebCashDesk1_FK] FOREIGN KEY(CompanyCode) REFERENCES [370Config](CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            ' Grants select on each new table.
            gblnReturnCode = gvmdbGVMDB.GrantSelectGUserOnTable("[370WebCashDesk]")
            gblnReturnCode = gvmdbGVMDB.GrantSelectGUserOnTable("HS2Config")
            gblnReturnCode = gvmdbGVMDB.GrantSelectGUserOnTable("[370Config]")
            gblnReturnCode = gvmdbGVMDB.GrantSelectGUserOnTable("[Counter]")

            gstrQuery = "ALTER TABLE SupportedChipType ADD CONSTRAINT SupportedChipType1_FK FOREIGN KEY(CompanyCode) REFERENCES Config(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            gstrQuery = "ALTER TABLE SupportedLanguage ADD CONSTRAINT SupportedLanguage1_FK FOREIGN KEY(CompanyCode) REFERENCES Config(CompanyCode)"
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

            ' Moves WS370_URL and the old web cash desks into the new tables according to ACType.
            ' Only types 1 and 2 insert rows; 0 and any other value insert nothing.
            gstrQuery = "SELECT CompanyCode, ACType, WS370_URL FROM Config"
            gblnReturnCode = gvmdbGVMDB.ExecuteQueryWithResult(gstrQuery, gcolRs, gintNumberOfRecord)
            If gblnReturnCode Then
                While Not gcolRs.EOF
                    Dim gWS370URL = New GBString
                    gWS370URL.SQLToVB(gcolRs.rdoColumns("WS370_URL").Value)
                    Dim CompanyCode = New GBString
                    CompanyCode.SQLToVB(gcolRs.rdoColumns("CompanyCode").Value)
                    Select Case CInt(gcolRs.rdoColumns("ACType").Value)
                        Case 0 ' none
                        Case 1 ' 380
                            gstrQuery = "INSERT INTO [370Config] (CompanyCode, Url) VALUES ("
                            gstrQuery = gstrQuery & CompanyCode.VBtoSQL
                            gstrQuery = gstrQuery & "," & gWS370URL.VBtoSQL
                            gstrQuery = gstrQuery & ")"
                            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

                            Dim ACWebCashDesks As List(Of GACWebCashDesk) = New List(Of GACWebCashDesk)()
                            ' Reads from ACWebCashDesk, so this must run before that table is
                            ' dropped below. A failed read leaves the list empty and inserts no
                            ' desks.
                            GACWebCashDesk.GetAllFromCompany(CompanyCode, gvmdbGVMDB, ACWebCashDesks)
                            For Each ACWebCashDesk As GACWebCashDesk In ACWebCashDesks
                                gstrQuery = "INSERT INTO [370WebCashDesk] (CompanyCode, ContractorID, ClientID, UserName, Password) VALUES ("
                                gstrQuery = gstrQuery & CompanyCode.VBtoSQL
                                ' ACDomain is written as a bare number into ContractorID, without
                                ' quoting.
                                gstrQuery = gstrQuery & "," & CType(ACWebCashDesk.ACDomain, String)
                                gstrQuery = gstrQuery & "," & ACWebCashDesk.ACClientID.VBtoSQL
                                gstrQuery = gstrQuery & "," & ACWebCashDesk.Login.VBtoSQL
                                gstrQuery = gstrQuery & "," & ACWebCashDesk.Password.VBtoSQL
                                gstrQuery = gstrQuery & ")"
                                gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
                            Next
                        Case 2 ' 370
                            gstrQuery = "INSERT INTO [370Config] (CompanyCode, Url) VALUES ("
                            gstrQuery = gstrQuery & CompanyCode.VBtoSQL
                            ' Type 2 companies get a 370Config row with no URL, so they still have
                            ' a parent row for the foreign key.
                            gstrQuery = gstrQuery & ",NULL)"
                            gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)
                    End Select
                    gcolRs.MoveNext()
                End While

                If gcolRs IsNot Nothing Then gcolRs.Close()

                ' The old column and table are dropped only when the Config select succeeded, so
                ' data is not lost when it could not be read.
                gblnReturnCode = gvmdbGVMDB.DropColumn("Config", "WS370_URL")
                gblnReturnCode = gvmdbGVMDB.ExecuteQuery("DROP TABLE ACWebCashDesk")
            End If

            ' update Publishedticket & finalize the primary key
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE PublishedTicket DROP CONSTRAINT PublishedTicket_PK")
            ' The old value is copied to oldiref. InternalRef is then added again as varchar(36)
            ' with default "0", so every row holds "0" until the loop below assigns GUIDs. The
            ' primary key is only restored after that, because duplicate "0" values within a
            ' company would break it.
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedTicket", "oldiref", "float null")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedTicket SET oldiref=InternalRef")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedTicket", "InternalRef")
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedTicket", "InternalRef", "varchar(36) not null", "0")

            ' update PublishedProperty & finalize the primary key
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE PublishedProperty DROP CONSTRAINT PublishedProperty_PK")
            ' PKey and PValue are widened from 32 to 64 characters by copying them to temporary
            ' columns, adding them again and copying the values back.
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "oldpkey", "varchar(32) null")
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "oldpvalue", "varchar(32) null")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedProperty SET oldpkey=PKey")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedProperty SET oldpvalue=PValue")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "PKey")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "PValue")
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "PKey", "varchar(64) not null", "0")
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "PValue", "varchar(64) not null", "0")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedProperty SET PKey=oldpkey")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedProperty SET PValue=oldpvalue")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "oldpkey")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "oldpvalue")

            ' The ticket reference in PublishedProperty gets the same oldiref treatment, so
            ' properties can be matched to their tickets by the old value.
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "oldiref", "float null")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("UPDATE PublishedProperty SET oldiref=PublishedTicket_InternalRef")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "PublishedTicket_InternalRef")
            gblnReturnCode = gvmdbGVMDB.AddColumn("PublishedProperty", "PublishedTicket_InternalRef", "varchar(36) not null", "0")

            ' For each old ticket, one new GUID is written to the ticket and to its properties,
            ' matched by oldiref and company. This keeps each property linked to its ticket. The
            ' default Guid.ToString() form has 36 characters, which fills varchar(36) exactly.
            gblnReturnCode2 = gvmdbGVMDB.ExecuteQueryWithResult("SELECT CompanyCode, oldiref FROM PublishedTicket",
                                                                gcolRs, gintNumberOfRecord)
            If gblnReturnCode2 Then
                ' mise à jour des clés primaires dans publishedticket
                Dim gOldIREF As New GBasic.GBString
                Dim gCompanyCode As New GBasic.GBString
                Dim gIREF As New GBasic.GBString

                Trace("UpdateGDTA: Update PublishedTickets")

                While Not gcolRs.EOF()
                    gOldIREF.SQLToVB(gcolRs.rdoColumns("oldiref").Value)
                    gCompanyCode.SQLToVB(gcolRs.rdoColumns("CompanyCode").Value)

                    gIREF.Value = System.Guid.NewGuid().ToString()

                    ' update PublishedTicket table
                    gstrQuery = "UPDATE PublishedTicket SET InternalRef=" & gIREF.VBtoSQL
                    gstrQuery = gstrQuery & " WHERE oldiref" & gOldIREF.VBtoSQLEgal
                    gstrQuery = gstrQuery & " AND CompanyCode" & gCompanyCode.VBtoSQLEgal
                    gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

                    ' update PublishedProperty table
                    gstrQuery = "UPDATE PublishedProperty SET PublishedTicket_InternalRef=" & gIREF.VBtoSQL
                    gstrQuery = gstrQuery & " WHERE oldiref" & gOldIREF.VBtoSQLEgal
                    gstrQuery = gstrQuery & " AND PublishedTicket_CompanyCode" & gCompanyCode.VBtoSQLEgal
                    gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

                    gintLastProgression += 1

                    ' Progress is shown every 100 rows. Example: at row 200 of 1000, 200 * 100 /
                    ' 1000 is 20, shown as "20.0%".
                    If gintLastProgression Mod 100 = 0 Then
                        TraceWithoutLog(String.Format("UpdateGDTA (PublishedTicket): {0}%", ((gintLastProgression * 100 / gintNumberOfRecord).ToString("0.0"))))
                    End If

                    gcolRs.MoveNext()
                End While

                If gcolRs IsNot Nothing Then gcolRs.Close()
            End If

            ' Temporary columns are dropped, then the keys are rebuilt. PublishedTicket's key must
            ' exist before PublishedProperty's foreign key can reference it.
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedTicket", "oldiref")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE PublishedTicket ADD CONSTRAINT PublishedTicket_PK PRIMARY KEY (CompanyCode, InternalRef)")
            gblnReturnCode = gvmdbGVMDB.DropColumn("PublishedProperty", "oldiref")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE PublishedProperty ADD CONSTRAINT PublishedProperty_PK PRIMARY KEY (PublishedTicket_CompanyCode, PublishedTicket_InternalRef, PKey)")
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE PublishedProperty ADD CONSTRAINT PublishedProperty1_FK FOREIGN KEY(PublishedTicket_CompanyCode, PublishedTicket_InternalRef) REFERENCES PublishedTicket(CompanyCode, InternalRef)")

            ' update Address & finalize the primary key
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE Address DROP CONSTRAINT Address_PK")
            ' Same approach as tickets: the new column starts at "0" for every row, and the loop
            ' below assigns a GUID to each row before the key is restored.
            gblnReturnCode = gvmdbGVMDB.AddColumn("Address", "InternalRef", "varchar(36) not null", "0")

            gstrQuery = "SELECT Contact_CompanyCode, Contact_ContactID, Position FROM Address"
            gblnReturnCode2 = gvmdbGVMDB.ExecuteQueryWithResult(gstrQuery, gcolRs, gintNumberOfRecord)
            If gblnReturnCode2 Then
                ' mise à jour des clés primaires dans Address
                Dim gContactID As New GBasic.GBString
                Dim gCompanyCode As New GBasic.GBString
                Dim gPosition As Integer

                Trace("UpdateGDTA: Update Addresses")

                ' The counter is reset so the Address percentages start from zero.
                gintLastProgression = 0
                While Not gcolRs.EOF()
                    gContactID.SQLToVB(gcolRs.rdoColumns("Contact_ContactID").Value)
                    gCompanyCode.SQLToVB(gcolRs.rdoColumns("Contact_CompanyCode").Value)
                    gPosition = CInt(gcolRs.rdoColumns("Position").Value)
                    ' Each address row, identified by company, contact and Position, gets its own
                    ' GUID.
                    gstrQuery = "UPDATE Address SET InternalRef=" & GBString.VBtoSQL(System.Guid.NewGuid().ToString())
                    gstrQuery = gstrQuery & " WHERE Contact_CompanyCode" & gCompanyCode.VBtoSQLEgal
                    gstrQuery = gstrQuery & " AND Contact_ContactID" & gContactID.VBtoSQLEgal
                    gstrQuery = gstrQuery & " AND Position=" & gPosition
                    gblnReturnCode = gvmdbGVMDB.ExecuteQuery(gstrQuery)

                    gintLastProgression += 1

                    If gintLastProgression Mod 100 = 0 Then
                        TraceWithoutLog(String.Format("UpdateGDTA (Addresses): {0}%", ((gintLastProgression * 100 / gintNumberOfRecord).ToString("0.0"))))
                    End If

                    gcolRs.MoveNext()
                End While

                If gcolRs IsNot Nothing Then gcolRs.Close()
            End If

            ' InternalRef takes the place of Position in the new key, so the key no longer depends
            ' on Position.
            gblnReturnCode = gvmdbGVMDB.ExecuteQuery("ALTER TABLE Address ADD CONSTRAINT Address_PK PRIMARY KEY (Contact_CompanyCode, Contact_ContactID, InternalRef)")
            ' Existing partner contracts get DepotAllowed set to True, converted for the base
            ' type.
            gblnReturnCode = gvmdbGVMDB.AddColumn("PartnerContract", "DepotAllowed", "bit not null",
                                                  (New GBasic.GBBoolean(True)).VBtoSQL(gvmdbGVMDB.BaseType))

            gblnReturnCode = gvmdbGVMDB.AddColumn("OrderItem", "IntegrationStatus", "int not null", "0")
            gblnReturnCode = gvmdbGVMDB.AddColumn("OrderItem", "TicketNumber", "int not null", "0")

            ' Marking the version last means the gated block is skipped on a later run once the
            ' version is recorded.
            gblnReturnCode = gvmdbGVMDB.SetVersionNumber(VERSION)
        End If

        gvmdbGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Holds one row of the old ACWebCashDesk table so it can be copied into 370WebCashDesk before
    ''' that table is dropped.
    ''' </summary>
    Private Class GACWebCashDesk
        Public CompanyCode As New GBString
        Public ACDomain As Integer
        Public Login As New GBString
        Public Password As New GBString
        Public ACClientID As New GBString

        ''' <summary>
        ''' Appends every ACWebCashDesk row of one company to the caller's list without clearing it
        ''' first. Returns whether the query succeeded; on failure the list is left as it was.
        ''' </summary>
        Public Shared Function GetAllFromCompany(CompanyCode As GBString, mdb As GVMDB,
        ByRef ACWebCashDesks As List(Of GACWebCashDesk)) As Boolean
            Dim gcolResultSet As GMDBResultSet = Nothing
            Dim gintNumberOfRecord As Integer
            Dim gblnReturnCode As Boolean
            Dim gstrQuery As String

            gstrQuery = "SELECT CompanyCode,ACDomain,ACClientID,Login,Password"
            gstrQuery = gstrQuery & " FROM ACWebCashDesk"
            gstrQuery = gstrQuery & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
            gblnReturnCode = mdb.ExecuteQueryWithResult(gstrQuery, gcolResultSet, gintNumberOfRecord)
            If gblnReturnCode Then
                While Not gcolResultSet.EOF
                    Dim ACWebCashDesk As GACWebCashDesk
                    ACWebCashDesk = New GACWebCashDesk
                    InitWithResult(gcolResultSet, ACWebCashDesk)
                    ACWebCashDesks.Add(ACWebCashDesk)
                    gcolResultSet.MoveNext()
                End While
            End If
            If gcolResultSet IsNot Nothing Then gcolResultSet.Close()
            Return (gblnReturnCode)
        End Function

        ''' <summary>
        ''' Copies the current result row into the given object. ACDomain is assigned straight from
        ''' the column value, which relies on VB's implicit conversion to Integer.
        ''' </summary>
        Private Shared Sub InitWithResult(result As GMDBResultSet, ByRef ACWebCashDesk As GACWebCashDesk)
            ' Clé primaire
            ACWebCashDesk.CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
            ACWebCashDesk.ACDomain = result.rdoColumns("ACDomain").Value
            ACWebCashDesk.ACClientID.SQLToVB(result.rdoColumns("ACClientID").Value)
            ACWebCashDesk.Login.SQLToVB(result.rdoColumns("Login").Value)
            ACWebCashDesk.Password.SQLToVB(result.rdoColumns("Password").Value)
        End Sub

    End Class

End Module
