''' <summary>
''' Converts an installation's databases, configuration files and data sources to version 11.0.0,
''' one step per store. Conversion_11_00_00 runs the steps in a fixed order and traces each name
''' first. A typical step reads a database name from an INI file under GPath, opens it through a
''' GVMDB, issues schema changes and data copies as SQL, and disposes of it. Within a step, results
''' pass from statement to statement through a Boolean flag, but no step returns a status, so the
''' sequence goes on regardless. UpdateGData has to precede UpdateGSafe: it reads the GSafe User
''' table that UpdateGSafe drops, and it adds the Cashier profile columns that UpdateGSafe fills.
''' </summary>
Module Convert_11_00_00

  ''' <summary>
  ''' Passed to IsUpdatable in the GDTA, GGClient and GInvoicing steps, so their changes apply only
  ''' to a database that reports itself updatable to 11.0.0; the GDTA and GInvoicing steps then
  ''' stamp it with SetVersionNumber.
  ''' </summary>
  Private Const VERSION As String = "11.0.0"

  ''' <summary>
  ''' Public entry point for this version. The calls share no variables; state passes from one step
  ''' to the next only through the databases and files. InstallLoyaltyMiles runs first and only
  ''' copies model files, and the GReport.INI model copy comes after every database step.
  ''' </summary>
  Public Sub Conversion_11_00_00()
    MainGVersion.Trace("InstallLoyaltyMiles")
    InstallLoyaltyMiles()
    MainGVersion.Trace("UpdateGData")
    UpdateGData()
    MainGVersion.Trace("UpdateGSafe")
    UpdateGSafe()
    MainGVersion.Trace("AddNewServices")
    AddNewServices()
    MainGVersion.Trace("UpdateGDTA")
    UpdateGDTA()
    MainGVersion.Trace("UpdateGGClient")
    UpdateGGClient()
    MainGVersion.Trace("UpdateGInvoicing")
    UpdateGInvoicing()
    MainGVersion.Trace("UpdateGSale")
    UpdateGSale()
    MainGVersion.Trace("Update config files and DSN")
    UpdateIniAndDSN()
    MainGVersion.Trace("Update GSDControl")
    UpdateGSDControl()
    MainGVersion.Trace("Update GACDTA")
    UpdateGACDTA()
    MainGVersion.CopyModel("INI", "GReport.INI")
  End Sub

  ''' <summary>
  ''' Numeric values stored in DataPresentation.Representation. UpdateGData writes only ERName (0)
  ''' and ERCodeName (2), and uses ERCodeName only for DataType 5 when the company's B2BOrderBy is
  ''' 1.
  ''' </summary>
  Private Enum ERepresentation
    ERName = 0
    ERNameCode = 1
    ERCodeName = 2
  End Enum

  ''' <summary>
  ''' Its only member, EMIPNone, is written as the ProcessType of the MoreInfo row that UpdateGData
  ''' inserts; CStr turns it into its number, so the column receives 0.
  ''' </summary>
  Private Enum EMoreInfoProcess As Integer
    EMIPNone = 0
  End Enum

  ''' <summary>
  ''' ESORepresentation (0) is the SortOrder written into each DataPresentation row; ESOCustom is
  ''' not written by this module.
  ''' </summary>
  Private Enum ESortOrder As Integer
    ESORepresentation = 0
    ESOCustom = 1
  End Enum

#Region "GSDControl"

  ''' <summary>
  ''' Adds the two DAZ columns to ACSkiCompany and drops HS2KeepLog from Config in the database
  ''' named in GSDControl.ini. If the name can't be read or the database can't be opened, nothing
  ''' changes, and Dispose is reached only after a successful Init.
  ''' </summary>
  Private Sub UpdateGSDControl()
    Dim gCfgGSDControl As New GBasic.GConfig
    Dim gstrGSDControlDatabaseName As String = ""
    Dim gvmdbGSDControl As New GVMDB
    gCfgGSDControl.Init(GPath & "\Ini\GSDControl.ini")
    If gCfgGSDControl.ReadString("Database", "GSDControl", "", gstrGSDControlDatabaseName) Then
      If gvmdbGSDControl.Init(gstrGSDControlDatabaseName) Then
        ' ACSkiCompany
        gvmdbGSDControl.AddColumn("ACSkiCompany", "DAZServer", "varchar(128) null")
        ' DAZServer is added with its result ignored. Only the result of adding DAZDatabase
        ' decides whether both columns are filled, so when that add reports failure both stay
        ' unfilled.
        If gvmdbGSDControl.AddColumn("ACSkiCompany", "DAZDatabase", "varchar(128) null") Then
          ' feed with data
          Dim pdsnGSDControl As New GBasic.GDsn
          Dim pvbtGSD370RefDB As GBasic.GDeclaration.EDBDriverType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer
          ' Looks up the DSN named SD370 with the SQL Server driver type. When it isn't found the
          ' new columns stay null. When it is found, its server and database go into every
          ' ACSkiCompany row, because neither UPDATE has a WHERE clause.
          If pdsnGSDControl.Find("SD370", pvbtGSD370RefDB) Then
            ' The value goes through GBString.VBtoSQL to become an SQL literal instead of being
            ' spliced in raw.
            gvmdbGSDControl.ExecuteQuery("UPDATE ACSkiCompany SET DAZServer=" + New GBasic.GBString(pdsnGSDControl.SQLServer).VBtoSQL)
            gvmdbGSDControl.ExecuteQuery("UPDATE ACSkiCompany SET DAZDatabase=" + New GBasic.GBString(pdsnGSDControl.SQLDatabase).VBtoSQL)
          End If
        End If
        'Config
        gvmdbGSDControl.DropColumn("Config", "HS2KeepLog")
        gvmdbGSDControl.Dispose()
      End If
    End If
  End Sub

#End Region

#Region "GACDTA"
  ''' <summary>
  ''' Opens GACDTA by that fixed name instead of through an INI key, adds Config.OposLoginName and
  ''' fills it from the registry. The registry is read only when the column add succeeds, and an
  ''' empty or missing id leaves the column null.
  ''' </summary>
  Private Sub UpdateGACDTA()
    Dim gvmdbGACDTA As New GVMDB
    If gvmdbGACDTA.Init("GACDTA") Then
      If gvmdbGACDTA.AddColumn("Config", "OposLoginName", "varchar(64) null") Then
        Dim detectorId As String = ReadKeyDetectorIdInRegistry()
        If Not String.IsNullOrEmpty(detectorId) Then
          ' Only rows with a non-empty ShortName get the login name; a row whose ShortName is NULL
          ' or '' keeps OposLoginName null.
          gvmdbGACDTA.ExecuteQuery("Update Config SET OposLoginName=" & New GBasic.GBString(detectorId).VBtoSQL & " WHERE ShortName IS NOT NULL AND ShortName <> ''")
        End If
      End If
      gvmdbGACDTA.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Reads the KeyDetectorId value under a fixed installation subkey of the .Default user in
  ''' HKEY_USERS. Returns an empty string when the subkey is absent, when the value is absent (the
  ''' GetValue default) or when reading throws, so the caller only tests for empty.
  ''' </summary>
  Private Function ReadKeyDetectorIdInRegistry() As String
    Dim KeyDetectorId As String = ""
    Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.Users.OpenSubKey(".Default\Software\IXNOREL\Installation")
    If Key IsNot Nothing Then
      Try
        KeyDetectorId = Key.GetValue("KeyDetectorId", "")
      Catch ex As Exception
        'Nothing
      End Try
    End If
    Return KeyDetectorId
  End Function
#End Region

  ''' <summary>
  ''' For each code from GetAllCompanyCodes, removes the DSNs named from a prefix, the code and
  ''' _SQL: code ABC gives GInvoicingABC_SQL and GAccountABC_SQL. A GetDSN result of Nothing means
  ''' there is nothing to delete. The empty-database keys are then deleted from the GAccount and
  ''' GInvoicing INI files.
  ''' </summary>
  Private Sub UpdateIniAndDSN()
    Dim SoftwareCompanyCodes As String() = GetAllCompanyCodes()

    For Each SoftwareCompanyCode As String In SoftwareCompanyCodes
      Dim DSName As GBasic.GDsn = GBasic.GDsn.GetDSN("GInvoicing" & SoftwareCompanyCode & "_SQL")
      If DSName IsNot Nothing Then
        DSName.Delete(False)
      End If
      DSName = GBasic.GDsn.GetDSN("GAccount" & SoftwareCompanyCode & "_SQL")
      If DSName IsNot Nothing Then
        DSName.Delete(False)
      End If
    Next

    Dim gCfg As New GBasic.GConfig

    ' One GConfig instance is re-initialised for each file, so each DeleteKey applies to the file
    ' most recently passed to Init.
    gCfg.Init(GPath & "\INI\GAccount.ini")
    gCfg.DeleteKey("Database", "GAccountEmpty")

    gCfg.Init(GPath & "\INI\GInvoicing.ini")
    gCfg.DeleteKey("Database", "GInvoicingEmpty")

  End Sub

  ''' <summary>
  ''' Converts the GDTA database named in GDTA.ini, falling back to the name GDTA when the key is
  ''' missing. Every statement's result replaces gblnOpenDataBase and only the chained steps test
  ''' it, so a failure stops the rest of its own chain but not the next chain.
  ''' </summary>
  Private Sub UpdateGDTA()
    Dim gCfgDTA As New GBasic.GConfig
    Dim gstrDTADatabaseName As String = ""
    Dim gblnOpenDataBase As Boolean
    Dim gvmdbDTA As New GVMDB

    gCfgDTA.Init(GPath & "\INI\GDTA.ini")
    gblnOpenDataBase = gCfgDTA.ReadString("Database", "GDTA", "GDTA", gstrDTADatabaseName)
    If gblnOpenDataBase Then
      gblnOpenDataBase = gvmdbDTA.Init(gstrDTADatabaseName)
    End If
    ' AndAlso keeps IsUpdatable from being asked of a GVMDB whose Init failed. When the database
    ' isn't updatable, everything inside is skipped, including the version stamp.
    If gblnOpenDataBase AndAlso gvmdbDTA.IsUpdatable(VERSION) Then
      Dim lstrSQLCmd As String

      ' Partner contracts with LastPublishState 0 become 1; rows in any other state are left as
      ' they are.
      lstrSQLCmd = "UPDATE PartnerContract SET LastPublishState=1 WHERE LastPublishState=0"
      gblnOpenDataBase = gvmdbDTA.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "CREATE TABLE SupportedManufacturer"
      lstrSQLCmd = lstrSQLCmd & "("
      lstrSQLCmd = lstrSQLCmd & "CompanyCode char(5) not null,"
      lstrSQLCmd = lstrSQLCmd & "ManufacturerCode char(5) not null,"
      lstrSQLCmd = lstrSQLCmd & "ManufacturerLabel varchar(64) not null"
      lstrSQLCmd = lstrSQLCmd & ")"
      ' The new table is keyed by company and manufacturer code, and the foreign key below ties
      ' CompanyCode to Config, so every row must name an existing Config company.
      gblnOpenDataBase = gvmdbDTA.CreateTable(lstrSQLCmd)

      lstrSQLCmd = "ALTER TABLE SupportedManufacturer ADD CONSTRAINT SupportedManufacturer_PK PRIMARY KEY (CompanyCode, ManufacturerCode)"
      gblnOpenDataBase = gvmdbDTA.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "ALTER TABLE SupportedManufacturer ADD CONSTRAINT SupportedManufacturer1_FK FOREIGN KEY (CompanyCode) REFERENCES Config(CompanyCode)"
      gblnOpenDataBase = gvmdbDTA.ExecuteQuery(lstrSQLCmd)

      ' Type starts at 0 for every partner, and the UPDATE gives Type 1 to partners with LocalDTA
      ' 1. LocalDTA is dropped only if that UPDATE succeeded, so the flag is never discarded
      ' before it has been copied.
      gblnOpenDataBase = gvmdbDTA.AddColumn("Partner", "Type", "int not null", "0")
      gblnOpenDataBase = gvmdbDTA.ExecuteQuery("UPDATE Partner SET Type=1 WHERE LocalDTA=1")
      If gblnOpenDataBase Then
        gblnOpenDataBase = gvmdbDTA.DropColumn("Partner", "LocalDTA")
      End If

      ' The TicketItem, ContactAttribute and OrderItemAttribute rewrites, the new attribute table,
      ' the GUser permissions and the column extensions run only on SQL Server databases.
      If gvmdbDTA.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
        ' Replaces KeyNumber with Identification in a chain where each step runs only if the step
        ' before succeeded: add, copy, drop KeyNumber, add IdentificationType with default 1, zero
        ' it where Identification is null, then drop IsBookingWithoutDataCarrier. A row with
        ' KeyNumber '123' ends with Identification '123' and IdentificationType 1; a row with
        ' KeyNumber NULL ends with IdentificationType 0.
        gblnOpenDataBase = gvmdbDTA.AddColumn("TicketItem", "Identification", "char(50) null")
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery("UPDATE TicketItem SET Identification=KeyNumber")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.DropColumn("TicketItem", "KeyNumber")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.AddColumn("TicketItem", "IdentificationType", "int not null", "1")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery("UPDATE TicketItem SET IdentificationType=0 WHERE Identification IS NULL")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.DropColumn("TicketItem", "IsBookingWithoutDataCarrier")
        End If

        ' Starts a new chain. The flag is reassigned here, so a failure in the TicketItem chain
        ' doesn't block the move from AValue to StringValue.
        gblnOpenDataBase = gvmdbDTA.AddColumn("ContactAttribute", "StringValue", "varchar(128) null")
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery("UPDATE ContactAttribute SET StringValue=AValue")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.DropColumn("ContactAttribute", "AValue")
        End If

        ' The results of the Type and ImageValue adds are overwritten unread; only the StringValue
        ' add decides whether AValue is copied and then dropped.
        gblnOpenDataBase = gvmdbDTA.AddColumn("OrderItemAttribute", "Type", "int not null", "0")
        gblnOpenDataBase = gvmdbDTA.AddColumn("OrderItemAttribute", "ImageValue", "image null")
        gblnOpenDataBase = gvmdbDTA.AddColumn("OrderItemAttribute", "StringValue", "varchar(256) null")
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery("UPDATE OrderItemAttribute SET StringValue=AValue")
        End If
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbDTA.DropColumn("OrderItemAttribute", "AValue")
        End If

        ' Holds attributes per ticket, keyed by the ticket's three-part key plus AKey. The foreign
        ' key below requires each (Order_InternalRef, OrderItemID, TicketItemID) to exist in
        ' TicketItem.
        lstrSQLCmd = "CREATE TABLE TicketItemAttribute"
        lstrSQLCmd = lstrSQLCmd & "("
        lstrSQLCmd = lstrSQLCmd & "Order_InternalRef char(64) not null,"
        lstrSQLCmd = lstrSQLCmd & "OrderItemID char(64) not null,"
        lstrSQLCmd = lstrSQLCmd & "TicketItemID char(64) not null,"
        lstrSQLCmd = lstrSQLCmd & "AKey varchar(32) not null,"
        lstrSQLCmd = lstrSQLCmd & "Type int not null,"
        lstrSQLCmd = lstrSQLCmd & "StringValue varchar(256) null,"
        lstrSQLCmd = lstrSQLCmd & "ImageValue image null"
        lstrSQLCmd = lstrSQLCmd & ")"
        gblnOpenDataBase = gvmdbDTA.CreateTable(lstrSQLCmd)

        lstrSQLCmd = "ALTER TABLE TicketItemAttribute ADD CONSTRAINT TicketItemAttribute_PK PRIMARY KEY (Order_InternalRef, OrderItemID, TicketItemID, AKey)"
        gblnOpenDataBase = gvmdbDTA.ExecuteQuery(lstrSQLCmd)

        lstrSQLCmd = "ALTER TABLE TicketItemAttribute ADD CONSTRAINT TicketItemAttribute1_FK FOREIGN KEY (Order_InternalRef, OrderItemID, TicketItemID) REFERENCES TicketItem(Order_InternalRef, OrderItemID, TicketItemID)"
        gblnOpenDataBase = gvmdbDTA.ExecuteQuery(lstrSQLCmd)

        ' Tables on which GUser is reset to read-only. The statements bracket each name, which
        ' lets a keyword such as Order and digit-leading names such as 370Config serve as
        ' identifiers.
        Dim MSSQLTables As String() = {
          "Ixnorel", "Config", "HS2Config", "370WebCashDesk", "SupportedLanguage", "SupportedChipType",
          "Contract", "Counter", "Partner", "PartnerContract", "PartnerB2B", "PublishedTicket", "PublishedProperty",
          "Contact", "B2C_Contact", "B2B_Contact", "Address", "ContactAttribute",
          "TicketCatalogue", "AuditLog", "OrderItemAttribute", "TicketItemAttribute", "TicketItem", "OrderItem", "Order",
          "370Config", "TicketItem", "SupportedManufacturer"
        }
        For Each MSSQLTable As String In MSSQLTables
          ' REVOKE ALL runs before GRANT SELECT, so GUser ends with SELECT as its only permission
          ' on each table; in the reverse order the revoke would remove the grant just made.
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery(String.Format("REVOKE ALL ON [{0}] TO GUser", MSSQLTable))
          gblnOpenDataBase = gvmdbDTA.ExecuteQuery(String.Format("GRANT SELECT ON [{0}] TO GUser", MSSQLTable))
        Next

        ' Order is a reserved word, hence the brackets in the table name passed to AddColumn and
        ' ExtendColumn.
        gblnOpenDataBase = gvmdbDTA.AddColumn("[Order]", "TicketSellerName", "varchar(64) null")
        ' Each ExtendColumn call resets a column to the given type and nullability; the results
        ' are assigned but stop nothing.
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("AuditLog", "State", "varchar(3500) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("[Order]", "PaymentTransactionCode", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("[Order]", "VoucherNumber", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "Abbreviation", "varchar(32) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "Salutation ", "varchar(32) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "Phone", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "MobilePhone", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "Fax", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "EMail", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Contact", "Website", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "Title", "varchar(32) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "FirstName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "MiddleName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "LastName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "AdditionalFirstName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "AdditionalLastName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2C_Contact", "Nationality", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2B_Contact", "Name", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2B_Contact", "AdditionalName", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2B_Contact", "Iban", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("B2B_Contact", "Unique_Id", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "FirstAddress", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "SecondAddress", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "ThirdAddress", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "FourthAddress", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "City", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "Region", "varchar(64) null")
        gblnOpenDataBase = gvmdbDTA.ExtendColumn("Address", "PostalCode", "varchar(16) null")
      End If

      ' Stamped whenever the database was updatable, whatever the individual statements returned.
      gvmdbDTA.SetVersionNumber(VERSION)
    End If

    ' Disposed on every path, including a failed INI read or Init.
    gvmdbDTA.Dispose()
  End Sub

  ''' <summary>
  ''' Registers the version's new services through AddNewServiceCompanyAndUser. Each call passes a
  ''' code, a flag string, a number, the cash desk types as ECashDeskType values combined with Or,
  ''' True, a default-rights kind and a Service_Code condition. Each ...Update variant passes 0 as
  ''' the number. SSManualCashDrawer is the only call given EANSCompanyDefault instead of
  ''' EANSUserDefault. The services limited to ECTSelfService or ECTeStation alone pass an empty
  ''' condition.
  ''' </summary>
  Private Sub AddNewServices()
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SGDProfile", "80000000000000001000000000000000", 38, GDeclaration.ECashDeskType.ECDTBackOffice Or GDeclaration.ECashDeskType.ECTOperationCenter, True, GDeclaration.EAddNewService.EANSUserDefault, "Service_Code = 'SGDUser'")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SGDProfileUpd", "80000000000000001000000000000001", 0, GDeclaration.ECashDeskType.ECTOperationCenter, True, GDeclaration.EAddNewService.EANSUserDefault, "Service_Code = 'SGDUserUpd'")

    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCRMCMDeleteCard", "00100000000000000000000000000112", 259, GDeclaration.ECashDeskType.ECDTBackOffice Or GDeclaration.ECashDeskType.ECTOperationCenter Or GDeclaration.ECashDeskType.ECTeStation, True, GDeclaration.EAddNewService.EANSUserDefault, "Service_Code='SCRMCMUpdate'")

    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCashDeskInventory", "00000400000000000000000000000000", 260, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIDataPresentation", "00000400000000000000000000000100", 261, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIDataPresentationUpdate", "00000400000000000000000000000101", 0, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIActionPad", "00000400000000000000000000000200", 262, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIActionPadUpdate", "00000400000000000000000000000201", 0, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIPreference", "00000400000000000000000000000400", 263, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SCDIPreferenceUpdate", "00000400000000000000000000000401", 0, GDeclaration.ECashDeskType.ECTSelfService, True, GDeclaration.EAddNewService.EANSUserDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SSManualCashDrawer", "40000000000000000000020000000000", 264, GDeclaration.ECashDeskType.ECTeStation, True, GDeclaration.EAddNewService.EANSCompanyDefault, "")
    ' Service created with company + user rights
    AddNewServiceCompanyAndUser("SSBlockUnblock", "40000000000000000000040000000000", 265, GDeclaration.ECashDeskType.ECTeStation, True, GDeclaration.EAddNewService.EANSUserDefault, "")
  End Sub

  ''' <summary>
  ''' Copies the loyalty-miles model database and INI through CopyModel and changes no database; it
  ''' is public and is the first step of the conversion.
  ''' </summary>
  Public Sub InstallLoyaltyMiles()
    ' Copy GLoyaltyMiles.mdb in GPath Model
    CopyModel("DB", "GLoyaltyMiles.mdb")

    CopyModel("INI", "GLoyaltyMiles.ini")
  End Sub

  ''' <summary>
  ''' Converts the GData database named in GData.ini; if the read or open fails, only Dispose runs.
  ''' For each company it fills Cashier from GSafe users, sets tax codes and link types, and adds
  ''' contract and currency columns. After the loop it rewrites Logo, adds mail and sort columns,
  ''' builds DataPresentation, rekeys CoderHeating, converts MoreInfo and ActionPad data and adds a
  ''' GroupType row.
  ''' </summary>
  Private Sub UpdateGData()
    Dim gCfgGData As New GBasic.GConfig
    Dim gstrGDataDatabaseName As String = ""
    Dim gblnOpenDataBase As Boolean
    Dim gvmdbGData As New GVMDB
    Dim lstrSQLCmd As String
    ' Record count set by each ExecuteQueryWithResult. Every query overwrites it, so it means
    ' something only right after the query that set it.
    Dim lintRC As Integer = 0
    gCfgGData.Init(GPath & "\Ini\GData.ini")
    gblnOpenDataBase = gCfgGData.ReadString("Database", "GData", "", gstrGDataDatabaseName)
    If gblnOpenDataBase Then
      gblnOpenDataBase = gvmdbGData.Init(gstrGDataDatabaseName)
    End If
    If gblnOpenDataBase Then
      ' Update company Default image
      Dim gvbsCompanyCode As New GBasic.GBString
      ' True only when the first Logo is read as an Array; in that case the Logo column is left
      ' untouched.
      Dim blnSetDefaultLogo As Boolean = False
      Dim dicLogoBase64 As New Dictionary(Of String, String)
      Dim rdoCompany As GBasic.GMDBResultSet = Nothing

      '1/ Get Company Logo Base64
      lstrSQLCmd = "SELECT Code, Logo FROM Company"
      ' Only the first Company row's Code and Logo are captured here. That code drives the
      ' DataPresentation rows and the MoreInfo insert, and that Logo decides the logo rewrite
      ' below, while the loop further down walks all companies and keeps each one's logo.
      gblnOpenDataBase = gvmdbGData.ExecuteQueryWithResult(lstrSQLCmd, rdoCompany, lintRC)
      If (gblnOpenDataBase And rdoCompany IsNot Nothing) Then
        If lintRC > 0 Then
          gvbsCompanyCode.SQLToVB(rdoCompany.rdoColumns("Code").Value)
          ' A text Logo is kept as base64, by company, for rewriting into an image column. A Logo
          ' already read as an Array is binary, and the drop and re-add of the column is skipped.
          If TypeOf rdoCompany.rdoColumns("Logo").Value Is String Then
            ' GBString.ConvertFromSQL turns the raw column value into the string that UpdateBlob
            ' later writes back for this company code.
            dicLogoBase64(gvbsCompanyCode.Value) = GBasic.GBString.ConvertFromSQL(rdoCompany.rdoColumns("Logo").Value)
          ElseIf TypeOf rdoCompany.rdoColumns("Logo").Value Is Array Then
            blnSetDefaultLogo = True
          End If
        End If
      End If

      ' Opened only to supply the label of the MoreInfo row inserted below, in the language from
      ' GBasic.ini, which defaults to French.
      Dim ObjModelGMGData As New GVMDBDAO
      Dim gCfgBasic As New GBasic.GConfig
      Dim lstrLanguage As String = String.Empty

      gCfgBasic.Init(GPath & "\INI\GBasic.ini")
      gCfgBasic.ReadString("Database", "Language", "French", lstrLanguage)

      ObjModelGMGData.Init(G7Path & "\Message\GMGData.mdb", False)

      'Company
      If gvbsCompanyCode.Value <> "" Then
        ' The cursor hasn't moved since the first row was read, so the loop starts again with that
        ' company; storing its logo again under the same key leaves the same entry.
        Do While Not rdoCompany.EOF
          Dim vbCodeCompany As New GBasic.GBString
          vbCodeCompany.SQLToVB(rdoCompany.rdoColumns("Code").Value)
          If TypeOf rdoCompany.rdoColumns("Logo").Value Is String Then
            dicLogoBase64(vbCodeCompany.Value) = GBasic.GBString.ConvertFromSQL(rdoCompany.rdoColumns("Logo").Value)
          End If

          'Cashier 
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Password", "varchar(10) null")
          ' Cashier receives the personal fields of the GSafe User table. These add calls are
          ' repeated on each company pass, and their results are overwritten unread.
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Name", "varchar(32) not null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Surname", "varchar(32) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Job", "varchar(32) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "TelephonNumber", "varchar(20) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "FaxNumber", "varchar(20) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "PortableNumber", "varchar(20) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Mail", "varchar(64) null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Comment", "varchar(64) null")
          ' Valid defaults to true and the three required dates default to DateTime.MinValue, each
          ' converted for GData's BaseType, so existing cashiers satisfy not null until the copy
          ' below overwrites them.
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Valid", "bit not null", New GBasic.GBBoolean(True).VBtoSQL(gvmdbGData.BaseType))
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "StartDate", "datetime not null", New GBasic.GBDate(System.DateTime.MinValue).DateTimeVBtoSQL(gvmdbGData.BaseType))
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "EndDate", "datetime null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "InsertDate", "datetime not null", New GBasic.GBDate(System.DateTime.MinValue).DateTimeVBtoSQL(gvmdbGData.BaseType))
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "UpdateDate", "datetime not null", New GBasic.GBDate(System.DateTime.MinValue).DateTimeVBtoSQL(gvmdbGData.BaseType))
          ' Filled below with the company and the cashier's own code; UpdateGSafe can later point
          ' a cashier at a shared profile instead.
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Profile_CompanyCode", "varchar(5) not null")
          gblnOpenDataBase = gvmdbGData.AddColumn("Cashier", "Profile_Code", "varchar(5) not null")

          Dim gCfgSafe As New GBasic.GConfig
          Dim gstrSafeDatabaseName As String = ""
          Dim gvmdbSafe As New GVMDB
          ' GSafe is opened and disposed once per company, inside the loop.
          gCfgSafe.Init(GPath & "\Ini\GSafe.ini")
          gblnOpenDataBase = gCfgSafe.ReadString("Database", "GSafe", "", gstrSafeDatabaseName)
          If gblnOpenDataBase Then
            gblnOpenDataBase = gvmdbSafe.Init(gstrSafeDatabaseName)
          End If
          If gblnOpenDataBase Then

            Dim rdoUser As GBasic.GMDBResultSet = Nothing
            ' Users whose ProfilCode equals this company's code are the ones copied onto its
            ' cashiers.
            lstrSQLCmd = "SELECT * FROM User WHERE ProfilCode" & vbCodeCompany.VBtoSQLEgal
            gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(lstrSQLCmd, rdoUser, lintRC)
            If (gblnOpenDataBase And rdoUser IsNot Nothing) Then
              If lintRC > 0 Then
                Do While Not rdoUser.EOF
                  Dim vbCode As New GBasic.GBString
                  vbCode.SQLToVB(rdoUser.rdoColumns("Code").Value)
                  ' Once an UPDATE fails the flag stays false, so this company's remaining users
                  ' are skipped while the cursor still runs to the end.
                  If gblnOpenDataBase Then
                    lstrSQLCmd = "UPDATE Cashier SET"
                    ' Each cashier is matched by company and code, and a user with no matching
                    ' Cashier row changes nothing. Text goes through ReconvertToSQL. Booleans and
                    ' dates go through GBBoolean and GBDate for GData's BaseType, because the
                    ' target is GData even though the values come from GSafe.
                    lstrSQLCmd = lstrSQLCmd & " Password=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Password").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Name=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Name").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Surname=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Surname").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Job=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Job").Value)
                    lstrSQLCmd = lstrSQLCmd & ",TelephonNumber=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("TelephonNumber").Value)
                    lstrSQLCmd = lstrSQLCmd & ",FaxNumber=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("FaxNumber").Value)
                    lstrSQLCmd = lstrSQLCmd & ",PortableNumber=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("PortableNumber").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Mail=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Mail").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Comment=" & GBasic.GBString.ReconvertToSQL(rdoUser.rdoColumns("Comment").Value)
                    lstrSQLCmd = lstrSQLCmd & ",Valid=" & New GBasic.GBBoolean(rdoUser.rdoColumns("Valid").Value).VBtoSQL(gvmdbGData.BaseType)
                    lstrSQLCmd = lstrSQLCmd & ",StartDate=" & New GBasic.GBDate(rdoUser.rdoColumns("StartDate").Value).DateTimeVBtoSQL(gvmdbGData.BaseType)
                    lstrSQLCmd = lstrSQLCmd & ",EndDate=" & New GBasic.GBDate(rdoUser.rdoColumns("EndDate").Value).DateTimeVBtoSQL(gvmdbGData.BaseType)
                    lstrSQLCmd = lstrSQLCmd & ",InsertDate=" & New GBasic.GBDate(rdoUser.rdoColumns("InsertDate").Value).DateTimeVBtoSQL(gvmdbGData.BaseType)
                    lstrSQLCmd = lstrSQLCmd & ",UpdateDate=" & New GBasic.GBDate(rdoUser.rdoColumns("UpdateDate").Value).DateTimeVBtoSQL(gvmdbGData.BaseType)
                    lstrSQLCmd = lstrSQLCmd & ",Profile_CompanyCode=" & vbCodeCompany.VBtoSQL
                    lstrSQLCmd = lstrSQLCmd & ",Profile_Code=" & vbCode.VBtoSQL
                    lstrSQLCmd = lstrSQLCmd & " WHERE CompanyCode" & vbCodeCompany.VBtoSQLEgal
                    lstrSQLCmd = lstrSQLCmd & " AND Code" & vbCode.VBtoSQLEgal
                    gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)
                  End If
                  rdoUser.MoveNext()
                Loop
              End If
            End If
            If rdoUser IsNot Nothing Then
              rdoUser.Close()
              rdoUser = Nothing
            End If
          End If
          ' Disposed even when the INI read or Init failed.
          gvmdbSafe.Dispose()
          gvmdbSafe = Nothing

          ' Runs once per company on the same open GData connection.
          UpdateTaxCode(vbCodeCompany, gvmdbGData)

          ' Rows that were Optional become LinkTicketType 1 and all others keep 0. Optional is
          ' dropped after the loop, once every company's value has been copied.
          gblnOpenDataBase = gvmdbGData.AddColumn("PriceGroupLinkTicket", "LinkTicketType", "byte not null", 0)
          lstrSQLCmd = "UPDATE PriceGroupLinkTicket"
          lstrSQLCmd = lstrSQLCmd & " SET LinkTicketType=" & 1
          lstrSQLCmd = lstrSQLCmd & " WHERE CompanyCode" & vbCodeCompany.VBtoSQLEgal
          ' The true literal is rendered for GData's BaseType, like every other boolean literal in
          ' this method.
          lstrSQLCmd = lstrSQLCmd & " AND Optional=" & New GBasic.GBBoolean(True).VBtoSQL(gvmdbGData.BaseType)
          gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)

          gblnOpenDataBase = gvmdbGData.AddColumn("ContractCustomer", "DeliveryNoteValid", "bit not null", 0)
          gblnOpenDataBase = gvmdbGData.AddColumn("ContractCustomer", "SmallDeliveryNote", "smallint not null", 0)
          gblnOpenDataBase = gvmdbGData.AddColumn("ContractCustomer", "BigDeliveryNote", "smallint not null", 0)
          ' Delivery-note settings start switched off with sizes 0 and a copy quantity of 1.
          gblnOpenDataBase = gvmdbGData.AddColumn("ContractCustomer", "DeliveryNoteCopyQuantity", "smallint not null", 1)

          gblnOpenDataBase = gvmdbGData.AddColumn("TCurrency", "SymbolFirst", "bit not null", 0)

          rdoCompany.MoveNext()
        Loop
        ' Dropped once the link type of every company has been copied.
        gblnOpenDataBase = gvmdbGData.DropColumn("PriceGroupLinkTicket", "Optional")
      End If
      If rdoCompany IsNot Nothing Then
        rdoCompany.Close()
        rdoCompany = Nothing
      End If

      'Craete new table and update Logo image
      If blnSetDefaultLogo = False Then
        ' Dropping and re-adding the column makes Logo an image column and clears it for every
        ' company. The saved strings are then written back per code with UpdateBlob, and a company
        ' whose saved string is empty keeps a null Logo. The write-back runs whenever the drop
        ' succeeded, without testing the re-add.
        gblnOpenDataBase = gvmdbGData.DropColumn("Company", "Logo")
        If gblnOpenDataBase Then
          gblnOpenDataBase = gvmdbGData.AddColumn("Company", "Logo", "image")
          ' Each company gets its own logo back.
          For Each strCode As String In dicLogoBase64.Keys
            If String.IsNullOrEmpty(dicLogoBase64(strCode)) = False Then
              ' The filter is built from Code and the dictionary key, so each saved string returns
              ' to the row it came from.
              gvmdbGData.UpdateBlob("Company", "Logo", "Code" & GBasic.GBString.VBtoSQLEgal(strCode), dicLogoBase64(strCode))
            End If
          Next
        End If
      End If

      'Update Table Company
      gblnOpenDataBase = gvmdbGData.AddColumn("Company", "MailServerName", "varchar(128) null")
      ' Mail server settings start empty, with port 0.
      gblnOpenDataBase = gvmdbGData.AddColumn("Company", "MailServerPort", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("Company", "MailServerLogin", "varchar(50) null")
      gblnOpenDataBase = gvmdbGData.AddColumn("Company", "MailServerPwd", "varchar(50) null")

      'Update Table ProductType,CustomerType, Validity, PriceGroup, ...
      gblnOpenDataBase = gvmdbGData.AddColumn("ProductType", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("CustomerType", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("Validity", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("PriceGroup", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("Ticket", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("ContractCustomer", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("PaymentType", "SortOrder", "int not null", 0)
      gblnOpenDataBase = gvmdbGData.AddColumn("CashDeskModel", "SortOrder", "int not null", 0)

      ' Update the GData.DataPresentation
      lstrSQLCmd = "CREATE Table DataPresentation("
      lstrSQLCmd = lstrSQLCmd & "CompanyCode char(5) not null,"
      lstrSQLCmd = lstrSQLCmd & "DataType byte not null,"
      lstrSQLCmd = lstrSQLCmd & "Representation byte not null,"
      lstrSQLCmd = lstrSQLCmd & "SortOrder byte not null)"
      ' The primary key is added only if the table was created.
      gblnOpenDataBase = gvmdbGData.CreateTable(lstrSQLCmd)

      If gblnOpenDataBase = True Then
        lstrSQLCmd = "ALTER TABLE DataPresentation ADD CONSTRAINT DataPresentation_PK PRIMARY KEY (CompanyCode, DataType)"
        gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)
      End If

      ' Inserts one DataPresentation row for each DataType from 0 to 7, eight rows in all, under
      ' the first company's code. Representation is ERName except for DataType 5, and SortOrder is
      ' ESORepresentation on every row. DataType 5 with B2BOrderBy 1 gives (code, 5, 2, 0), and
      ' DataType 3 gives (code, 3, 0, 0); the enum values are concatenated into the SQL as
      ' numbers.
      Dim lDataType As Integer = 0
      Do
        Dim lRepresentation As ERepresentation = ERepresentation.ERName

        If lDataType = 5 Then
          Dim rdoOrderBy As GBasic.GMDBResultSet = Nothing

          ' The B2BOrderBy result set is opened and closed inside this branch; a missing company
          ' row or a failed query leaves ERName.
          lstrSQLCmd = "SELECT B2BOrderBy FROM Company WHERE Code" & gvbsCompanyCode.VBtoSQLEgal
          gblnOpenDataBase = gvmdbGData.ExecuteQueryWithResult(lstrSQLCmd, rdoOrderBy, lintRC)
          If (gblnOpenDataBase And rdoOrderBy IsNot Nothing) Then
            If lintRC > 0 Then
              If rdoOrderBy.rdoColumns("B2BOrderBy").Value = 1 Then
                lRepresentation = ERepresentation.ERCodeName
              Else
                lRepresentation = ERepresentation.ERName
              End If
            End If
          End If
          If rdoOrderBy IsNot Nothing Then
            rdoOrderBy.Close()
            rdoOrderBy = Nothing
          End If
        ElseIf lDataType = 6 Then
          ' DataType 6 only copies PaymentType.DisplayOrder into SortOrder for that company and
          ' keeps ERName.
          lstrSQLCmd = "UPDATE PaymentType SET SortOrder=DisplayOrder WHERE CompanyCode" & gvbsCompanyCode.VBtoSQLEgal
          gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)
        Else
          lRepresentation = ERepresentation.ERName
        End If

        lstrSQLCmd = "INSERT INTO DataPresentation (CompanyCode, DataType, Representation, SortOrder)"
        lstrSQLCmd = lstrSQLCmd & " VALUES (" & gvbsCompanyCode.VBtoSQL
        lstrSQLCmd = lstrSQLCmd & ", " & lDataType
        lstrSQLCmd = lstrSQLCmd & ", " & lRepresentation
        lstrSQLCmd = lstrSQLCmd & ", " & ESortOrder.ESORepresentation
        lstrSQLCmd = lstrSQLCmd & ")"
        gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)
        lDataType += 1
      Loop While lDataType < 8

      ' Table Paymenttype
      gblnOpenDataBase = gvmdbGData.AddColumn("PaymentType", "UseCashDrawer", "bit not null", New GBasic.GBBoolean(False).VBtoSQL(gvmdbGData.BaseType))

      'Table CodeHeating
      gblnOpenDataBase = gvmdbGData.AddColumn("CoderHeating", "CashDesk_CompanyCode", "char (5) not null", "'@@@@@'")
      gblnOpenDataBase = gvmdbGData.AddColumn("CoderHeating", "CashDesk_Code", "char (5) not null", "'@@'")
      ' Runs only when the CashDesk_Code add succeeded. The old key is dropped first because the
      ' new key reuses the name CoderHeating_PK, and the new key takes in the two cash desk
      ' columns.
      If gblnOpenDataBase = True Then
        gblnOpenDataBase = gvmdbGData.ExecuteQuery("ALTER TABLE CoderHeating DROP CONSTRAINT CoderHeating_PK")
        gblnOpenDataBase = gvmdbGData.ExecuteQuery("ALTER TABLE CoderHeating ADD CONSTRAINT CoderHeating_PK PRIMARY KEY (CashDesk_CompanyCode, CashDesk_Code, SupportType_CompanyCode,SupportType_Code,CoderFamily)")
      End If

      'Update Table MoreInfo
      UpdateMoreInfo(gvmdbGData)

      'Update Table Mail info
      lstrSQLCmd = " INSERT INTO MoreInfo (CompanyCode,Code,InfoListCode,MinLength,MaxLength,Format,Type,FreeEdit,"
      lstrSQLCmd = lstrSQLCmd & " MultiLine,ProcessType,InfoSys,Visible,MIDefaultValue,InsertDate,UpdateDate,"
      lstrSQLCmd = lstrSQLCmd & " InfoList_CompanyCode,ExternalRef,Label,MinValue,MaxValue,RegExp)"
      lstrSQLCmd = lstrSQLCmd & " VALUES (" & gvbsCompanyCode.VBtoSQL
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("LMAOT")
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & 0
      lstrSQLCmd = lstrSQLCmd & "," & 128
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & 2
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBBoolean(False).VBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBBoolean(False).VBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & CStr(EMoreInfoProcess.EMIPNone)
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBBoolean(True).VBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBBoolean(True).VBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbGData.BaseType)
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL(GetMessage(ObjModelGMGData, 52, 31, lstrLanguage))
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & "," & GBasic.GBString.VBtoSQL("")
      lstrSQLCmd = lstrSQLCmd & ")"
      gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)

      gblnOpenDataBase = gvmdbGData.AddColumn("ParamTicket", "TomorrowSaleAllowed", "bit not null", New GBasic.GBBoolean(True).VBtoSQL(gvmdbGData.BaseType))

      ' Rewrites the action id PrintReceiptOfTransaction to PrintReducedInvoiceOfTransaction,
      ' ignoring case, in every ActionPad XMLDescription before the old pads are deleted.
      UpdateActionPadActionId(New Dictionary(Of String, String) From {
              {"PrintReceiptOfTransaction", "PrintReducedInvoiceOfTransaction"}
            }, gvmdbGData)

      DeleteOldActionPad(gvmdbGData)

      ' Exclusive is written as the literal False instead of through GBBoolean.
      lstrSQLCmd = "INSERT INTO GroupType (Code,Label,Exclusive) VALUES  ('LOMID','Loyalty (Debit)',False)"
      gblnOpenDataBase = gvmdbGData.ExecuteQuery(lstrSQLCmd)

      ObjModelGMGData.Dispose()
      ObjModelGMGData = Nothing
    End If

    ' Disposed on every path, including a failed INI read or Init.
    gvmdbGData.Dispose()
    gvmdbGData = Nothing

  End Sub

  ''' <summary>
  ''' Drops MoreInfo.List and Quantity, adds MinValue, MaxValue and RegExp, then retypes rows; the
  ''' SELECT names MaxValue, so it must follow the AddColumn calls. Each Type 1 row with no Format
  ''' and no MaxValue becomes numeric. With MaxLength n, MaxValue is n nines and the type is 6 when
  ''' n is at most 19, the length of Long.MaxValue as text; a longer n gives Type 7 and an empty
  ''' MaxValue. MaxLength 4 gives '9999' and Type 6. MaxLength 25 gives Type 7.
  ''' </summary>
  Private Sub UpdateMoreInfo(VMDB As GVMDB)

    Dim lintRecordCount As Integer = 0
    Dim strSQLCmd As String
    Dim rdoMoreInfo As GBasic.GMDBResultSet = Nothing
    Dim vbsCompanyCode As New GBasic.GBString
    Dim vbsCode As New GBasic.GBString

    'Update Table MoreInfo
    VMDB.DropColumn("MoreInfo", "List")
    VMDB.DropColumn("MoreInfo", "Quantity")
    VMDB.AddColumn("MoreInfo", "MinValue", "varchar(128) null")
    VMDB.AddColumn("MoreInfo", "MaxValue", "varchar(128) null")
    VMDB.AddColumn("MoreInfo", "RegExp", "varchar(128) null")
    If VMDB.ExecuteQueryWithResult("SELECT CompanyCode,Code,MinLength,MaxLength FROM MoreInfo WHERE Type = 1 AND Format IS NULL AND MaxValue IS NULL", rdoMoreInfo, lintRecordCount) Then
      ' An empty result is at EOF at once, so the record count needs no check; the enclosing If
      ' makes sure the query succeeded.
      Do While Not rdoMoreInfo.EOF
        vbsCompanyCode.SQLToVB(rdoMoreInfo.rdoColumns("CompanyCode").Value)
        vbsCode.SQLToVB(rdoMoreInfo.rdoColumns("Code").Value)
        Dim iMinLength As Integer = rdoMoreInfo.rdoColumns("MinLength").Value
        Dim iMaxLength As Integer = rdoMoreInfo.rdoColumns("MaxLength").Value
        ' MaxLength 0 gives an empty string and still yields Type 6.
        Dim maxVal As String = New String("9"c, iMaxLength)
        Dim Info_Type As Integer
        If iMaxLength <= Long.MaxValue.ToString.Length Then
          Info_Type = 6
        Else
          Info_Type = 7
          maxVal = String.Empty
        End If
        strSQLCmd = String.Format("UPDATE MoreInfo SET Type={0}, MinLength=0, MaxLength=128, MinValue='0', MaxValue={1} WHERE CompanyCode{2} AND Code{3}", Info_Type, (New GBasic.GBString(maxVal).VBtoSQL), vbsCompanyCode.VBtoSQLEgal, vbsCode.VBtoSQLEgal)
        VMDB.ExecuteQuery(strSQLCmd)
        rdoMoreInfo.MoveNext()
      Loop
    End If
    ' These three run in order over all rows. Type 1 with a Format becomes 2, then any Type 2 with
    ' an InfoListCode becomes 5, including rows just changed, then every row not of Type 2 or 5
    ' gets lengths 0 and 128. A Type 1 row with both a Format and an InfoListCode ends as Type 5
    ' with its lengths kept.
    strSQLCmd = "UPDATE MoreInfo SET Type=2 WHERE Type=1 AND Format IS NOT NULL"
    VMDB.ExecuteQuery(strSQLCmd)
    strSQLCmd = "UPDATE MoreInfo SET Type=5 WHERE Type=2 AND InfoListCode IS NOT NULL"
    VMDB.ExecuteQuery(strSQLCmd)
    strSQLCmd = "UPDATE MoreInfo SET MinLength=0, MaxLength=128 WHERE Type<>2 and Type<>5"
    VMDB.ExecuteQuery(strSQLCmd)

    If rdoMoreInfo IsNot Nothing Then
      rdoMoreInfo.Close()
      rdoMoreInfo = Nothing
    End If
  End Sub


  ''' <summary>
  ''' Update Table TaxCode
  ''' </summary>
  ''' <param name="companyCode"></param>
  ''' <param name="VMDB"></param>
  ''' <remarks></remarks>
  Private Sub UpdateTaxCode(companyCode As GBasic.GBString, VMDB As GVMDB)
    ' Picks a zero-rate tax code for one company and puts it on that company's ParamTicket rows
    ' that have none. EXO is chosen when exactly one EXO period at rate 0 exists. Otherwise the
    ' first zero-rate Tax_Code returned is used. Otherwise a NOTAX tax with a rate 0 period is
    ' created. The ParamTicket tax columns are then made not null.
    Dim strSQLCmd As String
    Dim lintRecordCount As Integer = 0
    Dim rdoTaxPeriod As GBasic.GMDBResultSet = Nothing
    Dim vbTaxCode As New GBasic.GBString("")

    ' Try to find a tax code of 0% with a rate = 0
    If VMDB.ExecuteQueryWithResult("SELECT CompanyCode, Tax_Code FROM TaxPeriod WHERE Tax_Code='EXO' AND Rate=0 AND CompanyCode" & companyCode.VBtoSQLEgal, rdoTaxPeriod, lintRecordCount) And lintRecordCount = 1 Then
      vbTaxCode.Value = "EXO"
    End If
    ' Search any 0% code
    If String.IsNullOrEmpty(vbTaxCode.Value) Then
      ' The first result set is closed before the variable is reused for the second query.
      If rdoTaxPeriod IsNot Nothing Then
        rdoTaxPeriod.Close()
        rdoTaxPeriod = Nothing
      End If
      If VMDB.ExecuteQueryWithResult("SELECT CompanyCode, Tax_Code FROM TaxPeriod WHERE Rate=0 AND CompanyCode" & companyCode.VBtoSQLEgal, rdoTaxPeriod, lintRecordCount) And lintRecordCount > 0 Then
        ' The query has no ORDER BY, so when several codes have rate 0, the one taken depends on
        ' the order in which the database returns rows.
        vbTaxCode.SQLToVB(rdoTaxPeriod.rdoColumns("Tax_Code").Value)
      End If
    End If

    If String.IsNullOrEmpty(vbTaxCode.Value) Then
      vbTaxCode.Value = "NOTAX"

      ' NOTAX gets the label 'No tax' and a null ExternalRef; its period below takes a new GGBasic
      ' InternalRef and the StartDate of a new GBDate.
      strSQLCmd = String.Format("INSERT INTO Tax(CompanyCode,Code,Label,ExternalRef) VALUES ({0},{1},{2},NULL)", companyCode.VBtoSQL, vbTaxCode.VBtoSQL, "'No tax'")
      VMDB.ExecuteQuery(strSQLCmd)
      strSQLCmd = String.Format("INSERT INTO TaxPeriod(CompanyCode,InternalRef,Tax_Code,Rate,StartDate) VALUES ({0},{1},{2},0,{3})", companyCode.VBtoSQL, (New GBasic.GBString(CStr(New GBasic.GGBasic().InternalRef)).VBtoSQL), vbTaxCode.VBtoSQL, New GBasic.GBDate().DateVBtoSQL(VMDB.BaseType))
      VMDB.ExecuteQuery(strSQLCmd)
    End If

    ' Only this company's rows with a null TaxCode are set; tax codes already present are kept.
    strSQLCmd = String.Format("UPDATE ParamTicket SET Tax_CompanyCode={0}, TaxCode={1} WHERE TaxCode IS NULL AND CompanyCode{2}", companyCode.VBtoSQL, vbTaxCode.VBtoSQL, companyCode.VBtoSQLEgal)
    VMDB.ExecuteQuery(strSQLCmd)

    ' Made not null only after the backfill above.
    VMDB.ExtendColumn("ParamTicket", "TaxCode", "char(5) not null")
    VMDB.ExtendColumn("ParamTicket", "Tax_CompanyCode", "char(5) not null")

    If rdoTaxPeriod IsNot Nothing Then
      rdoTaxPeriod.Close()
      rdoTaxPeriod = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Replaces GSafe's User and UserService with Profile and ProfileService, then drops the old
  ''' tables. CashDeskType users are copied as profiles of the pseudo-company CashDeskType. Every
  ''' other user is compared with the existing non-CashDeskType profiles for exactly the same set of
  ''' services. On a match, the GData Cashier is pointed at that profile; otherwise a profile named
  ''' after the user is created with the user's services. The SAValidateDay flag and the
  ''' UserSafeListReport view come last.
  ''' </summary>
  Private Sub UpdateGSafe()
    Dim gCfgSafe As New GBasic.GConfig
    Dim gstrSafeDatabaseName As String = ""
    Dim gblnOpenDataBase As Boolean
    Dim gvmdbSafe As New GVMDB
    Dim lstrSQLCmd As String
    Dim lintRC As Integer = 0

    gCfgSafe.Init(GPath & "\Ini\GSafe.ini")
    gblnOpenDataBase = gCfgSafe.ReadString("Database", "GSafe", "", gstrSafeDatabaseName)
    If gblnOpenDataBase Then
      gblnOpenDataBase = gvmdbSafe.Init(gstrSafeDatabaseName)
    End If

    If gblnOpenDataBase = True Then

      ' Create new table Profile
      lstrSQLCmd = "CREATE Table Profile("
      ' CompanyCode is char(32), wide enough for the literal CashDeskType used as a company code.
      lstrSQLCmd = lstrSQLCmd & "CompanyCode char(32) not null,"
      lstrSQLCmd = lstrSQLCmd & "Code char(5) not null,"
      lstrSQLCmd = lstrSQLCmd & "Label char(32) not null,"
      lstrSQLCmd = lstrSQLCmd & "InsertDate datetime not null,"
      lstrSQLCmd = lstrSQLCmd & "UpdateDate datetime not null)"
      gblnOpenDataBase = gvmdbSafe.CreateTable(lstrSQLCmd)

      If gblnOpenDataBase = True Then
        lstrSQLCmd = "ALTER TABLE Profile ADD CONSTRAINT Profile_PK PRIMARY KEY (CompanyCode,Code)"
        gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
      End If

      ' Create User Profile
      Dim rdoProfile As GBasic.GMDBResultSet = Nothing

      lstrSQLCmd = "SELECT Code FROM User WHERE ProfilCode='CashDeskType'"
      gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(lstrSQLCmd, rdoProfile, lintRC)

      If (gblnOpenDataBase And rdoProfile IsNot Nothing) Then
        If lintRC > 0 Then
          Do While Not rdoProfile.EOF
            ' Profile
            lstrSQLCmd = "INSERT INTO Profile (CompanyCode,Code,Label,InsertDate,UpdateDate)"
            lstrSQLCmd = lstrSQLCmd & " VALUES (" & "'CashDeskType'"
            ' Code and Label both take the trimmed user code.
            lstrSQLCmd = lstrSQLCmd & ", " & GBasic.GBString.VBtoSQL(LTrim(RTrim(rdoProfile.rdoColumns("Code").Value)))
            lstrSQLCmd = lstrSQLCmd & ", " & GBasic.GBString.VBtoSQL(LTrim(RTrim(rdoProfile.rdoColumns("Code").Value)))
            lstrSQLCmd = lstrSQLCmd & ", " & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbSafe.BaseType)
            lstrSQLCmd = lstrSQLCmd & ", " & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbSafe.BaseType) & ")"
            gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
            rdoProfile.MoveNext()
          Loop
        End If
      End If
      If rdoProfile IsNot Nothing Then
        rdoProfile.Close()
        rdoProfile = Nothing
      End If

      ' New table ProfileService
      lstrSQLCmd = "CREATE Table ProfileService("
      lstrSQLCmd = lstrSQLCmd & "Profile_CompanyCode char(32) not null,"
      lstrSQLCmd = lstrSQLCmd & "Profile_Code char(5) not null,"
      lstrSQLCmd = lstrSQLCmd & "Service_Code char(32) not null)"
      gblnOpenDataBase = gvmdbSafe.CreateTable(lstrSQLCmd)

      If gblnOpenDataBase = True Then
        lstrSQLCmd = "ALTER TABLE ProfileService ADD CONSTRAINT ProfileService_PK PRIMARY KEY (Profile_CompanyCode,Profile_Code,Service_Code)"
        gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
      End If

      ' Each constraint is added only if the step before succeeded; this foreign key and the next
      ' require every Profile pair and Service_Code to exist already.
      If gblnOpenDataBase = True Then
        lstrSQLCmd = "ALTER TABLE ProfileService ADD CONSTRAINT ProfileService1_FK FOREIGN KEY (Profile_CompanyCode,Profile_Code) REFERENCES Profile(CompanyCode,Code)"
        gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
      End If

      If gblnOpenDataBase = True Then
        lstrSQLCmd = "ALTER TABLE ProfileService ADD CONSTRAINT ProfileService2_FK FOREIGN KEY (Service_Code) REFERENCES Service(Code)"
        gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
      End If

      ' Create Profile Service
      Dim rdoProfileService As GBasic.GMDBResultSet = Nothing

      lstrSQLCmd = "SELECT UserService.User_Code, UserService.Service_Code FROM UserService WHERE User_ProfilCode='CashDeskType'"
      gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(lstrSQLCmd, rdoProfileService, lintRC)

      If (gblnOpenDataBase And rdoProfileService IsNot Nothing) Then
        If lintRC > 0 Then
          Do While Not rdoProfileService.EOF
            ' ProfileService
            lstrSQLCmd = "INSERT INTO ProfileService (Profile_CompanyCode,Profile_Code,Service_Code)"

            ' User_Code becomes Profile_Code, so each CashDeskType user's services attach to the
            ' profile created for that user above.
            lstrSQLCmd = lstrSQLCmd & " VALUES (" & "'CashDeskType'"
            lstrSQLCmd = lstrSQLCmd & ", " & GBasic.GBString.VBtoSQL(LTrim(RTrim(rdoProfileService.rdoColumns("User_Code").Value)))
            lstrSQLCmd = lstrSQLCmd & ", " & GBasic.GBString.VBtoSQL(LTrim(RTrim(rdoProfileService.rdoColumns("Service_Code").Value))) & ")"
            gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)
            rdoProfileService.MoveNext()
          Loop
        End If
      End If
      If rdoProfileService IsNot Nothing Then
        rdoProfileService.Close()
        rdoProfileService = Nothing
      End If

      Dim gCfgData As New GBasic.GConfig
      Dim gstrDataDatabaseName As String = ""
      Dim gvmdbData As New GVMDB
      ' GData's open state is kept apart from GSafe's flag, so Cashier updates stop only on a
      ' GData failure.
      Dim gblnOpenDataBaseData As Boolean

      gCfgData.Init(GPath & "\Ini\GData.ini")
      gblnOpenDataBaseData = gCfgData.ReadString("Database", "GData", "", gstrDataDatabaseName)
      If gblnOpenDataBaseData Then
        gblnOpenDataBaseData = gvmdbData.Init(gstrDataDatabaseName)
      End If

      Dim rdoProfileUser As GBasic.GMDBResultSet = Nothing

      ' Create Profile for all user choosen by the customer in the company
      lstrSQLCmd = "SELECT ProfilCode, Code, Name FROM User WHERE ProfilCode<>'CashDeskType'"
      gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(lstrSQLCmd, rdoProfileUser, lintRC)
      If (gblnOpenDataBase And rdoProfileUser IsNot Nothing) Then
        If lintRC > 0 Then
          Do While Not rdoProfileUser.EOF
            Dim vbsCode As New GBasic.GBString
            Dim vbsCodeCompany As New GBasic.GBString
            Dim vbsName As New GBasic.GBString

            vbsCode.SQLToVB(rdoProfileUser.rdoColumns("Code").Value)
            vbsCodeCompany.SQLToVB(rdoProfileUser.rdoColumns("ProfilCode").Value)
            vbsName.SQLToVB(rdoProfileUser.rdoColumns("Name").Value)

            ' Find the Service of the User (User service profile)
            Dim strSQLCmdUser As String = "SELECT Service_Code FROM UserService"
            ' Subquery of this user's services, used in both NOT IN tests and again as the source
            ' of services when a new profile is created.
            strSQLCmdUser = strSQLCmdUser & " WHERE User_ProfilCode" & vbsCodeCompany.VBtoSQLEgal
            strSQLCmdUser = strSQLCmdUser & " AND User_Code" & vbsCode.VBtoSQLEgal

            Dim gblnProfileAlreadyExist As Boolean = False

            Dim rdoExistingProfile As GBasic.GMDBResultSet = Nothing
            ' Find if a profile has already be defined for them
            lstrSQLCmd = "SELECT CompanyCode, Code FROM Profile WHERE CompanyCode<>'CashDeskType'"
            gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(lstrSQLCmd, rdoExistingProfile, lintRC)
            If (gblnOpenDataBase And rdoExistingProfile IsNot Nothing) Then
              If lintRC > 0 Then
                Do While Not rdoExistingProfile.EOF
                  Dim vbsProfileCode As New GBasic.GBString
                  Dim vbsProfileCodeCompany As New GBasic.GBString

                  vbsProfileCode.SQLToVB(rdoExistingProfile.rdoColumns("Code").Value)
                  vbsProfileCodeCompany.SQLToVB(rdoExistingProfile.rdoColumns("CompanyCode").Value)

                  ' Find the Service of the Profile
                  Dim strSQLCmdProfile As String = "SELECT Service_Code FROM ProfileService"
                  strSQLCmdProfile = strSQLCmdProfile & " WHERE Profile_CompanyCode" & vbsProfileCodeCompany.VBtoSQLEgal
                  strSQLCmdProfile = strSQLCmdProfile & " AND Profile_Code" & vbsProfileCode.VBtoSQLEgal

                  ' Search Service of the profile which doesn't belong to the service profile of the user
                  Dim rdoProfileServiceCount As GBasic.GMDBResultSet = Nothing

                  ' A count of zero means none of the profile's services lies outside the user's,
                  ' so the profile's set is contained in the user's. The second count tests the
                  ' other direction, and together they prove the sets equal. Two empty sets also
                  ' match.
                  Dim strSQLCmd As String = "SELECT COUNT(*) AS NBR FROM ProfileService"
                  strSQLCmd = strSQLCmd & " WHERE Service_Code NOT IN (" & strSQLCmdUser & ")"
                  strSQLCmd = strSQLCmd & " AND Profile_CompanyCode" & vbsProfileCodeCompany.VBtoSQLEgal
                  strSQLCmd = strSQLCmd & " AND Profile_Code" & vbsProfileCode.VBtoSQLEgal
                  gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(strSQLCmd, rdoProfileServiceCount, lintRC)

                  If (gblnOpenDataBase And rdoProfileServiceCount IsNot Nothing) Then
                    If lintRC > 0 Then
                      If rdoProfileServiceCount.rdoColumns("NBR").Value = 0 Then
                        Dim rdoService As GBasic.GMDBResultSet = Nothing
                        ' Unfortunatly, maybe they arn't equal
                        ' Find if the service of the profile and the service of the user contains the same set of service
                        strSQLCmd = "SELECT COUNT(*) AS NBR FROM UserService"
                        strSQLCmd = strSQLCmd & " WHERE Service_Code NOT IN (" & strSQLCmdProfile & ")"
                        strSQLCmd = strSQLCmd & " AND User_ProfilCode" & vbsCodeCompany.VBtoSQLEgal
                        strSQLCmd = strSQLCmd & " AND User_Code" & vbsCode.VBtoSQLEgal
                        gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(strSQLCmd, rdoService, lintRC)
                        If (gblnOpenDataBase And rdoService IsNot Nothing) Then
                          If lintRC > 0 Then
                            ' Find it, the profile is the same as the user
                            If rdoService.rdoColumns("NBR").Value = 0 Then
                              gblnProfileAlreadyExist = True
                            End If
                          End If
                        End If
                        If rdoService IsNot Nothing Then
                          rdoService.Close()
                          rdoService = Nothing
                        End If
                      End If
                    End If
                  End If

                  If rdoProfileServiceCount IsNot Nothing Then
                    rdoProfileServiceCount.Close()
                    rdoProfileServiceCount = Nothing
                  End If

                  If gblnProfileAlreadyExist = True Then
                    ' Yes the profile exists
                    ' Now, set profile on cashier user (Convert)
                    If gblnOpenDataBaseData Then
                      ' The cashier takes the matched profile's company and code; other cashiers
                      ' keep the values UpdateGData set.
                      lstrSQLCmd = "UPDATE Cashier SET"
                      lstrSQLCmd = lstrSQLCmd & " Profile_CompanyCode=" & vbsProfileCodeCompany.VBtoSQL
                      lstrSQLCmd = lstrSQLCmd & ",Profile_Code=" & vbsProfileCode.VBtoSQL
                      lstrSQLCmd = lstrSQLCmd & " WHERE CompanyCode" & vbsCodeCompany.VBtoSQLEgal
                      lstrSQLCmd = lstrSQLCmd & " AND Code" & vbsCode.VBtoSQLEgal
                      gblnOpenDataBaseData = gvmdbData.ExecuteQuery(lstrSQLCmd)
                    End If

                    ' Stops at the first matching profile; the result set is closed just below.
                    Exit Do
                  End If
                  rdoExistingProfile.MoveNext()
                Loop
              End If
            End If
            If rdoExistingProfile IsNot Nothing Then
              rdoExistingProfile.Close()
              rdoExistingProfile = Nothing
            End If

            ' Yes the profile doesn't exists, create it
            If gblnProfileAlreadyExist = False Then

              ' Profile
              lstrSQLCmd = "INSERT INTO Profile (CompanyCode,Code,Label,InsertDate,UpdateDate)"

              ' The new profile uses the user's ProfilCode as its company, the user's code as its
              ' code and the user's name as its label.
              lstrSQLCmd = lstrSQLCmd & " VALUES (" & vbsCodeCompany.VBtoSQL
              lstrSQLCmd = lstrSQLCmd & ", " & vbsCode.VBtoSQL
              lstrSQLCmd = lstrSQLCmd & ", " & vbsName.VBtoSQL
              lstrSQLCmd = lstrSQLCmd & ", " & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbSafe.BaseType)
              lstrSQLCmd = lstrSQLCmd & ", " & New GBasic.GBDate(Now).DateTimeVBtoSQL(gvmdbSafe.BaseType) & ")"
              gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)

              ' ProfileService
              Dim rdoServiceProfile As GBasic.GMDBResultSet = Nothing
              ' The user's services are read again through strSQLCmdUser and copied one by one
              ' under the new profile's key.
              gblnOpenDataBase = gvmdbSafe.ExecuteQueryWithResult(strSQLCmdUser, rdoServiceProfile, lintRC)
              If (gblnOpenDataBase And rdoServiceProfile IsNot Nothing) Then
                If lintRC > 0 Then
                  Do While Not rdoServiceProfile.EOF
                    lstrSQLCmd = "INSERT INTO ProfileService (Profile_CompanyCode,Profile_Code,Service_Code)"

                    lstrSQLCmd = lstrSQLCmd & " VALUES (" & vbsCodeCompany.VBtoSQL
                    lstrSQLCmd = lstrSQLCmd & ", " & vbsCode.VBtoSQL
                    ' ConvertFromSQL followed by VBtoSQL turns the raw Service_Code into an SQL
                    ' literal.
                    lstrSQLCmd = lstrSQLCmd & ", " & GBasic.GBString.VBtoSQL(GBasic.GBString.ConvertFromSQL(rdoServiceProfile.rdoColumns("Service_Code").Value)) & ")"
                    gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)

                    rdoServiceProfile.MoveNext()
                  Loop
                End If
              End If
              If rdoServiceProfile IsNot Nothing Then
                rdoServiceProfile.Close()
                rdoServiceProfile = Nothing
              End If
            End If

            rdoProfileUser.MoveNext()
          Loop
        End If
      End If
      If rdoProfileUser IsNot Nothing Then
        rdoProfileUser.Close()
        rdoProfileUser = Nothing
      End If

      gvmdbData.Dispose()
      gvmdbData = Nothing

      ' Enbale modification of customer and ... to the new module
      lstrSQLCmd = "UPDATE Service Set Flag='10000000000000000000000000001000' WHERE Code='SAValidateDay'"
      gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)

      ' Table ViewUserSafeReport
      lstrSQLCmd = "CREATE VIEW UserSafeListReport AS (SELECT Profile_Code,Profile_CompanyCode,ModuleService.Label AS [Module], DomainService.Label AS [Domain], Service.Label AS [Action]"
      lstrSQLCmd = lstrSQLCmd & " FROM ProfileService, Service, Service AS ModuleService, Service As DomainService"
      lstrSQLCmd = lstrSQLCmd & " WHERE ProfileService.Service_Code = Service.Code"
      lstrSQLCmd = lstrSQLCmd & " AND (left(Service.Flag, 8) + '000000000000000000000000') = ModuleService.Flag"
      lstrSQLCmd = lstrSQLCmd & " AND (left(Service.Flag, 30) + '00') = DomainService.Flag"
      lstrSQLCmd = lstrSQLCmd & " GROUP BY Profile_Code, Profile_CompanyCode, ModuleService.Label , DomainService.Label , Service.Label )"
      gblnOpenDataBase = gvmdbSafe.ExecuteQuery(lstrSQLCmd)

      ' Runs a full collection and waits for finalizers, so objects from the queries above that
      ' are no longer referenced are finalized before the tables are dropped.
      GC.Collect()
      GC.WaitForPendingFinalizers()

      ' Drop tables User And UserService
      gblnOpenDataBase = gvmdbSafe.ExecuteQuery("DROP TABLE UserService")
      gblnOpenDataBase = gvmdbSafe.ExecuteQuery("DROP TABLE User")
    End If
    gvmdbSafe.Dispose()
    gvmdbSafe = Nothing
  End Sub


  ''' <summary>
  ''' Converts the GGClient and GGClientLocal databases named under LocalDatabase in GGClient.ini in
  ''' GLocalPath. The loop stops at the first database whose name can't be read or that fails to
  ''' open, so a GGClient failure also skips GGClientLocal. Each updatable database gets
  ''' CardQuantity copied from Config, BadgeHisto deduplicated and flagged, invoice counts in Config
  ''' and three new tables.
  ''' </summary>
  Private Sub UpdateGGClient()
    Dim gCfgGGClient As New GBasic.GConfig
    Dim gstrGGClientDatabaseName As String = ""
    Dim gblnOpenDataBase As Boolean
    ' Indexed by DatabaseEnum values, so its bounds 0 to 2 must cover GGClient and GGClientLocal.
    Dim astrDatabaseTypes(2) As String
    Dim objGGClient As GVMDB


    astrDatabaseTypes(GDeclaration.DatabaseEnum.GGClient) = "GGClient"
    astrDatabaseTypes(GDeclaration.DatabaseEnum.GGClientLocal) = "GGClientLocal"

    gCfgGGClient.Init(GLocalPath & "\LocalIni\GGClient.ini")

    For eAppType As GDeclaration.DatabaseEnum = GDeclaration.DatabaseEnum.GGClient To GDeclaration.DatabaseEnum.GGClientLocal
      objGGClient = New GVMDB
      gblnOpenDataBase = gCfgGGClient.ReadString("LocalDatabase", astrDatabaseTypes(eAppType), "", gstrGGClientDatabaseName)
      If gblnOpenDataBase Then
        gblnOpenDataBase = objGGClient.Init(gstrGGClientDatabaseName)
      End If
      If gblnOpenDataBase = False Then
        Exit For
      End If
      ' When the database isn't updatable, all of its changes are skipped, but the loop still goes
      ' on to the next database.
      If objGGClient.IsUpdatable(VERSION) Then
        Dim rdoConfig As GBasic.GMDBResultSet = Nothing
        Dim lintRecordCount As Integer
        Dim lstrSQLCmd As String = ""

        ' New fields CardQuantity in Client table
        gblnOpenDataBase = objGGClient.AddColumn("Client", "CardQuantity", GBasic.GSQLConverter.GVByte(objGGClient.BaseType) & "NULL")

        lstrSQLCmd = "SELECT CompanyCode, CardQuantity FROM Config"
        gblnOpenDataBase = objGGClient.ExecuteQueryWithResult(lstrSQLCmd, rdoConfig, lintRecordCount)
        ' Each Config row's CardQuantity is copied to every Client of its company; the value is
        ' concatenated as the result set returns it.
        If gblnOpenDataBase And lintRecordCount > 0 Then
          Do While Not rdoConfig.EOF
            lstrSQLCmd = "UPDATE Client "
            lstrSQLCmd = lstrSQLCmd & " SET CardQuantity=" & rdoConfig.rdoColumns("CardQuantity").Value
            lstrSQLCmd = lstrSQLCmd & " WHERE CompanyCode=" & GBasic.GBString.VBtoSQL(GBasic.GBString.ConvertFromSQL(rdoConfig.rdoColumns("CompanyCode").Value))
            gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)
            rdoConfig.MoveNext()
          Loop
        End If
        If rdoConfig IsNot Nothing Then rdoConfig.Close()

        ' Delete all the duplicated valid badge, this means Valid=TRUE
        lstrSQLCmd = "DELETE FROM BadgeHisto"
        lstrSQLCmd = lstrSQLCmd & " WHERE InternalRef IN"
        lstrSQLCmd = lstrSQLCmd & " ("
        ' For each valid row B1, B2 ranges over the valid rows of the same company and badge, so
        ' Max(B2.CreationDate) is the badge's latest valid date and B1 is deleted when its own
        ' date differs. With valid rows on day 1 and day 5, the day 1 row goes and the day 5 row
        ' stays; two rows on the same latest date both stay.
        lstrSQLCmd = lstrSQLCmd & " SELECT B1.InternalRef"
        lstrSQLCmd = lstrSQLCmd & " FROM BadgeHisto AS B1, BadgeHisto AS B2"
        lstrSQLCmd = lstrSQLCmd & " WHERE B1.CompanyCode=B2.CompanyCode"
        lstrSQLCmd = lstrSQLCmd & " AND B1.Valid=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND B2.Valid=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND B1.NumBadge=B2.NumBadge"
        lstrSQLCmd = lstrSQLCmd & " GROUP BY B1.InternalRef HAVING Max(B1.CreationDate) <> Max(B2.CreationDate)"
        lstrSQLCmd = lstrSQLCmd & " )"
        gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)

        ' Delete not revoking record for which a revoking record exists
        lstrSQLCmd = "DELETE FROM BadgeHisto"
        lstrSQLCmd = lstrSQLCmd & " WHERE InternalRef IN"
        lstrSQLCmd = lstrSQLCmd & " ("
        ' Deletes every row with Valid false whose badge, in the same company, also has a row with
        ' Valid true.
        lstrSQLCmd = lstrSQLCmd & " SELECT B1.InternalRef"
        lstrSQLCmd = lstrSQLCmd & " FROM BadgeHisto AS B1, BadgeHisto AS B2"
        lstrSQLCmd = lstrSQLCmd & " WHERE B1.CompanyCode=B2.CompanyCode"
        lstrSQLCmd = lstrSQLCmd & " AND B2.Valid=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND B1.NumBadge=B2.NumBadge"
        lstrSQLCmd = lstrSQLCmd & " GROUP BY B1.InternalRef, B1.Valid HAVING B1.Valid=" & New GBasic.GBBoolean(False).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " )"
        gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)

        ' Delete revoking record for which a not revoking record exists
        ' Delete the more recently date
        lstrSQLCmd = "DELETE FROM BadgeHisto"
        lstrSQLCmd = lstrSQLCmd & " WHERE InternalRef IN"
        lstrSQLCmd = lstrSQLCmd & " ("
        ' Among rows with Valid false, each row that shares its badge and company with a Valid
        ' false row of another client is deleted. Both rows of such a pair go, because no dates
        ' are compared.
        lstrSQLCmd = lstrSQLCmd & " SELECT B1.InternalRef"
        lstrSQLCmd = lstrSQLCmd & " FROM BadgeHisto AS B1, BadgeHisto AS B2"
        lstrSQLCmd = lstrSQLCmd & " WHERE B1.CompanyCode=B2.CompanyCode"
        lstrSQLCmd = lstrSQLCmd & " AND B1.Valid=" & New GBasic.GBBoolean(False).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND B2.Valid=" & New GBasic.GBBoolean(False).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND B1.NumBadge=B2.NumBadge"
        lstrSQLCmd = lstrSQLCmd & " GROUP BY B1.InternalRef, B1.Client_Code, B2.Client_Code HAVING B1.Client_Code<>B2.Client_Code"
        lstrSQLCmd = lstrSQLCmd & " )"
        gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)

        ' Add new field Favourite
        gblnOpenDataBase = objGGClient.AddColumn("BadgeHisto", "Favourite", "bit not null", New GBasic.GBBoolean(False).VBtoSQL(objGGClient.BaseType))

        ' Update the field Favourite for badge used only one time
        lstrSQLCmd = " UPDATE BadgeHisto SET Favourite=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " WHERE Client_Code IN"
        lstrSQLCmd = lstrSQLCmd & " ("
        lstrSQLCmd = lstrSQLCmd & " SELECT Client_Code"
        lstrSQLCmd = lstrSQLCmd & " FROM BadgeHisto"
        lstrSQLCmd = lstrSQLCmd & " GROUP BY Client_Code HAVING COUNT(NumBadge)=1"
        lstrSQLCmd = lstrSQLCmd & ")"
        gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)

        ' Also marks the row of any client that has exactly one valid row with a ContractCode. A
        ' client with three rows, one of them valid and with a contract, gets that row marked.
        lstrSQLCmd = " UPDATE BadgeHisto SET Favourite=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " WHERE Valid=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND ContractCode IS NOT NULL"
        lstrSQLCmd = lstrSQLCmd & " AND Client_Code IN"
        lstrSQLCmd = lstrSQLCmd & " ("
        lstrSQLCmd = lstrSQLCmd & " SELECT Client_Code"
        lstrSQLCmd = lstrSQLCmd & " FROM BadgeHisto"
        lstrSQLCmd = lstrSQLCmd & " WHERE Valid=" & New GBasic.GBBoolean(True).VBtoSQL(objGGClient.BaseType)
        lstrSQLCmd = lstrSQLCmd & " AND ContractCode IS NOT NULL"
        lstrSQLCmd = lstrSQLCmd & " GROUP BY Client_Code HAVING COUNT(NumBadge)=1"
        lstrSQLCmd = lstrSQLCmd & ")"
        gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)

        ' Invoice counts default to 0 with a copy quantity of 1, the same defaults as the GData
        ' delivery-note columns.
        gblnOpenDataBase = objGGClient.AddColumn("Config", "SmallOrderInvoice", "smallint not null", "0")
        gblnOpenDataBase = objGGClient.AddColumn("Config", "BigOrderInvoice", "smallint not null", "0")
        gblnOpenDataBase = objGGClient.AddColumn("Config", "OrderInvoiceCopyQuantity", "smallint not null", "1")

        'Create Table Flex2DTATranslation
        lstrSQLCmd = "CREATE TABLE Flex2DTATranslation (FCompanyCode char(5) not null,"
        lstrSQLCmd = lstrSQLCmd & "FListCode char(5) not null,FCode char(5) not null,"
        lstrSQLCmd = lstrSQLCmd & "DListType char(5) not null, DCode char(5) not null)"
        gblnOpenDataBase = objGGClient.CreateTable(lstrSQLCmd)

        If gblnOpenDataBase Then
          lstrSQLCmd = "ALTER TABLE Flex2DTATranslation ADD CONSTRAINT Flex2DTATranslation_PK PRIMARY KEY (FCompanyCode, FListCode, FCode)"
          gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)
          objGGClient.GrantSelectGUserOnTable("Flex2DTATranslation")
        End If

        'Create Table DTA2FlexTranslation
        lstrSQLCmd = "CREATE TABLE DTA2FlexTranslation (DListType char(5) not null,"
        lstrSQLCmd = lstrSQLCmd & "DCode char(5) not null, FCompanyCode char(5) not null,"
        lstrSQLCmd = lstrSQLCmd & "FListCode char(5) not null, FCode char(5) not null)"
        gblnOpenDataBase = objGGClient.CreateTable(lstrSQLCmd)

        If gblnOpenDataBase Then
          lstrSQLCmd = "ALTER TABLE DTA2FlexTranslation ADD CONSTRAINT DTA2FlexTranslation_PK PRIMARY KEY (DListType, DCode)"
          gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)
          objGGClient.GrantSelectGUserOnTable("DTA2FlexTranslation")
        End If

        'Create Table MileHisto
        lstrSQLCmd = "CREATE TABLE MileHisto (CompanyCode char(5) not null,ClientCode char(9) not null,"
        lstrSQLCmd = lstrSQLCmd & "InternalRef float not null,CashDeskRef char(39) null,UserCompanyCode char(5) null,"
        lstrSQLCmd = lstrSQLCmd & "UserCode char(5) null,CashDeskCompanyCode char(5) null,CashDeskCode char(2) null,"
        lstrSQLCmd = lstrSQLCmd & "CashDeskModelCompanyCode char(5) null,CashDeskModelCode char(5) null,"
        lstrSQLCmd = lstrSQLCmd & "TransactionCode integer null,SaleRef float null,OperationType Byte not null,"
        lstrSQLCmd = lstrSQLCmd & "Label varchar(128) null,Quantity integer not null,InsertDate datetime not null)"
        gblnOpenDataBase = objGGClient.CreateTable(lstrSQLCmd)

        If gblnOpenDataBase Then
          lstrSQLCmd = "ALTER TABLE MileHisto ADD CONSTRAINT MileHisto_PK PRIMARY KEY (CompanyCode, ClientCode, InternalRef)"
          gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)
        End If

        If gblnOpenDataBase Then
          lstrSQLCmd = "ALTER TABLE MileHisto ADD CONSTRAINT MileHisto_FK FOREIGN KEY (CompanyCode,ClientCode) REFERENCES Client(CompanyCode,Code)"
          gblnOpenDataBase = objGGClient.ExecuteQuery(lstrSQLCmd)
          objGGClient.GrantSelectGUserOnTable("MileHisto")
        End If

      End If
      ' A new GVMDB is created and disposed on every pass.
      objGGClient.Dispose()
      objGGClient = Nothing
    Next
  End Sub

  ''' <summary>
  ''' Moves the bottom margin from GInvoicing.ini into Config.BottomMargin of each invoicing
  ''' database from GetGInvoicingDatabases that is updatable. The INI value is read once, before the
  ''' loop. '15' sets BottomMargin to 15 in every Config row, while a non-numeric value or one above
  ''' 32767 fails Short.TryParse and leaves the column null.
  ''' </summary>
  Public Sub UpdateGInvoicing()
    Dim iniGInvoicing As New GBasic.GConfig
    Dim iniOldBottomMargin As String = String.Empty

    iniGInvoicing.Init(GPath & "\Ini\GInvoicing.ini")
    iniGInvoicing.ReadString("Margin", "Bottom", "", iniOldBottomMargin)

    For Each objGInvoicing As GVMDB In GetGInvoicingDatabases(True)
      Dim Nb As Short

      If objGInvoicing.IsUpdatable(VERSION) Then
        ' New field BottomMargin
        objGInvoicing.AddColumn("Config", "BottomMargin", "int null")
        If Not String.IsNullOrEmpty(iniOldBottomMargin) Then
          Nb = 0
          If Short.TryParse(iniOldBottomMargin, Nb) Then
            objGInvoicing.ExecuteQuery("UPDATE Config set BottomMargin=" & Nb.ToString)
          End If
        End If
        objGInvoicing.SetVersionNumber(VERSION)
      End If
      ' Every returned database is disposed, whether updatable or not.
      objGInvoicing.Dispose()
    Next
  End Sub

  ''' <summary>
  ''' Adds the date and MoreInfo indexes to GSale only when a GSale DSN is found and the GVMDB's
  ''' BaseType is SQL Server; the database is opened by the DSN's name. The index results are not
  ''' checked.
  ''' </summary>
  Private Sub UpdateGSale()
    Dim gblnOpenDataBase As Boolean = False
    Dim gstrGSaleDatabaseName As String = String.Empty
    Dim gdsnGSale As New GBasic.GDsn
    Dim gvmdbGSale As New GVMDB
    Dim lstrSQLCmd As String

    If gdsnGSale.Find("GSale", gvmdbGSale.BaseType) AndAlso gvmdbGSale.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
      gblnOpenDataBase = gvmdbGSale.Init(gdsnGSale.Name)
    End If

    If gblnOpenDataBase Then
      lstrSQLCmd = "CREATE INDEX IOperation1 on SOperation(StartValidityDate)"
      gblnOpenDataBase = gvmdbGSale.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "CREATE INDEX IOperation2 on SOperation(EndValidityDate)"
      gblnOpenDataBase = gvmdbGSale.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "CREATE INDEX IOperation3 on SOperation(OperationDate)"
      gblnOpenDataBase = gvmdbGSale.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "CREATE INDEX IMoreInfo1 on SSaleMoreInfo(CompanyCode, SCashState_InternalRef, SOperation_InternalRef)"
      gblnOpenDataBase = gvmdbGSale.ExecuteQuery(lstrSQLCmd)

      lstrSQLCmd = "CREATE INDEX IMoreInfo2 on SSaleMoreInfo(Code,Info)"
      gblnOpenDataBase = gvmdbGSale.ExecuteQuery(lstrSQLCmd)

    End If
    gvmdbGSale.Dispose()
  End Sub

  ''' <summary>
  ''' For every ActionPad row, cleans up the XMLDescription, swaps old action ids for new ones and
  ''' writes back only rows that changed. Text that doesn't both start with &lt; and end with &gt;
  ''' is trimmed and cut from the first &lt; to the last &gt;, unless it is exactly Empty, and it
  ''' then counts as changed. Each dictionary key is searched as Key="ActionId;key; ignoring case,
  ''' and the match is replaced with the mapped id. Keys serve as regular expression patterns, so
  ''' they must not contain regex metacharacters.
  ''' </summary>
  Private Sub UpdateActionPadActionId(actionIdsToUpdate As Dictionary(Of String, String), gDataGVMDB As GVMDB)
    Dim strSQLCmd As String
    Dim rdoCurrentSet As GBasic.GMDBResultSet = Nothing
    Dim lintRecordCount As Integer = 0

    strSQLCmd = "SELECT * FROM [ActionPad]"
    If (gDataGVMDB.ExecuteQueryWithResult(strSQLCmd, rdoCurrentSet, lintRecordCount)) Then
      ' With no rows, the result set is closed and nothing more happens.
      If (lintRecordCount <= 0) Then
        rdoCurrentSet.Close()
        Return
      End If

      While Not rdoCurrentSet.EOF
        Dim xmlDescriptionUpdated As Boolean = False
        Dim xmlDescriptionValue As String = GBasic.GBString.ConvertFromSQL(rdoCurrentSet.rdoColumns("XMLDescription").Value)

        If Not xmlDescriptionValue.StartsWith("<") OrElse Not xmlDescriptionValue.EndsWith(">") Then
          If Not String.Compare(xmlDescriptionValue, "Empty") = 0 Then
            xmlDescriptionUpdated = True
            xmlDescriptionValue = xmlDescriptionValue.Trim()
            Dim xmlStartIndex As Integer = xmlDescriptionValue.IndexOf("<")
            Dim xmlEndIndex As Integer = xmlDescriptionValue.LastIndexOf(">")
            ' If there is no < before a >, the trimmed text is kept and still written back.
            If xmlStartIndex >= 0 AndAlso xmlEndIndex > xmlStartIndex Then
              xmlDescriptionValue = xmlDescriptionValue.Substring(xmlStartIndex, xmlEndIndex - xmlStartIndex + 1)
            End If
          End If
        End If
        For Each actionIdsToUpdateKey As String In actionIdsToUpdate.Keys
          Dim valueToSearch As String = "Key=""ActionId;" & actionIdsToUpdateKey & ";"
          If ContainsCaseInsensitive(xmlDescriptionValue, valueToSearch) Then
            ' With the mapping UpdateGData passes, Key="ActionId;printreceiptoftransaction;x
            ' becomes Key="ActionId;PrintReducedInvoiceOfTransaction;x.
            xmlDescriptionValue = System.Text.RegularExpressions.Regex.Replace(xmlDescriptionValue, valueToSearch, "Key=""ActionId;" & actionIdsToUpdate(actionIdsToUpdateKey) & ";", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            xmlDescriptionUpdated = True
          End If
        Next
        If xmlDescriptionUpdated Then
          ' The row is addressed by CompanyCode and Code, both taken from the current row.
          strSQLCmd = "UPDATE [ActionPad] SET [XMLDescription]" & GBasic.GBString.VBtoSQLEgal(xmlDescriptionValue)
          strSQLCmd &= " WHERE [CompanyCode]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(rdoCurrentSet.rdoColumns("CompanyCode").Value))
          strSQLCmd &= " AND [Code]" & GBasic.GBString.VBtoSQLEgal(GBasic.GBString.ConvertFromSQL(rdoCurrentSet.rdoColumns("Code").Value))
          gDataGVMDB.ExecuteQuery(strSQLCmd)
        End If
        rdoCurrentSet.MoveNext()
      End While

      If rdoCurrentSet IsNot Nothing Then
        rdoCurrentSet.Close()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Deletes the ReportsPad, AlphaKeyboardPad and NumericKeyboardPad rows for every company;
  ''' UpdateGData calls it after the action id rewrite.
  ''' </summary>
  Private Sub DeleteOldActionPad(gDataGVMDB As GVMDB)
    Dim strSQLCmd As String

    strSQLCmd = "DELETE FROM [ActionPad] WHERE Code='ReportsPad'"
    gDataGVMDB.ExecuteQuery(strSQLCmd)

    strSQLCmd = "DELETE FROM [ActionPad] WHERE Code='AlphaKeyboardPad'"
    gDataGVMDB.ExecuteQuery(strSQLCmd)

    strSQLCmd = "DELETE FROM [ActionPad] WHERE Code='NumericKeyboardPad'"
    gDataGVMDB.ExecuteQuery(strSQLCmd)
  End Sub

End Module
