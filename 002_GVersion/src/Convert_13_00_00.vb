' Brings several databases up to level 13.0.0. Conversion_13_00_00 is the only public entry point.
' It calls the private updaters in a fixed order: service registration, GData (which includes
' rewriting the action pad XML), GSDControl, GDTA, GInvoicing and GLoyaltyMiles. Each updater
' except GInvoicing reads its database name from an INI file under GPath, opens a GVMDB, applies
' table and column changes, and disposes it; GInvoicing gets its databases from
' GetGInvoicingDatabases. Only the GInvoicing and GDTA updaters check IsUpdatable(VERSION) and
' stamp the version; the others apply their statements every time they run.
Imports GBasic

Module Convert_13_00_00

    ''' <summary>
    ''' The level checked by IsUpdatable and written by SetVersionNumber in the GInvoicing and GDTA
    ''' updaters.
    ''' </summary>
    Private Const VERSION As String = "13.0.0"

    ''' <summary>
    ''' The updaters are Subs that return no status, so a failure inside one never stops the ones
    ''' called after it.
    ''' </summary>
    Public Sub Conversion_13_00_00()

        Trace("AddNewServices")
        AddNewServices()
        Trace("UpdateGData")
        UpdateGData()
        Trace("Update GSDControl")
        UpdateGSDControl()
        Trace("Update GDTA")
        UpdateGDTA()
        Trace("Update GInvoicing")
        UpdateGInvoicing()
        Trace("UpdateGLoyaltyMiles")
        UpdateGLoyaltyMiles()

    End Sub

    ''' <summary>
    ''' Registers two services with AddNewServiceCompanyAndUser. Apart from name and numbers, the
    ''' calls differ only in the EAddNewService option: EANSNone for the first and EANSUserDefault
    ''' for the second.
    ''' </summary>
    Private Sub AddNewServices()

        AddNewServiceCompanyAndUser("SCDOcc", "00200000000000000000000000008000", 275, GDeclaration.ECashDeskType.CDTLevel1R1, True, GDeclaration.EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SFDunningLetter", "04000000000000000000000000400000", 276, GDeclaration.ECashDeskType.CDTLevel1R1, True, GDeclaration.EAddNewService.EANSUserDefault, "")

    End Sub

    ''' <summary>
    ''' The database name comes from the GData key of the [Database] section, with an empty default.
    ''' If reading it or opening the database fails, nothing else runs. There is no version check,
    ''' so every statement is issued on each run.
    ''' </summary>
    Private Sub UpdateGData()
        Dim bRes As Boolean
        Dim oConfig As New GConfig
        Dim DBName As String = ""
        Dim gData As New GVMDB

        oConfig.Init(GPath & "\Ini\GData.ini")

        bRes = oConfig.ReadString("Database", "GData", "", DBName)

        If bRes Then
            bRes = gData.Init(DBName)
        End If

        If bRes Then

            bRes = gData.AddColumn("PriceGroupTicketMoreInfo", "ApplyForAll", "bit not null", "1")

            'CF and GSD Dunning Letter
            bRes = gData.AddColumn("ContractCustomer", "DunningDate_CompanyCode", "Char(5) null", Nothing)
            ' bRes is overwritten here, so only the result of the DunningDate_Code column decides
            ' whether the copy below runs; the result of the DunningDate_CompanyCode call is lost.
            bRes = gData.AddColumn("ContractCustomer", "DunningDate_Code", "char (5) null", Nothing)
            ' Gives every contract customer's new dunning date columns the same company code and
            ' code as its payment date columns.
            If bRes Then bRes = gData.ExecuteQuery("UPDATE ContractCustomer SET DunningDate_CompanyCode=DateOfPayment_CompanyCode, DunningDate_Code= DateOfPayment")

            ' Runs on the already open GData connection, before that connection is disposed below.
            UpdateActionPads(gData)

            gData.Dispose()
            gData = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles every invoicing database returned by GetGInvoicingDatabases(True). Each one is
    ''' disposed whether or not it needed the update. The three Letter tables get their keys only
    ''' when CreateTable returns True, but the Config column and the version stamp happen
    ''' regardless.
    ''' </summary>
    Private Sub UpdateGInvoicing()
        For Each GInvoicingDatabase As GVMDB In GetGInvoicingDatabases(True)
            If GInvoicingDatabase.IsUpdatable(VERSION) Then

                Dim sSql As String = "CREATE TABLE Letter (InternalRef float not null, B2BCompanyCode char(5) not null, B2BCode char(5) not null,"
                sSql += "B2BNationality char(5) null,B2BName Varchar(64) not null,B2BContactName Varchar(32) null,B2BContactSurname Varchar(32) null,"
                sSql += "B2BAddress1 Varchar(50) null,B2BAddress2 Varchar(50) null,B2BAddress3 Varchar(50) null,B2BZipCode Varchar(10) null,B2BTown Varchar(32) null,"
                sSql += "B2BCountry Varchar(32) null,B2BMail Varchar(50) null,B2BDefaultPayment Char(5) null,B2BPaymentExp Char(5) null,B2BPaymentExpCalc Char(5) null,"
                sSql += "B2BDebit float not null,B2BCredit float not null,B2BBalance float not null,LetterLevel int not null,InsertDate datetime not null,"
                sSql += "LetterPrinted bit not null,LetterDate datetime not null)"
                If GInvoicingDatabase.CreateTable(sSql) Then
                    ' One letter row per InternalRef.
                    GInvoicingDatabase.ExecuteQuery("ALTER TABLE Letter ADD CONSTRAINT Letter_PK PRIMARY KEY (InternalRef)")
                End If

                sSql = "CREATE TABLE LetterDetail (LetterInternalRef float not null,ItemCode char(32) not null,ItemDate datetime not null,"
                sSql += " ItemAmount float not null, ItemType int not null)"
                If GInvoicingDatabase.CreateTable(sSql) Then
                    ' The key is composite: one detail row per item code within a letter.
                    GInvoicingDatabase.ExecuteQuery("ALTER TABLE LetterDetail  ADD CONSTRAINT LetterDetail_PK PRIMARY KEY (LetterInternalRef,ItemCode)")
                    ' References Letter(InternalRef), so Letter has to be created first, as it is
                    ' above.
                    GInvoicingDatabase.ExecuteQuery("ALTER TABLE LetterDetail  ADD CONSTRAINT LetterDetail_FK FOREIGN KEY (LetterInternalRef) REFERENCES Letter(InternalRef)")
                End If

                ' One template path per combination of letter level and nationality.
                If GInvoicingDatabase.CreateTable("CREATE TABLE LetterConfig (LetterLevel int not null,Nationality char(5) not null,TemplatePath Varchar(128) null)") Then
                    GInvoicingDatabase.ExecuteQuery("ALTER TABLE LetterConfig  ADD CONSTRAINT LetterConfig_PK PRIMARY KEY (LetterLevel,Nationality)")
                End If

                GInvoicingDatabase.AddColumn("Config", "DunningPrinter", "varchar(128) null", Nothing)

                ' Stamped even if some CreateTable calls above returned False.
                GInvoicingDatabase.SetVersionNumber(VERSION)
            End If
            GInvoicingDatabase.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' The name is read from GSDControl.ini with an empty default. The updater has no version
    ''' check; the database is disposed only when Init succeeded.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim oConfig As New GConfig
        Dim DBName As String = ""
        Dim gData As New GVMDB
        Dim sSql As String

        oConfig.Init(GPath & "\Ini\GSDControl.ini")
        If (oConfig.ReadString("Database", "GSDControl", "", DBName)) Then

            If gData.Init(DBName) Then
                ' OCC
                If gData.CreateTable("CREATE TABLE OccKey(" & _
                     vbTab & "RegionId INT NOT NULL," & _
                     vbTab & "WorkstationId INT NOT NULL," & _
                     vbTab & "KeyType SMALLINT NOT NULL," & _
                     vbTab & "Version INT NOT NULL," & _
                     vbTab & "PKey LONGTEXT," & _
                     vbTab & "ValidFrom DATETIME NULL" & _
                    ")") Then

                    ' A key can have several versions per region, workstation and key type; the
                    ' four columns together identify one row.
                    sSql = "ALTER TABLE OccKey ADD CONSTRAINT OccKey_PK PRIMARY KEY (RegionId,WorkstationId,KeyType,Version)"
                    gData.ExecuteQuery(sSql)
                    ' The grant follows only a successful create, in the same branch as the key.
                    gData.GrantSelectGUserOnTable("OccKey")
                End If

                ' Maps a company and cash desk code pair to a workstation.
                If gData.CreateTable("CREATE TABLE OccCashDesk(" & _
                     vbTab & "G7CompanyCode CHAR(5) NOT NULL," & _
                     vbTab & "G7CashDeskCode CHAR(5) NOT NULL," & _
                     vbTab & "WorkstationId INT NOT NULL" & _
                     ")") Then

                    gData.ExecuteQuery("ALTER TABLE OccCashDesk ADD CONSTRAINT OccCashDesk_PK PRIMARY KEY (G7CompanyCode,G7CashDeskCode)")
                    ' Makes each WorkstationId appear at most once, so a workstation belongs to at
                    ' most one cash desk.
                    gData.ExecuteQuery("ALTER TABLE OccCashDesk ADD CONSTRAINT OccCashDesk_UK UNIQUE ( WorkstationId)")
                    gData.GrantSelectGUserOnTable("OccCashDesk")
                End If

                ' The results of these AddColumn calls are ignored, so each call is attempted
                ' regardless of the previous one.
                gData.AddColumn("ACSkiDomain", "RegionId", "int null", Nothing)
                gData.AddColumn("ACSkiDomain", "UsageDomain", "smallint null", Nothing)
                gData.AddColumn("ACSkiCustomerType", "UserType", "smallint null", Nothing)
                gData.AddColumn("ACSkiTicket", "TicketId", "int null", Nothing)
                gData.AddColumn("ACSkiTicket", "DepotTicketId", "int null", Nothing)
                gData.AddColumn("ACSkiTicket", "RestrictionId", "int null", Nothing)
                gData.AddColumn("Config", "RegionId", "int not null", "0")
                gData.AddColumn("Config", "OccSeasonUnique", "int not null", "0")
                gData.AddColumn("Config", "OccSeasonAuto", "bit not null", "TRUE")

                ' The seed rows below are inserted only inside the branch taken when CreateTable
                ' returns True.
                If gData.CreateTable("CREATE TABLE SupportedChipType(" & _
                     vbTab & "CompanyCode CHAR(5) NOT NULL, " & _
                     " ChipType INT NOT NULL" & _
                    ")") Then
                    gData.ExecuteQuery("ALTER TABLE SupportedChipType ADD CONSTRAINT SupportedChipType_PK PRIMARY KEY (CompanyCode, ChipType)")
                    gData.GrantSelectGUserOnTable("SupportedChipType")

                    ' The seven chip types inserted for every company.
                    Dim oTypes As Integer() = {1, 8, 11, 25, 26, 29, 30}

                    ' One row per company and chip type: 3 company codes from GetAllCompanyCodes
                    ' give 3 × 7 = 21 INSERTs. The company code passes through VBtoSQL before
                    ' being put into the SQL text.
                    For Each sCode As String In GetAllCompanyCodes()
                        For Each ChipType As Integer In oTypes
                            gData.ExecuteQuery("INSERT INTO SupportedChipType (CompanyCode, ChipType) VALUES(" & VBtoSQL(sCode) & "," & ChipType.ToString() & ")")
                        Next
                    Next
                End If

                gData.Dispose()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the XMLDescription of every ActionPad row on the given open connection and writes
    ''' each row back keyed by CompanyCode and Code. If the SELECT fails it returns at once; with no
    ''' rows it only closes the result set.
    ''' </summary>
    Private Sub UpdateActionPads(ByVal gDataGVMDB As GVMDB)
        Dim sSql As String = "SELECT * FROM [ActionPad]"
        Dim rsDescription As GMDBResultSet = Nothing
        Dim iCount As Integer = 0
        If Not gDataGVMDB.ExecuteQueryWithResult(sSql, rsDescription, iCount) Then
            Return
        End If
        If iCount <= 0 Then
            rsDescription.Close()
            Return
        End If
        While Not rsDescription.EOF
            ' The loop writes every row back, including rows whose XML did not change.
            Dim sXML As String = ConvertFromSQL(rsDescription.rdoColumns("XMLDescription").Value)
            ' Text that is not bare XML and not "Empty" is trimmed and cut from the first '<' to
            ' the last '>'. For "ab<pad/>c", IndexOf gives 2 and LastIndexOf gives 7, so the
            ' length is 7 - 2 + 1 = 6, giving "<pad/>". Without a '<' followed later by a '>' the
            ' trimmed text stays as it is.
            If Not (sXML.StartsWith("<") AndAlso sXML.EndsWith(">")) Then
                ' String.Compare here is case-sensitive, so only the exact text "Empty" is left
                ' unnormalised.
                If String.Compare(sXML, "Empty") <> 0 Then
                    sXML = sXML.Trim()
                    If sXML.IndexOf("<") >= 0 AndAlso sXML.LastIndexOf(">") > sXML.IndexOf("<") Then sXML = sXML.Substring(sXML.IndexOf("<"), sXML.LastIndexOf(">") - sXML.IndexOf("<") + 1)
                End If
            End If
            ' Any exception while parsing or rewriting is swallowed. The in-memory changes are
            ' then lost, and the normalised text from above is what gets written back. A
            ' StringDictionaryEntry with no Key attribute, for example, ends up on this path.
            Try
                Dim oXML As New Xml.XmlDocument
                ' With no resolver, LoadXml does not fetch external resources referenced by the
                ' text.
                oXML.XmlResolver = Nothing
                oXML.LoadXml(sXML)

                ' The prefixes used in the XPath queries below must be registered here; otherwise
                ' SelectNodes would not know them.
                Dim oNSManager As New System.Xml.XmlNamespaceManager(oXML.NameTable)
                oNSManager.AddNamespace("system", "System.Windows.Forms")
                oNSManager.AddNamespace("torvozo", "TorvoZo.Windows.Forms")

                ' The descendant axis starts below the document element, so this returns every
                ' ActionButton at any depth but never the root itself.
                Dim nodes As Xml.XmlNodeList = oXML.DocumentElement.SelectNodes("descendant::torvozo:ActionButton", oNSManager)
                If (Not nodes Is Nothing) AndAlso (nodes.Count > 0) Then
                    For Each node As Xml.XmlNode In nodes
                        If node.Attributes("ActionId") IsNot Nothing Then
                            ' The ActionId attribute of every button is emptied, where it exists.
                            node.Attributes("ActionId").InnerText = String.Empty
                        End If
                        Dim listOfActions As Xml.XmlNodeList = node.SelectNodes("descendant::system:StringDictionaryEntry", oNSManager)
                        If (Not listOfActions Is Nothing) AndAlso (listOfActions.Count > 0) Then
                            For Each actionNode As Xml.XmlNode In listOfActions
                                ' Keys are matched by lowercase prefix, and only the first
                                ' matching branch applies. ShowReports keeps its key and only gets
                                ' the value ShiftReport. Every other branch lowercases the whole
                                ' key before replacing: "ActionId;ReadDataCarrier;X" becomes
                                ' "actionid;readandselectdatacarrier;x".
                                If actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showreports;") Then
                                    actionNode.Attributes("Value").InnerText = "ShiftReport"
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;setvaliditystartdatetotoday;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;setvaliditystartdatetotoday;", "actionid;setvaliditystartdatetospecific;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;paybypreferredpaymenttype;") Then
                                    ' Besides the key rename, the value is cleared, so the entry
                                    ' keeps no preferred payment type.
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;paybypreferredpaymenttype;", "actionid;paybycash;")
                                    actionNode.Attributes("Value").InnerText = String.Empty
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;readdatacarrier;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;readdatacarrier;", "actionid;readandselectdatacarrier;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showpaymenttypeslist;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showpaymenttypeslist;", "actionid;showpaymenttypesactionpad;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;selectcatalog;") Then
                                    ' This and the following branches retire the action by turning
                                    ' its prefix into "actionid;none;" and keeping the rest of the
                                    ' key: "actionid;selectcatalog;7" becomes "actionid;none;7".
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;selectcatalog;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;setpreferredticketmediatokeycard;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;setpreferredticketmediatokeycard;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;setpreferredticketmediatobarcode;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;setpreferredticketmediatobarcode;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;setpreferredticketmediatoswatch;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;setpreferredticketmediatoswatch;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showemailconfiguration;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showemailconfiguration;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showreceiptconfiguration;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showreceiptconfiguration;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showfiscalprinterconfiguration;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showfiscalprinterconfiguration;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showhelp;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showhelp;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showb2ccustomercard;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showb2ccustomercard;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showshifttransactionsobjectpad;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showshifttransactionsobjectpad;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showtransactionsobjectpad;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showtransactionsobjectpad;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;showvaliditystartdate;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;showvaliditystartdate;", "actionid;none;")
                                ElseIf actionNode.Attributes("Key").InnerText.ToLower.StartsWith("actionid;selectorder;") Then
                                    actionNode.Attributes("Key").InnerText = actionNode.Attributes("Key").InnerText.ToLower.Replace("actionid;selectorder;", "actionid;none;")
                                End If
                            Next
                        End If
                    Next
                End If
                ' The modified document is serialised to a temporary file and read back as UTF-8.
                ' That text replaces sXML, and the file is then deleted.
                Dim sTmpFile As String = System.IO.Path.GetTempFileName()
                oXML.Save(sTmpFile)
                sXML = IO.File.ReadAllText(sTmpFile, System.Text.Encoding.UTF8)
                IO.File.Delete(sTmpFile)
            Catch ex As Exception
            End Try
            ' VBtoSQLEgal is appended straight after each column name, so it supplies the
            ' assignment or comparison text as well as the value. The row's CompanyCode and Code
            ' are re-read from the current record.
            sSql = "UPDATE [ActionPad] SET [XMLDescription]" & VBtoSQLEgal(sXML) & " WHERE [CompanyCode]" & VBtoSQLEgal(ConvertFromSQL(rsDescription.rdoColumns("CompanyCode").Value)) & " AND [Code]" & VBtoSQLEgal(ConvertFromSQL(rsDescription.rdoColumns("Code").Value))
            gDataGVMDB.ExecuteQuery(sSql)
            rsDescription.MoveNext()
        End While
        If Not rsDescription Is Nothing Then
            rsDescription.Close()
        End If
    End Sub

    ''' <summary>
    ''' The database name defaults to "GDTA" when the key is missing. Changes apply only when the
    ''' database is updatable to 13.0.0 and runs on SQL Server; Dispose runs on every path.
    ''' </summary>
    Private Sub UpdateGDTA()
        Dim bRes As Boolean
        Dim oConfig As New GConfig
        Dim DBName As String = ""
        Dim gData As New GVMDB

        oConfig.Init(GPath & "\INI\GDTA.ini")

        bRes = oConfig.ReadString("Database", "GDTA", "GDTA", DBName)

        If bRes Then
            bRes = gData.Init(DBName)
        End If

        If bRes AndAlso gData.IsUpdatable(VERSION) AndAlso gData.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
            ' The primary key is dropped before the columns change. It is rebuilt below with
            ' CashDeskId added, so it can only be re-added once that column exists.
            bRes = gData.ExecuteQuery("ALTER TABLE [370WebCashDesk] DROP CONSTRAINT [370WebCashDesk_PK]")
            bRes = gData.AddColumn("[370WebCashDesk]", "PointOfSaleName", "varchar(15) null", Nothing)
            ' Added as not null with "-1" passed as the fourth argument, because the column
            ' becomes part of the primary key.
            bRes = gData.AddColumn("[370WebCashDesk]", "CashDeskId", "smallint not null", "-1")
            bRes = gData.ExecuteQuery("ALTER TABLE [370WebCashDesk] ADD CONSTRAINT [370WebCashDesk_PK] PRIMARY KEY(CompanyCode, ContractorID, CashDeskId)")

            bRes = gData.AddColumn("PartnerContract", "FavouriteDomain", "int not null", "0")

            bRes = gData.AddColumn("PartnerB2B", "PayOnCredit", "bit not null", "1")
            bRes = gData.AddColumn("B2B_Contact", "PayOnCredit", "bit not null", "1")

            bRes = gData.ExecuteQuery("DROP TABLE OrderItemHistory")
            bRes = gData.ExecuteQuery("DROP TABLE TicketItemHistory")

            bRes = gData.CreateTable("CREATE TABLE ConfigOCC (Partner_CompanyCode CHAR(5) NOT NULL, Partner_Code CHAR(5) NOT NULL, Url varchar(128) NOT NULL, ClientName varchar(64) NOT NULL, UserName varchar(64) NOT NULL, Password varchar(64) NOT NULL)")
            If bRes Then
                bRes = gData.ExecuteQuery("ALTER TABLE ConfigOCC ADD CONSTRAINT ConfigOCC_PK PRIMARY KEY(Partner_CompanyCode, Partner_Code)")
                ' Each OCC configuration belongs to an existing Partner row, with one row per
                ' partner because of the key above.
                bRes = gData.ExecuteQuery("ALTER TABLE ConfigOCC ADD CONSTRAINT ConfigOCC1_FK FOREIGN KEY(Partner_CompanyCode, Partner_Code) REFERENCES Partner(CompanyCode, Code)")
            End If

            ' Stamped regardless of bRes, which is overwritten by each step.
            gData.SetVersionNumber(VERSION)
        End If

        gData.Dispose()
    End Sub

    ''' <summary>
    ''' Adds one column to ManagementModel with no version check. Dispose runs whether or not the
    ''' name was read and the database opened.
    ''' </summary>
    Private Sub UpdateGLoyaltyMiles()
        Dim oConfig As New GBasic.GConfig
        Dim DBName As String = String.Empty
        Dim gData As New GVMDB

        oConfig.Init(GPath & "\Ini\GLoyaltyMiles.ini")

        If oConfig.ReadString("Database", "GLoyaltyMiles", "", DBName) Then
            If gData.Init(DBName) Then
                gData.AddColumn("ManagementModel", "Debit_Percent", "smallint not null", "0")
            End If
        End If

        gData.Dispose()
    End Sub

End Module
