''' <summary>
''' Upgrades the program's databases and installed files to version 8.0.0, one routine per database,
''' run in a fixed order by Conversion_08_00_00. Most routines read a database path from an ini
''' file, open it through GVMDB, return when it cannot be opened, then run statements whose Boolean
''' results go into Found for the If blocks that follow. The main change makes keys company-scoped:
''' a *_CompanyCode column is added with a default, then keys and indexes are dropped and rebuilt to
''' include it. UpdateGData runs first and fills DefaultCompanyCode, which later routines use;
''' client codes are widened to nine characters in several databases.
''' </summary>
Module Convert_08_00_00
    ''' <summary>
    ''' Version tag handed to IsUpdatable and SetVersionNumber by UpdateGInvoicing, UpdateGGClient,
    ''' UpdateGAccount, UpdateGCard and UpdateGGRental, and written without a check by
    ''' UpdateGSharedData. Where IsUpdatable returns False for this tag, those routines leave the
    ''' database untouched apart from disposing it.
    ''' </summary>
    Private Const VERSION = "8.0.0"
    ''' <summary>
    ''' Company code shared between routines. UpdateGData sets it from the first row its Company
    ''' query returns; UpdateGStock, UpdateGGClient, UpdateGGRental and UpdateGSharedData exit at
    ''' once while it is empty, and UpdateGSDControl uses it as a column default without that check,
    ''' so all of them must run after UpdateGData. Several routines declare a local with the same
    ''' name that hides this field inside them.
    ''' </summary>
    Private DefaultCompanyCode As New GBasic.GBString

    ''' <summary>
    ''' Holds the values of the one Config row that UpdateGData writes into the GData database right
    ''' after creating the Config table. Its ten fields mirror that table's ten columns; UpdateGData
    ''' fills each from the Parameters section of GData.ini and then calls AddNew once.
    ''' </summary>
    Friend Class GDataGConfig
        ''' <summary>
        ''' Each *_CompanyCode and *_Code pair forms one composite reference. UpdateGData sets every
        ''' company part to DefaultCompanyCode, which is what lets the row satisfy the Config1_FK,
        ''' Config2_FK and Config3_FK keys it adds towards TCurrency and PaymentType.
        ''' </summary>
        Public MainCurrency_CompanyCode As New GBasic.GBString
        Public MainCurrency_Code As New GBasic.GBString
        Public TermPayment_CompanyCode As New GBasic.GBString
        Public TermPayment_Code As New GBasic.GBString
        Public CashPayment_CompanyCode As New GBasic.GBString
        Public CashPayment_Code As New GBasic.GBString
        ''' <summary>
        ''' The two flags and the two dates are rendered through overloads that take MDB.BaseType,
        ''' so their SQL text follows the engine the connection reports, while the six string codes
        ''' use the plain VBtoSQL.
        ''' </summary>
        Public UseControlTicketNumber As New GBasic.GBBoolean
        Public NewFontsCodingUnit As New GBasic.GBBoolean
        ''' <summary>
        ''' Filled by GConfig.ReadDate, which UpdateGData calls without a default value, unlike the
        ''' other fields whose reads all supply one.
        ''' </summary>
        Public StartDate As New GBasic.GBDate
        Public EndDate As New GBasic.GBDate

        ''' <summary>
        ''' Builds a single INSERT for the Config table by concatenating each field's SQL text and
        ''' returns ExecuteQuery's success flag. The column list and the VALUES list are written in
        ''' the same order, so a new field has to be added at the same position in both or values
        ''' land in the wrong columns. UpdateGData discards the returned value, so a failed insert
        ''' leaves Config empty without stopping the upgrade.
        ''' </summary>
        Public Function AddNew(ByVal MDB As GVMDB) As Boolean
            Dim SQL As String
            SQL = "INSERT INTO Config(MainCurrency_CompanyCode,MainCurrency_Code,TermPayment_CompanyCode,TermPayment_Code,CashPayment_CompanyCode,CashPayment_Code,UseControlTicketNumber,NewFontsCodingUnit,StartDate,EndDate)"
            SQL &= "VALUES (" & Me.MainCurrency_CompanyCode.VBtoSQL
            SQL &= "," & Me.MainCurrency_Code.VBtoSQL
            SQL &= "," & Me.TermPayment_CompanyCode.VBtoSQL
            SQL &= "," & Me.TermPayment_Code.VBtoSQL
            SQL &= "," & Me.CashPayment_CompanyCode.VBtoSQL
            SQL &= "," & Me.CashPayment_Code.VBtoSQL
            SQL &= "," & Me.UseControlTicketNumber.VBtoSQL(MDB.BaseType)
            SQL &= "," & Me.NewFontsCodingUnit.VBtoSQL(MDB.BaseType)
            SQL &= "," & Me.StartDate.DateVBtoSQL(MDB.BaseType)
            SQL &= "," & Me.EndDate.DateVBtoSQL(MDB.BaseType)
            SQL &= ")"
            Return MDB.ExecuteQuery(SQL)
        End Function
    End Class

    ''' <summary>
    ''' Runs every 8.0.0 step, writing a trace label before each. UpdateGData must stay first
    ''' because it fills DefaultCompanyCode, which UpdateGStock, UpdateGSDControl, UpdateGGClient,
    ''' UpdateGGRental and UpdateGSharedData read. The steps return nothing, so a step that does
    ''' nothing or fails part-way does not stop the ones after it.
    ''' </summary>
    Sub Conversion_08_00_00()
        ' Each Trace call names the step about to start, so the last label written shows which
        ' step was running if the conversion stops.
        MainGVersion.Trace("UpdateGData")
        UpdateGData()
        MainGVersion.Trace("UpdateGStock")
        UpdateGStock()
        MainGVersion.Trace("UpdateGGImport")
        UpdateGGImport()
        MainGVersion.Trace("UpdateGGExport")
        UpdateGGExport()
        MainGVersion.Trace("UpdateGInvoicing")
        UpdateGInvoicing()
        MainGVersion.Trace("UpdateGDCBlock")
        UpdateGDCBlock()
        MainGVersion.Trace("UpdateGDCComm")
        UpdateGDCComm()
        MainGVersion.Trace("UpdateGDCReservation")
        UpdateGDCReservation()
        MainGVersion.Trace("UpdateGDCRide")
        UpdateGDCRide()
        MainGVersion.Trace("UpdateGSDControl")
        UpdateGSDControl()
        MainGVersion.Trace("InstallGDTA")
        ' InstallGDTA only copies model files into place; it opens no database.
        InstallGDTA()
        MainGVersion.Trace("UpdateGGClient")
        UpdateGGClient()
        MainGVersion.Trace("UpdateGAccount")
        UpdateGAccount()
        MainGVersion.Trace("UpdateGCard")
        UpdateGCard()
        MainGVersion.Trace("UpdateGGRental")
        UpdateGGRental()
        MainGVersion.Trace("UpdateGSale")
        ' The only step given a path: UpdateGSale scans GPath\DB and, recursively, every
        ' subdirectory under it.
        UpdateGSale(MainGVersion.GPath & "\DB")
        MainGVersion.Trace("Install GICSector")
        ' Copies the GICSector model files and edits the database that GSafe.ini names; it does
        ' not depend on DefaultCompanyCode.
        InstallGICSector()
        MainGVersion.Trace("UpdateGSharedData")
        UpdateGSharedData()
        MainGVersion.Trace("AddNewCashDeskService")
        ' Last step: adds the SNewCashDesk service to GSAFE.MDB and links it to five workstation
        ' types.
        AddNewCashDeskService()
    End Sub

    ''' <summary>
    ''' Moves each Article's ticket reference out of the Article table into a new ArticleTicket
    ''' table, one row per article, and then drops the three ticket columns from Article. Nothing
    ''' happens when UpdateGData found no company, when GStock.ini names no database, or when the
    ''' database cannot be opened or its version read.
    ''' </summary>
    Private Sub UpdateGStock()
        ' DefaultCompanyCode is not used further down; this check only ties the step to
        ' UpdateGData having read a company.
        If DefaultCompanyCode.Value = "" Then Exit Sub
        Dim TicketCompanyCode, TicketCode As GBasic.GBString
        Dim ArticleCode, CompanyCode As GBasic.GBString
        Dim TicketMinUnit As Integer
        Dim RSet1 As GBasic.GMDBResultSet
        Dim SQL As String
        Dim Found As Boolean
        Dim RecordCount As Integer
        Dim VersionNumber As String
        Dim MDB As New GVMDB

        VersionNumber = ""
        ' Mise a jour de la base de donnees cliente
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GStock.ini")
        Found = GConfig.ReadString("Database", "GStock", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        ' GetVersionNumber serves here only as a check that the database answers; VersionNumber
        ' itself is never compared.
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        ' MDB was created with New before Init, so the failure path disposes it before leaving,
        ' and the normal path disposes it at the end.
        If Not Found Then MDB.Dispose() : Exit Sub

        RSet1 = Nothing
        TicketCompanyCode = New GBasic.GBString
        TicketCode = New GBasic.GBString
        ArticleCode = New GBasic.GBString
        CompanyCode = New GBasic.GBString

        ' ArticleTicket is keyed on article company, article code, ticket company, ticket code and
        ' TicketMinUnit, so one article could hold several ticket links, although the copy below
        ' writes exactly one per Article row. SaleFlowType is not null and has no default, so
        ' every insert must supply it.
        SQL = "CREATE TABLE ArticleTicket (" & _
        "Article_CompanyCode char(5) not null," & _
        "Article_Code char(5) not null," & _
        "TicketCompanyCode char(5) not null," & _
        "TicketCode char(3) not null," & _
        "TicketMinUnit smallint not null," & _
        "SaleFlowType int not null" & _
        ")"
        ' The results of the three DDL statements are never tested; only the SELECT further down
        ' decides whether rows are copied and the old columns dropped.
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE ArticleTicket " & _
            "ADD CONSTRAINT ArticleTicket_PK PRIMARY KEY (" & _
                "Article_CompanyCode,Article_Code,TicketCompanyCode,TicketCode,TicketMinUnit)"
        Found = MDB.ExecuteQuery(SQL)
        ' The foreign key is added before the copy, so every inserted row must match an existing
        ' article; this holds because each row is built from an Article row itself.
        SQL = "ALTER TABLE ArticleTicket " & _
            "ADD CONSTRAINT ArticleTicket1_FK FOREIGN KEY (" & _
                "Article_CompanyCode,Article_Code) REFERENCES Article(CompanyCode,Code)"
        Found = MDB.ExecuteQuery(SQL)

        ' The copy and the column drops both sit under this SELECT's result, so if the three
        ' ticket columns are already gone and the query fails, neither the copy nor the drops run
        ' again.
        SQL = "SELECT CompanyCode, Code, TicketCompanyCode, TicketCode, TicketMinUnit"
        SQL += " FROM Article"
        Found = MDB.ExecuteQueryWithResult(SQL, RSet1, RecordCount)
        If Found Then
            ' Worked example: an Article row with CompanyCode C1, Code A1, TicketCompanyCode C2,
            ' TicketCode T1 and TicketMinUnit 3 becomes the ArticleTicket row (C1, A1, C2, T1, 3,
            ' 0).
            While Not RSet1.EOF
                ArticleCode.SQLToVB(RSet1.rdoColumns("Code").Value)
                CompanyCode.SQLToVB(RSet1.rdoColumns("CompanyCode").Value)
                TicketCompanyCode.SQLToVB(RSet1.rdoColumns("TicketCompanyCode").Value)
                TicketCode.SQLToVB(RSet1.rdoColumns("TicketCode").Value)
                ' TicketMinUnit is held as an Integer and appended as a bare number, while the
                ' four codes pass through VBtoSQL.
                TicketMinUnit = RSet1.rdoColumns("TicketMinUnit").Value
                SQL = "INSERT INTO ArticleTicket(Article_CompanyCode,Article_Code,TicketCompanyCode,TicketCode,TicketMinUnit,SaleFlowType)"
                SQL &= "VALUES (" & CompanyCode.VBtoSQL
                SQL &= "," & ArticleCode.VBtoSQL
                SQL &= "," & TicketCompanyCode.VBtoSQL
                SQL &= "," & TicketCode.VBtoSQL
                SQL &= "," & TicketMinUnit
                ' Every copied row gets SaleFlowType 0, since the column has no default.
                SQL += ",0"
                SQL += ")"
                ' The insert result is overwritten on the next pass, so the loop moves to the next
                ' article whether or not this row was written.
                Found = MDB.ExecuteQuery(SQL)
                RSet1.MoveNext()
            End While
            ' The result set is closed before the drops, which alter the Article table it was
            ' reading.
            If Not RSet1 Is Nothing Then RSet1.Close()
            ' The drops come after the whole loop, so every row has been read while the old
            ' columns still exist; moving any drop above the loop would lose the ticket references
            ' of the rows not yet read.
            Found = MDB.DropColumn("Article", "TicketCompanyCode")
            Found = MDB.DropColumn("Article", "TicketCode")
            Found = MDB.DropColumn("Article", "TicketMinUnit")

        End If

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Installs the GICSector model database and ini, deletes the GDCSector database and ini, and
    ''' then, in the database GSafe.ini names, removes two services and relabels a third. It makes
    ''' no version check, so the database statements run on every pass that opens the database.
    ''' </summary>
    Private Sub InstallGICSector()
        Dim Found As Boolean
        Dim DataBasePath As String
        Dim GConfig As GBasic.GConfig
        Dim MDB As GVMDB

        MainGVersion.CopyModel("DB", "GICSector.mdb")
        MainGVersion.CopyModel("INI", "GICSector.ini")

        Try
            ' Both deletes share one Try: if the first throws, the second is skipped and the error
            ' is dropped. File.Delete raises no error for a file that is simply absent, so a
            ' second pass goes through quietly.
            System.IO.File.Delete(MainGVersion.GPath & "\DB\GDCSector.mdb")
            System.IO.File.Delete(MainGVersion.GPath & "\INI\GDCSector.ini")
        Catch ex As Exception
        End Try

        DataBasePath = ""

        MDB = New GVMDB
        GConfig = New GBasic.GConfig
        GConfig.Init(MainGVersion.GPath & "\ini\GSafe.ini")
        Found = GConfig.ReadString("Database", "GSafe", "", DataBasePath)
        ' The three statements below run only when GSafe.ini names a path and Init succeeds.
        If Found Then Found = MDB.Init(DataBasePath)

        If Found Then

            ' UserService rows naming the two services are removed first, so no UserService row is
            ' left naming a Service code that the next statement deletes.
            Found = MDB.ExecuteQuery("DELETE FROM UserService WHERE Service_Code='SGDPeriodGroupContract' OR Service_Code='SGDPeriodGroupContractUpd'")
            Found = MDB.ExecuteQuery("DELETE FROM Service WHERE Code='SGDPeriodGroupContract' OR Code='SGDPeriodGroupContractUpd'")
            Found = MDB.ExecuteQuery("UPDATE Service SET Label='Suivis Excel D3V' WHERE Code='SFSectorContract'")

        End If
        ' Dispose is reached whether or not Init succeeded, so MDB is released on both paths.
        MDB.Dispose()

    End Sub

    ''' <summary>
    ''' Adds company-code columns to the GDCRide contract tables and moves each contract's
    ''' IPriceGroup and RPriceGroup pair out of Contract into a new ContractPriceGroupLink table.
    ''' The company code used for defaults and backfills is read from this database's own Contract
    ''' table, not from the module field.
    ''' </summary>
    Private Sub UpdateGDCRide()
        Dim MDB As GVMDB
        Dim Found As Boolean
        Dim VersionNumber As String
        ' This local hides the module-level DefaultCompanyCode and is filled from Contract in this
        ' database only.
        Dim DefaultCompanyCode As GBasic.GBString
        Dim RSet As GBasic.GMDBResultSet
        Dim SQL As String
        Dim RecordCount As Integer

        ' Mise a jour de la base de donnees cliente
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GDCRide.ini")
        Found = GConfig.ReadString("Database", "GDCRide", "", DataBasePath)
        MDB = New GVMDB
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        DefaultCompanyCode = New GBasic.GBString
        RSet = Nothing
        ' Only the first contract is read; RecordCount then decides whether any backfill or
        ' default is applied. Example: with three contracts RecordCount is 3 and the first row's
        ' company code fills every column below; with an empty Contract table RecordCount is 0,
        ' the columns are added and nothing is filled.
        SQL = "SELECT CompanyCode from Contract"
        Found = MDB.ExecuteQueryWithResult(SQL, RSet, RecordCount)
        If Found Then
            If RecordCount > 0 Then
                ' No MoveNext is called, so this is the first row returned; the SELECT has no
                ' ORDER BY, so with several companies the engine's row order decides which code is
                ' used.
                DefaultCompanyCode.SQLToVB(RSet.rdoColumns("CompanyCode").Value)
            End If
        End If
        ' Closed whether or not the query succeeded; IsNothing covers the case where no result set
        ' came back.
        If Not IsNothing(RSet) Then RSet.Close()

        Found = MDB.AddColumn("Contract", " InvoiceMode", "smallint not null", "0")
        ' The backfill below is gated only on this AddColumn; the InvoiceMode column added just
        ' before gets its own default of 0.
        Found = MDB.AddColumn("Contract", "PrivPG_CompanyCode", "char(5) null")
        If Found Then
            If RecordCount > 0 Then
                ' Only contracts with a privileged price group receive a company part; the others
                ' keep NULL, as they have no reference to qualify.
                SQL = "UPDATE Contract SET PrivPG_CompanyCode=" & DefaultCompanyCode.VBtoSQL
                SQL &= " WHERE PrivilegedPriceGroup IS NOT NULL"
                Found = MDB.ExecuteQuery(SQL)
            End If
        End If

        ' When Contract has rows, the new not-null column is filled with the contract company code
        ' on every existing ContractPriceGroup row; with no contracts there is no code to use, so
        ' no default is passed.
        If RecordCount > 0 Then
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Else
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null")
        End If

        ' Found here is the ContractPriceGroup AddColumn result. The old key is dropped first
        ' because the rebuilt key, which adds PriceGroup_CompanyCode, reuses the name
        ' ContractPriceGroup_PK.
        If Found Then
            SQL = "ALTER TABLE ContractPriceGroup DROP CONSTRAINT ContractPriceGroup_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY "
            SQL &= " (CompanyCode, Contract_Code,PriceGroup_CompanyCode,PriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' The link table takes over the IPriceGroup and RPriceGroup pairs that Contract kept in
        ' four columns of its own, each group identified by company code and code.
        SQL = "CREATE TABLE ContractPriceGroupLink ( CompanyCode char(5) not null, Contract_Code char(5) not null,"
        SQL &= "IPriceGroup_CompanyCode char(5) not null, IPriceGroup_Code char(5) not null, RPriceGroup_CompanyCode char(5) not null,"
        SQL &= "RPriceGroup_Code char(5) not null)"
        Found = MDB.ExecuteQuery(SQL)

        ' Everything up to the matching End If depends on the table having just been created, so
        ' on a pass where it already exists no copy and no column drop is repeated.
        If Found Then
            ' The grant result is overwritten by the next statement, so the key and copy run
            ' whatever it returns.
            Found = MDB.GrantSelectGUserOnTable("ContractPriceGroupLink")

            ' Keyed on the contract and its IPriceGroup pair; the copy below inserts at most one
            ' row per contract, so it cannot break this key.
            SQL = "ALTER TABLE ContractPriceGroupLink ADD CONSTRAINT ContractPriceGroupLink_PK PRIMARY KEY "
            SQL &= "(CompanyCode, Contract_Code,IPriceGroup_CompanyCode,IPriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)


            SQL = "ALTER TABLE ContractPriceGroupLink ADD CONSTRAINT ContractPriceGroupLink_FK FOREIGN KEY "
            SQL &= "(CompanyCode, Contract_Code) REFERENCES Contract(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            ' Copies the pairs of every contract whose IPriceGroup_CompanyCode is set. Example: a
            ' contract with both pairs filled yields one link row carrying both; a contract with
            ' IPriceGroup_CompanyCode NULL yields none.
            SQL = "INSERT INTO ContractPriceGroupLink (CompanyCode, Contract_Code,IPriceGroup_CompanyCode,IPriceGroup_Code,RPriceGroup_CompanyCode,RPriceGroup_Code) "
            SQL &= "SELECT CompanyCode, Code,IPriceGroup_CompanyCode,IPriceGroup_Code,RPriceGroup_CompanyCode,RPriceGroup_Code FROM Contract"
            SQL &= " WHERE IPriceGroup_CompanyCode is not null"
            Found = MDB.ExecuteQuery(SQL)

            ' The four source columns are dropped only when the copy succeeded, so a failed copy
            ' leaves the pairs in Contract.
            If Found Then
                Found = MDB.DropColumn("Contract", "IPriceGroup_CompanyCode")
                Found = MDB.DropColumn("Contract", "IPriceGroup_Code")
                Found = MDB.DropColumn("Contract", "RPriceGroup_CompanyCode")
                Found = MDB.DropColumn("Contract", "RPriceGroup_Code")
            End If

        End If

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Adds Tax_CompanyCode to the GDCReservation Contract table and fills it, on rows with a
    ''' TaxCode, with the company code of the first contract read.
    ''' </summary>
    Private Sub UpdateGDCReservation()
        Dim MDB As GVMDB
        Dim Found As Boolean
        Dim VersionNumber As String
        ' Local that hides the module field; it is filled from this database's Contract table.
        Dim DefaultCompanyCode As GBasic.GBString
        Dim RSet As GBasic.GMDBResultSet
        Dim SQL As String
        Dim RecordCount As Integer

        ' Mise a jour de la base de donnees cliente
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GDCReservation.ini")
        Found = GConfig.ReadString("Database", "GDCReservation", "", DataBasePath)
        MDB = New GVMDB
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        DefaultCompanyCode = New GBasic.GBString
        RSet = Nothing
        SQL = "SELECT CompanyCode from Contract"
        ' RecordCount gates the backfill: with an empty Contract table there is nothing to fill
        ' and no company code to fill it with.
        Found = MDB.ExecuteQueryWithResult(SQL, RSet, RecordCount)
        If Found Then
            If RecordCount > 0 Then
                DefaultCompanyCode.SQLToVB(RSet.rdoColumns("CompanyCode").Value)
            End If
        End If
        If Not IsNothing(RSet) Then RSet.Close()

        Found = MDB.AddColumn("Contract", "Tax_CompanyCode", "char(5) null")
        If Found Then
            If RecordCount > 0 Then
                SQL = "UPDATE Contract SET Tax_CompanyCode=" & DefaultCompanyCode.VBtoSQL
                ' Rows without a TaxCode keep NULL, so the company part is set only where a tax
                ' reference exists.
                SQL &= " WHERE TaxCode IS NOT NULL"
                Found = MDB.ExecuteQuery(SQL)
            End If
        End If

        MDB.Dispose()

    End Sub

    ''' <summary>
    ''' Adds Currency_CompanyCode and PriceGroup_CompanyCode to GDCComm's Contract table and fills
    ''' each where its matching code is set, then adds PriceGroup_CompanyCode to ContractPriceGroup.
    ''' The fill value is the first contract's company code; with no contracts only the columns are
    ''' added.
    ''' </summary>
    Private Sub UpdateGDCComm()
        Dim MDB As GVMDB
        Dim Found As Boolean
        Dim VersionNumber As String
        ' Local that hides the module field; it is filled from this database's Contract table.
        Dim DefaultCompanyCode As GBasic.GBString
        Dim RSet As GBasic.GMDBResultSet
        Dim SQL As String
        Dim RecordCount As Integer

        ' Mise a jour de la base de donnees cliente
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GDCComm.ini")
        Found = GConfig.ReadString("Database", "GDCComm", "", DataBasePath)
        MDB = New GVMDB
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        DefaultCompanyCode = New GBasic.GBString
        RSet = Nothing
        SQL = "SELECT CompanyCode from Contract"
        Found = MDB.ExecuteQueryWithResult(SQL, RSet, RecordCount)
        If Found Then
            If RecordCount > 0 Then
                DefaultCompanyCode.SQLToVB(RSet.rdoColumns("CompanyCode").Value)
            End If
        End If
        If Not IsNothing(RSet) Then RSet.Close()

        Found = MDB.AddColumn("Contract", "Currency_CompanyCode", "char(5) null")
        ' Found after this call reflects only the PriceGroup_CompanyCode AddColumn, and both
        ' backfills below run on that result alone.
        Found = MDB.AddColumn("Contract", "PriceGroup_CompanyCode", "char(5) null")
        If Found Then
            If RecordCount > 0 Then
                ' Each update touches only rows whose matching code is set: CurrencyCode for the
                ' currency part, PrivilegedPriceGroup for the price-group part.
                SQL = "UPDATE Contract SET Currency_CompanyCode=" & DefaultCompanyCode.VBtoSQL
                SQL &= " WHERE CurrencyCode IS NOT NULL"
                Found = MDB.ExecuteQuery(SQL)
                SQL = "UPDATE Contract SET PriceGroup_CompanyCode=" & DefaultCompanyCode.VBtoSQL
                SQL &= " WHERE PrivilegedPriceGroup IS NOT NULL"
                Found = MDB.ExecuteQuery(SQL)
            End If
        End If

        ' Same choice as in UpdateGDCRide: the contract company code as default when contracts
        ' exist, no default otherwise.
        If RecordCount > 0 Then
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Else
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null")
        End If

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Gives GDCBlock's Contract, ContractDiscount, ContractPriceGroup and ContractPGInvoicing
    ''' tables a company-code column, filled from the first contract's company code, and rebuilds
    ''' the primary keys of the last two to include the new column.
    ''' </summary>
    Private Sub UpdateGDCBlock()
        Dim MDB As GVMDB
        Dim Found As Boolean
        Dim VersionNumber As String
        ' Local that hides the module field; it is filled from this database's Contract table.
        Dim DefaultCompanyCode As GBasic.GBString
        Dim RSet As GBasic.GMDBResultSet
        Dim SQL As String
        Dim RecordCount As Integer

        ' Mise a jour de la base de donnees cliente
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GDCBlock.ini")
        Found = GConfig.ReadString("Database", "GDCBlock", "", DataBasePath)
        MDB = New GVMDB
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        DefaultCompanyCode = New GBasic.GBString
        RSet = Nothing
        SQL = "SELECT CompanyCode from Contract"
        Found = MDB.ExecuteQueryWithResult(SQL, RSet, RecordCount)
        If Found Then
            If RecordCount > 0 Then
                DefaultCompanyCode.SQLToVB(RSet.rdoColumns("CompanyCode").Value)
            End If
        End If
        If Not IsNothing(RSet) Then RSet.Close()

        ' Contract.PriceGroup_CompanyCode is nullable and filled only where PrivilegedPriceGroup
        ' is set and contracts exist.
        Found = MDB.AddColumn("Contract", "PriceGroup_CompanyCode", "char(5) null")
        If Found Then
            If RecordCount > 0 Then
                SQL = "UPDATE Contract SET PriceGroup_CompanyCode=" & DefaultCompanyCode.VBtoSQL
                SQL &= " WHERE PrivilegedPriceGroup IS NOT NULL"
                Found = MDB.ExecuteQuery(SQL)
            End If
        End If

        ' TCurrency_CompanyCode qualifies the currency in ContractDiscount; existing discount rows
        ' receive the default only when Contract had rows.
        If RecordCount > 0 Then
            Found = MDB.AddColumn("ContractDiscount", "TCurrency_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Else
            Found = MDB.AddColumn("ContractDiscount", "TCurrency_CompanyCode", "char(5) not null")
        End If

        If RecordCount > 0 Then
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Else
            Found = MDB.AddColumn("ContractPriceGroup", "PriceGroup_CompanyCode", "char(5) not null")
        End If

        ' Tested against the ContractPriceGroup AddColumn just above; the old key is dropped first
        ' because the rebuilt key keeps the same name.
        If Found Then
            SQL = "ALTER TABLE ContractPriceGroup DROP CONSTRAINT ContractPriceGroup_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY "
            SQL &= " (CompanyCode,Contract_Code,PriceGroup_CompanyCode, PriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        If RecordCount > 0 Then
            Found = MDB.AddColumn("ContractPGInvoicing", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Else
            Found = MDB.AddColumn("ContractPGInvoicing", "PriceGroup_CompanyCode", "char(5) not null")
        End If

        ' Same rebuild for ContractPGInvoicing, tested against its own AddColumn, so one table's
        ' failure does not stop the other's rebuild.
        If Found Then
            SQL = "ALTER TABLE ContractPGInvoicing DROP CONSTRAINT ContractPGInvoicing_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractPGInvoicing ADD CONSTRAINT ContractPGInvoicing_PK PRIMARY KEY "
            SQL &= " (CompanyCode,Contract_Code,PriceGroup_CompanyCode, PriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Upgrades the GGExport database: adds CultureName to Batch, removes ArchiveOnce, and changes
    ''' four flag columns to int by copying them through a temporary column.
    ''' </summary>
    Private Sub UpdateGGExport()
        Dim Found As Boolean
        Dim DataBasePath As String = ""
        Dim GConfig As New GBasic.GConfig
        Dim MDB As New GVMDB
        Dim VersionNumber As String

        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GGExport.ini")
        Found = GConfig.ReadString("Database", "GGExport", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        ' CultureName is nullable with no default, so existing batches get NULL.
        Found = MDB.AddColumn("Batch", "CultureName", "varchar(32) null")
        Found = MDB.DropColumn("Batch", "ArchiveOnce")
        'Convert Bool into Enum
        Found = MDB.AddColumn("Line", "temp", "smallint null")
        ' The type is changed by copying. Values go to temp, the column is dropped and
        ' re-added as int, then the values are copied back. Between the drop and the copy
        ' back, temp holds the only copy of the values, so these six steps must keep this
        ' order with temp dropped last, and each runs only when the one before succeeded.
        If Found Then Found = MDB.ExecuteQuery("UPDATE Line SET temp=TypeExp")
        If Found Then Found = MDB.DropColumn("Line", "TypeExp")
        If Found Then Found = MDB.AddColumn("Line", "TypeExp", "int not null", "0")
        If Found Then Found = MDB.ExecuteQuery("UPDATE Line SET TypeExp=temp")
        If Found Then Found = MDB.DropColumn("Line", "temp")

        ' Same six-step change for TableExp.TypeExp; this chain starts from its own AddColumn, so
        ' a failure in the Line chain does not stop it.
        Found = MDB.AddColumn("TableExp", "temp", "smallint null")
        If Found Then Found = MDB.ExecuteQuery("UPDATE TableExp SET temp=TypeExp")
        If Found Then Found = MDB.DropColumn("TableExp", "TypeExp")
        If Found Then Found = MDB.AddColumn("TableExp", "TypeExp", "int not null", "0")
        If Found Then Found = MDB.ExecuteQuery("UPDATE TableExp SET TypeExp=temp")
        If Found Then Found = MDB.DropColumn("TableExp", "temp")

        ' RefInfo.Flag goes through the same chain. Traced for one row with Flag 1: temp becomes
        ' 1, Flag is dropped and re-added holding 0, Flag is set back to 1, and temp is removed.
        Found = MDB.AddColumn("RefInfo", "temp", "smallint null")
        If Found Then Found = MDB.ExecuteQuery("UPDATE RefInfo SET temp=Flag")
        If Found Then Found = MDB.DropColumn("RefInfo", "Flag")
        If Found Then Found = MDB.AddColumn("RefInfo", "Flag", "int not null", "0")
        If Found Then Found = MDB.ExecuteQuery("UPDATE RefInfo SET Flag=temp")
        If Found Then Found = MDB.DropColumn("RefInfo", "temp")

        ' Same chain for RefCriteria.Flag; a chain that stops part-way leaves its temp column on
        ' that table.
        Found = MDB.AddColumn("RefCriteria", "temp", "smallint null")
        If Found Then Found = MDB.ExecuteQuery("UPDATE RefCriteria SET temp=Flag")
        If Found Then Found = MDB.DropColumn("RefCriteria", "Flag")
        If Found Then Found = MDB.AddColumn("RefCriteria", "Flag", "int not null", "0")
        If Found Then Found = MDB.ExecuteQuery("UPDATE RefCriteria SET Flag=temp")
        If Found Then Found = MDB.DropColumn("RefCriteria", "temp")

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Applies to the GGImport database the Batch.CultureName column and, for Line.TypeImp, the
    ''' temp-column type change used in UpdateGGExport.
    ''' </summary>
    Private Sub UpdateGGImport()
        Dim Found As Boolean
        Dim DataBasePath As String = ""
        Dim GConfig As New GBasic.GConfig
        Dim MDB As New GVMDB
        Dim VersionNumber As String

        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GGImport.ini")
        Found = GConfig.ReadString("Database", "GGImport", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        Found = MDB.AddColumn("Batch", "CultureName", "varchar(32) null")
        'Convert Bool into Enum
        Found = MDB.AddColumn("Line", "temp", "smallint null")
        ' Steps run in the order copy to temp, drop, re-add as int with 0, copy back, drop temp,
        ' each only if the one before succeeded, so the values are never left only in a dropped
        ' column.
        If Found Then Found = MDB.ExecuteQuery("UPDATE Line SET temp=TypeImp")
        If Found Then Found = MDB.DropColumn("Line", "TypeImp")
        If Found Then Found = MDB.AddColumn("Line", "TypeImp", "int not null", "0")
        If Found Then Found = MDB.ExecuteQuery("UPDATE Line SET TypeImp=temp")
        If Found Then Found = MDB.DropColumn("Line", "temp")

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the GData database to company-scoped keys. It reads a company code, adds
    ''' company-code columns across many tables with that code as default, rebuilds primary keys,
    ''' foreign keys and indexes to include them, recreates three views, creates Config,
    ''' CompanyLink, PriceGroupLabel, MoreInfoLabel and ActionPad, and seeds Config and several
    ''' Company columns from GData.ini. It also publishes the company code to the module field for
    ''' the later steps.
    ''' </summary>
    Private Sub UpdateGData()
        Dim Found As Boolean
        Dim DataBasePath As String = ""
        Dim GConfig As New GBasic.GConfig
        Dim MDB As New GVMDB
        Dim VersionNumber As String
        ' Local copy of the company code used by every default below; it is copied once into the
        ' module field so later routines see the same value.
        Dim DefaultCompanyCode As GBasic.GBString
        Dim GDataConfig As GDataGConfig
        ' FV is set True for Company.UseTax and still holds True when CompanyLink is filled
        ' further down; it is overwritten only later, from bAutomaticMoreInfoCancel, so moving
        ' that ini read up would change the CompanyLink flags.
        Dim FV As GBasic.GBBoolean
        Dim SQL As String
        Dim RecordCount As Integer
        Dim RSet1 As GBasic.GMDBResultSet
        Dim IniValue As Short
        ' Set only by the SaleAutorisation to CompanyLink copy; SaleAutorisation is dropped near
        ' the end only when this is True.
        Dim CompanyLinkCopied As Boolean

        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GData.ini")
        Found = GConfig.ReadString("Database", "GData", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Found Then Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        DefaultCompanyCode = New GBasic.GBString
        RSet1 = Nothing
        ' The first row returned is taken as the default company; the query has no ORDER BY, so
        ' with several companies which one is chosen depends on the engine's row order.
        SQL = "SELECT Code FROM Company"
        Found = MDB.ExecuteQueryWithResult(SQL, RSet1, RecordCount)
        If Found And RecordCount > 0 Then
            DefaultCompanyCode.SQLToVB(RSet1.rdoColumns("Code").Value)
            ' Qualified with the module name because the local declared above hides the module
            ' field.
            Convert_08_00_00.DefaultCompanyCode.Value = DefaultCompanyCode.Value
        End If
        If Not IsNothing(RSet1) Then RSet1.Close()

        '       Tva
        FV = New GBasic.GBBoolean()
        FV.Value = True
        ' Every existing company gets UseTax True through the column default.
        Found = MDB.AddColumn("Company", "UseTax", "bit not null", FV.VBtoSQL(MDB.BaseType))
        '       Conversion du DC et gestion des prix par Div. De Period
        Found = MDB.AddColumn("CustomerType", "AgeMin", "int null")
        Found = MDB.AddColumn("CustomerType", "AgeMax", "int null")
        '       MI et GCG
        Found = MDB.AddColumn("MoreInfo", "InfoList_CompanyCode", "char(5) null")
        If Found Then
            SQL = "UPDATE MoreInfo SET InfoList_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE InfoListCode IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '           Currency
        Found = MDB.AddColumn("Paper", "Currency_CompanyCode", "char(5) null")
        ' Gated on the Currency_CompanyCode AddColumn, so a pass where the column already exists
        ' does not refill it.
        If Found Then
            SQL = "UPDATE Paper SET Currency_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE CurrencyCode IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '           Moreinfos
        Found = MDB.AddColumn("PrintingFormat", "OPOSUsage", "int null", "0")
        ' OPOSUsage, added just before with 0, is independent; only Support_CompanyCode is
        ' backfilled here.
        Found = MDB.AddColumn("PrintingFormat", "Support_CompanyCode", "char(5) null")
        If Found Then
            SQL = "UPDATE PrintingFormat SET Support_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE Support_Code IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '           Background
        Found = MDB.AddColumn("PrintingFormatBackground", "Background_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PrintingFormatBackground DROP CONSTRAINT PrintingFormatBackground_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PrintingFormatBackground ADD CONSTRAINT PrintingFormatBackground_PK PRIMARY KEY "
            SQL &= "(CompanyCode,PrintingFormat_Code,Background_CompanyCode,Background_Printer,Background_Code )"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PrintingFormatBackground DROP CONSTRAINT PrintingFormatBackground2_FK"
            Found = MDB.ExecuteQuery(SQL)
            ' The foreign key was dropped on the line before, so it can be re-added under the same
            ' name with the company column included.
            SQL = "ALTER TABLE PrintingFormatBackground ADD CONSTRAINT PrintingFormatBackground2_FK FOREIGN KEY "
            SQL &= "(Background_CompanyCode,Background_Printer,Background_Code)  REFERENCES Background (CompanyCode,PrinterType_Code,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If


        '           PaymentType
        Found = MDB.AddColumn("PaymentType", "CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PaymentType", "DefaultCurrency_CompanyCode", "char(5) null")
        ' Found reflects only the DefaultCurrency_CompanyCode AddColumn; the key rebuild and the
        ' backfill both hang on it.
        If Found Then
            SQL = "ALTER TABLE PaymentTypeMoreInfo DROP CONSTRAINT PaymentTypeMoreInfo2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PaymentType DROP CONSTRAINT PaymentType_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PaymentType ADD CONSTRAINT PaymentType_PK PRIMARY KEY (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE PaymentType SET DefaultCurrency_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE DefaultCurrency IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout du CompanyCode dans la table TCurrency
        Found = MDB.AddColumn("TCurrency", "CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE ExchangeRate DROP CONSTRAINT ExchangeRate1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ExchangeRate DROP CONSTRAINT ExchangeRate2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price DROP CONSTRAINT Price4_FK"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE TCurrency DROP CONSTRAINT TCurrency_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE TCurrency ADD CONSTRAINT TCurrency_PK PRIMARY KEY (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE TCurrency DROP CONSTRAINT TCurrency_UK"
            Found = MDB.ExecuteQuery(SQL)
            ' With one default company on every existing row, CodeAlpha stays unique exactly where
            ' it was unique before.
            SQL = "ALTER TABLE TCurrency ADD CONSTRAINT TCurrency_UK UNIQUE (CompanyCode,CodeAlpha)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table TCurrency aux la table ExchangeRate
        Found = MDB.AddColumn("ExchangeRate", "CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("ExchangeRate", "TCurrency_CompanyCode1", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("ExchangeRate", "TCurrency_CompanyCode2", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE ExchangeRate DROP CONSTRAINT ExchangeRate_PK"
            Found = MDB.ExecuteQuery(SQL)
            ' Since every new column holds the same default company, existing rows stay as unique
            ' under the wider key as they were under the old one.
            SQL = "ALTER TABLE ExchangeRate ADD CONSTRAINT ExchangeRate_PK PRIMARY KEY "
            SQL &= "(CompanyCode,TCurrency_CompanyCode1,TCurrency_Code1,TCurrency_CompanyCode2,TCurrency_Code2)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ExchangeRate ADD CONSTRAINT ExchangeRate1_FK FOREIGN KEY "
            SQL &= "(TCurrency_CompanyCode1,TCurrency_Code1) REFERENCES TCurrency(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ExchangeRate ADD CONSTRAINT ExchangeRate2_FK FOREIGN KEY "
            SQL &= "(TCurrency_CompanyCode2,TCurrency_Code2) REFERENCES TCurrency(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des moreInfos dans Ticket 
        Found = MDB.AddColumn("Ticket", "ProductType_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("Ticket", "CustomerType_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("Ticket", "Unit_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        ' Found reflects only the Unit_CompanyCode AddColumn; all three foreign-key rebuilds
        ' depend on it.
        If Found Then
            SQL = "ALTER TABLE Ticket DROP CONSTRAINT Ticket1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Ticket ADD CONSTRAINT Ticket1_FK FOREIGN KEY "
            SQL &= "(ProductType_CompanyCode, ProductType_Code) REFERENCES ProductType(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Ticket DROP CONSTRAINT Ticket2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Ticket ADD CONSTRAINT Ticket2_FK FOREIGN KEY "
            SQL &= "(CustomerType_CompanyCode, CustomerType_Code) REFERENCES CustomerType(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Ticket DROP CONSTRAINT Ticket3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Ticket ADD CONSTRAINT Ticket3_FK FOREIGN KEY "
            SQL &= "(Unit_CompanyCode, Unit_Code) REFERENCES Unit(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table PaymentType et Moreinfo aux la table PaymentTypeMoreInfo
        Found = MDB.AddColumn("PaymentTypeMoreInfo", "CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PaymentTypeMoreInfo", "PaymentType_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PaymentTypeMoreInfo DROP CONSTRAINT PaymentTypeMoreInfo_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PaymentTypeMoreInfo ADD CONSTRAINT PaymentTypeMoreInfo_PK PRIMARY KEY "
            SQL &= "(CompanyCode,PaymentType_CompanyCode,PaymentType_Code,MoreInfo_CompanyCode, MoreInfo_Code)"
            Found = MDB.ExecuteQuery(SQL)
            ' Re-creates PaymentTypeMoreInfo2_FK, dropped in the PaymentType block, on the
            ' composite (PaymentType_CompanyCode, PaymentType_Code) that PaymentType_PK now uses.
            SQL = "ALTER TABLE PaymentTypeMoreInfo ADD CONSTRAINT PaymentTypeMoreInfo2_FK FOREIGN KEY "
            SQL &= "(PaymentType_CompanyCode,PaymentType_Code) REFERENCES PaymentType(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table Company et Ticket aux la table GroupTicket
        Found = MDB.AddColumn("GroupTicket", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("GroupTicket", "Group_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE GroupTicket DROP CONSTRAINT GroupTicket_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE GroupTicket ADD CONSTRAINT GroupTicket_PK PRIMARY KEY "
            SQL &= "(CompanyCode,Group_CompanyCode,  Group_Type,Group_Code,Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE GroupTicket DROP CONSTRAINT GroupTicket1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE GroupTicket ADD CONSTRAINT GroupTicket1_FK FOREIGN KEY "
            SQL &= "(Group_CompanyCode,  Group_Type, Group_Code) REFERENCES TGroup(CompanyCode,GroupType_Code, Code)"
            Found = MDB.ExecuteQuery(SQL)


            SQL = "ALTER TABLE GroupTicket DROP CONSTRAINT GroupTicket2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE GroupTicket ADD CONSTRAINT GroupTicket2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

        End If

        '       Ajout des references de la table Ticket, PeriodType Currency et PriceGroup aux la table Price/
        Found = MDB.AddColumn("Price", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("Price", "PeriodType_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("Price", "TCurrency_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("Price", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE Price DROP CONSTRAINT Price_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price ADD CONSTRAINT Price_PK PRIMARY KEY "
            ' The key runs company, price group, ticket with its min unit, then period type;
            ' PeriodType_CalType is part of Price3_FK but not of this key.
            SQL &= "(CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code,Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit,PeriodType_CompanyCode,PeriodType_Cal,PeriodType_Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price DROP CONSTRAINT Price1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price ADD CONSTRAINT Price1_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode,PriceGroup_Code) REFERENCES PriceGroup(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price DROP CONSTRAINT Price2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price ADD CONSTRAINT Price2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode,Code,MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Price DROP CONSTRAINT Price3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Price ADD CONSTRAINT Price3_FK FOREIGN KEY "
            SQL &= "(PeriodType_CompanyCode,PeriodType_CalType,PeriodType_Cal,PeriodType_Code) REFERENCES PeriodType(CompanyCode,Calendar_Type,Calendar_Code,Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Price ADD CONSTRAINT Price4_FK FOREIGN KEY "
            SQL &= "(TCurrency_CompanyCode,TCurrency_Code) REFERENCES TCurrency(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des moreinfos dans ParamTicket 
        Found = MDB.AddColumn("ParamTicket", "DuplicatePrintingFormat_Code", "char(5) null")
        Found = MDB.AddColumn("ParamTicket", "DuplicatePrintingFormat_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ParamTicket", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("ParamTicket", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("ParamTicket", "Tax_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ParamTicket", "ReloadGroupTicket_CompanyCode", "char(5) null")
        ' Found reflects only the ReloadGroupTicket_CompanyCode AddColumn.
        If Found Then
            SQL = "ALTER TABLE ParamTicket DROP CONSTRAINT ParamTicket_PK"
            Found = MDB.ExecuteQuery(SQL)
            ' The rebuilt key includes Ticket_CompanyCode but keeps PriceGroup_Code without its
            ' company column.
            SQL = "ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket_PK PRIMARY KEY "
            SQL &= "(CompanyCode, PriceGroup_Code, Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE ParamTicket DROP CONSTRAINT ParamTicket1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket1_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE ParamTicket DROP CONSTRAINT ParamTicket2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ParamTicket ADD CONSTRAINT ParamTicket2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode, Ticket_Code,Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code,MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "UPDATE ParamTicket SET Tax_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE TaxCode IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "UPDATE ParamTicket SET ReloadGroupTicket_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE ReloadGroupTicket_Code IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table PriceGroup et Ticket aux la table PriceGroupLinkTicket
        Found = MDB.AddColumn("PriceGroupLinkTicket", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupLinkTicket", "MTicket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupLinkTicket", "LTicket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket_PK PRIMARY KEY "
            SQL &= "(CompanyCode, PriceGroup_CompanyCode,PriceGroup_Code,MTicket_CompanyCode,MTicket_Code, MTicket_MinUnit, LTicket_CompanyCode,LTicket_Code, LTicket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket1_FK FOREIGN KEY "
            SQL &= "(MTicket_CompanyCode, MTicket_Code, MTicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket2_FK FOREIGN KEY "
            SQL &= "(LTicket_CompanyCode, LTicket_Code, LTicket_MinUnit) REFERENCES Ticket (CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupLinkTicket DROP CONSTRAINT PriceGroupLinkTicket3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupLinkTicket ADD CONSTRAINT PriceGroupLinkTicket3_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup (CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table PriceGroup et MoreInfo,Ticket aux la table PriceGroupTicketMoreInfo
        Found = MDB.AddColumn("PriceGroupTicketMoreInfo", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketMoreInfo", " MoreInfo_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketMoreInfo", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo_PK PRIMARY KEY "
            SQL &= "(CompanyCode,PriceGroup_CompanyCode, PriceGroup_Code,MoreInfo_CompanyCode,MoreInfo_Code,Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo1_FK"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo1_FK FOREIGN KEY "
            SQL &= "(MoreInfo_CompanyCode, MoreInfo_Code) REFERENCES MoreInfo(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketMoreInfo DROP CONSTRAINT PriceGroupTicketMoreInfo3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketMoreInfo ADD CONSTRAINT PriceGroupTicketMoreInfo3_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table PriceGroup et support,Ticket aux la table PriceGroupTicketSupport
        Found = MDB.AddColumn("PriceGroupTicketSupport", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketSupport", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketSupport", " Support_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport_PK PRIMARY KEY "
            SQL &= "(CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code, Ticket_CompanyCode,Ticket_Code, Ticket_MinUnit, Support_CompanyCode,Support_Code, TicketSupportType)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport1_FK FOREIGN KEY "
            SQL &= "(Support_CompanyCode, Support_Code) REFERENCES Support(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketSupport DROP CONSTRAINT PriceGroupTicketSupport3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketSupport ADD CONSTRAINT PriceGroupTicketSupport3_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout des references de la table PriceGroup et printingFormat,Ticket aux la table PriceGroupTicketPrintFormat
        Found = MDB.AddColumn("PriceGroupTicketPrintFormat", "PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketPrintFormat", "Ticket_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("PriceGroupTicketPrintFormat", " PrintingFormat_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat_PK PRIMARY KEY "
            SQL &= " (CompanyCode,PriceGroup_CompanyCode,PriceGroup_Code, Ticket_CompanyCode,Ticket_Code, Ticket_MinUnit, PrintingFormat_CompanyCode,PrintingFormat_Code, PFType)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat1_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat1_FK FOREIGN KEY "
            SQL &= " (PrintingFormat_CompanyCode, PrintingFormat_Code) REFERENCES PrintingFormat(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat2_FK FOREIGN KEY "
            SQL &= "(Ticket_CompanyCode, Ticket_Code, Ticket_MinUnit) REFERENCES Ticket(CompanyCode, Code, MinUnit)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE PriceGroupTicketPrintFormat DROP CONSTRAINT PriceGroupTicketPrintFormat3_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE PriceGroupTicketPrintFormat ADD CONSTRAINT PriceGroupTicketPrintFormat3_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If


        ' CompanyLink takes over the company pairs SaleAutorisation held: each row links a company
        ' to a supplier company with two flags, and both columns reference Company(Code).
        SQL = "CREATE TABLE CompanyLink (CompanyCode char(5) not null, SupplierCompany_Code char(5) not null,"
        SQL &= "UseConfigData bit not null,UseExploitationData bit not null)"
        Found = MDB.ExecuteQuery(SQL)
        ' The foreign keys and the copy run only when the table was just created, so a later pass
        ' adds no duplicate rows; CompanyLinkCopied then stays False and SaleAutorisation is not
        ' dropped.
        If Found Then
            SQL = "ALTER TABLE CompanyLink ADD CONSTRAINT CompanyLink1_FK FOREIGN KEY (CompanyCode) REFERENCES Company(Code)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE CompanyLink ADD  CONSTRAINT CompanyLink2_FK FOREIGN KEY (SupplierCompany_Code) REFERENCES Company(Code)"
            Found = MDB.ExecuteQuery(SQL)

            ' Each SaleAutorisation row (OCompany_Code, DCompany_Code) becomes a CompanyLink row
            ' with both flags True, taken from FV, which still holds the value set for UseTax.
            ' Example: a row (A, B) gives CompanyLink (A, B, True, True).
            SQL = "INSERT INTO CompanyLink "
            SQL &= " SELECT OCompany_Code as CompanyCode, DCompany_Code as SupplierCompany_Code,"
            SQL &= FV.VBtoSQL(MDB.BaseType) & " as UseConfigData,"
            SQL &= FV.VBtoSQL(MDB.BaseType) & " as UseExploitationData FROM SaleAutorisation"
            Found = MDB.ExecuteQuery(SQL)
            CompanyLinkCopied = Found

        End If

        '       Ajout de la clé de reference de la table Receipt sur PrintingFormat
        Found = MDB.AddColumn("Receipt", " PrintingFormat_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE [Receipt] DROP CONSTRAINT Receipt1_FK"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Receipt DROP CONSTRAINT Receipt_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Receipt ADD CONSTRAINT Receipt_PK PRIMARY KEY "
            SQL &= "  (Company_Code, PrintingFormat_CompanyCode, PrintingFormat_Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Receipt DROP CONSTRAINT Receipt2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Receipt ADD CONSTRAINT Receipt2_FK FOREIGN KEY "
            SQL &= " ( PrintingFormat_CompanyCode,PrintingFormat_Code) REFERENCES PrintingFormat(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Ajout de la clé de reference de la table Duplicate sur PrintingFormat
        Found = MDB.AddColumn("Duplicate", " PrintingFormat_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE Duplicate DROP CONSTRAINT Duplicate_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Duplicate ADD CONSTRAINT Duplicate_PK PRIMARY KEY "
            SQL &= "  (Company_Code, PrintingFormat_CompanyCode, PrintingFormat_Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Duplicate DROP CONSTRAINT Duplicate1_FK"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Duplicate DROP CONSTRAINT Duplicate2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE Duplicate ADD CONSTRAINT Duplicate2_FK FOREIGN KEY "
            SQL &= " ( PrintingFormat_CompanyCode,PrintingFormat_Code) REFERENCES PrintingFormat(CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' Six nullable company columns for ContractCustomer's references, each filled only on rows
        ' whose matching column is set; the If below depends on the Nationality_CompanyCode
        ' AddColumn alone.
        Found = MDB.AddColumn("ContractCustomer", "CustomerType_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ContractCustomer", "DateOfPayment_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ContractCustomer", "DateOfPaymentType_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ContractCustomer", "BillingPeriod_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ContractCustomer", "DefaultPayment_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("ContractCustomer", "Nationality_CompanyCode", "char(5) null")
        If Found Then
            SQL = "UPDATE ContractCustomer SET CustomerType_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE CustomerType IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE ContractCustomer SET DateOfPayment_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE DateOfPayment IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE ContractCustomer SET DateOfPaymentType_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE DateOfPaymentType IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE ContractCustomer SET BillingPeriod_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE BillingPeriod IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE ContractCustomer SET DefaultPayment_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE DefaultPayment IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "UPDATE ContractCustomer SET Nationality_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE Nationality IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)

        End If

        '       Ajout des references de la table TGroup à la table ContractCustomerGroup
        Found = MDB.AddColumn("ContractCustomerGroup", " Group_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE ContractCustomerGroup DROP CONSTRAINT ContractCustomerGroup_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractCustomerGroup ADD CONSTRAINT ContractCustomerGroup_PK PRIMARY KEY "
            SQL &= " (CompanyCode,ContractCustomer_Code,Group_CompanyCode, Group_Type, Group_Code )"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractCustomerGroup DROP CONSTRAINT ContractCustomerGroup2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractCustomerGroup ADD CONSTRAINT ContractCustomerGroup2_FK FOREIGN KEY "
            SQL &= "(Group_CompanyCode, Group_Type, Group_Code) REFERENCES TGroup (CompanyCode,GroupType_Code,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' Contract.PriceGroup_CompanyCode is filled only where PrivilegedPriceGroup is set, as in
        ' the GDC databases.
        Found = MDB.AddColumn("Contract", "PriceGroup_CompanyCode", "char(5) null")
        If Found Then
            SQL = "UPDATE Contract SET PriceGroup_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE PrivilegedPriceGroup IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If
        '       Ajout des moreinfos dans ContractPriceGroup 
        Found = MDB.AddColumn("ContractPriceGroup", " PriceGroup_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE ContractPriceGroup DROP CONSTRAINT ContractPriceGroup_PK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup_PK PRIMARY KEY "
            SQL &= " (CompanyCode,Contract_Code,PriceGroup_CompanyCode,PriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE ContractPriceGroup DROP CONSTRAINT ContractPriceGroup2_FK"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "ALTER TABLE ContractPriceGroup ADD CONSTRAINT ContractPriceGroup2_FK FOREIGN KEY "
            SQL &= "(PriceGroup_CompanyCode, PriceGroup_Code) REFERENCES PriceGroup(CompanyCode, Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Modification du type de AutomatExtensionGroup_Code et AutomatReloadGroup
        '       dans l'object CashDesk ( Type/Code )
        Found = MDB.AddColumn("CashDesk", "KeepPermissionData", "bit not null", (New GBasic.GBBoolean(False)).VBtoSQL(MDB.BaseType))
        Found = MDB.DropColumn("CashDesk", "AutomatAllowExtensionGroup_Type")
        Found = MDB.DropColumn("CashDesk", "AutomatAllowExtensionGroup_Code")
        Found = MDB.AddColumn("CashDesk", "APaymentType_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("CashDesk", "AReloadPGroup_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("CashDesk", "AExtensionPGroup_CompanyCode", "char(5) null")
        Found = MDB.AddColumn("CashDesk", "ACashPaymentType_CompanyCode", "char(5) null")
        ' Gated on the ACashPaymentType_CompanyCode AddColumn only; each update fills its column
        ' only where the matching automat code is set.
        If Found Then
            SQL = "UPDATE CashDesk SET APaymentType_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE AutomatPaymentType IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "UPDATE CashDesk SET AReloadPGroup_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE AutomatReloadPriceGroupCode IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "UPDATE CashDesk SET AExtensionPGroup_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE AutomatExtensionPriceGroupCode IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "UPDATE CashDesk SET ACashPaymentType_CompanyCode=" & DefaultCompanyCode.VBtoSQL
            SQL &= " WHERE AutomatCashPaymentType IS NOT NULL"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' CashDeskModelPaper1_FK is dropped and re-pointed at Paper's (CompanyCode, Code) through
        ' the new Paper_CompanyCode column.
        Found = MDB.AddColumn("CashDeskModelPaper", " Paper_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        If Found Then
            SQL = "ALTER TABLE CashDeskModelPaper DROP CONSTRAINT CashDeskModelPaper1_FK"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE CashDeskModelPaper ADD CONSTRAINT CashDeskModelPaper1_FK FOREIGN KEY "
            SQL &= "(Paper_CompanyCode,Paper_Code) REFERENCES Paper (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '       Mise a jausr de la vue PriceGroupList
        '       Drop de la vue/Table
        If MDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet Then
            SQL = "DROP TABLE PriceGroupList"
        Else
            SQL = "DROP VIEW PriceGroupList"
        End If
        Found = MDB.ExecuteQuery(SQL)
        If Found Then
            'Creation d'un nouvelle
            SQL = "CREATE VIEW PriceGroupList"
            ' First branch: one row per price, joined to its ticket, price group, period type,
            ' calendar, currency and company on the company-qualified columns. It lists 20
            ' columns, and the second branch must list the same 20 in the same order for the UNION
            ' to be valid.
            SQL &= " AS ( (SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,CA.PeriodType_Code,"
            SQL &= "P.CompanyCode,C.Name,PG.Type AS PGType,PG.Label AS PGLabel,"
            SQL &= "PG.Calendar_Code,PG.Group_Code,PG.BPriceGroup_Code,PG.Exclusive,"
            SQL &= "PT.Code AS PTCode,PT.Label AS PTLabel,P.PriceGroup_Code,P.Price,"
            SQL &= "P.MoreUnitPrice,P.DiscountPrice,P.DiscountMoreUnitPrice"
            SQL &= " FROM Company AS C,PriceGroup AS PG,"
            SQL &= "PeriodType AS PT,Ticket AS T,Calendar AS CA,"
            SQL &= "Price AS P,TCurrency AS TC"
            SQL &= " WHERE P.PriceGroup_CompanyCode=PG.CompanyCode"
            SQL &= " AND P.PriceGroup_Code=PG.Code"
            SQL &= " AND P.CompanyCode=C.Code"
            SQL &= " AND P.Ticket_CompanyCode=T.CompanyCode"
            SQL &= " AND P.Ticket_Code=T.Code"
            SQL &= " AND P.Ticket_MinUnit=T.MinUnit"

            SQL &= " AND P.PeriodType_CompanyCode=PT.CompanyCode"
            SQL &= " AND P.PeriodType_Code=PT.Code"
            SQL &= " AND P.PeriodType_CalType=PT.Calendar_Type"

            SQL &= " AND P.PeriodType_Cal=PT.Calendar_Code"
            ' The calendar is matched through the period type's company, type and code, so prices
            ' reach their calendar only via PeriodType.
            SQL &= " AND PT.CompanyCode=CA.CompanyCode"
            SQL &= " AND PT.Calendar_Type=CA.Type"
            SQL &= " AND PT.Calendar_Code=CA.Code"
            SQL &= " AND P.TCurrency_CompanyCode=TC.CompanyCode"
            SQL &= " AND P.TCurrency_Code=TC.Code"
            SQL &= " ) UNION ("
            ' Second branch: tickets with no Price row at all, padded to 20 columns. Traced by
            ' position, they show NULL company, labels and codes, PGType 0, Exclusive 2 and 0 for
            ' all four price columns.
            SQL &= "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,"
            SQL &= " NULL,NULL,NULL,0,NULL,NULL,NULL,NULL,2,NULL,NULL,NULL,0,0,0,0"
            SQL &= " FROM Ticket AS T"
            SQL &= " WHERE NOT EXISTS (SELECT P.CompanyCode,P.Ticket_Code,P.Ticket_MinUnit"
            SQL &= " FROM Price AS P WHERE P.Ticket_CompanyCode=T.CompanyCode"
            SQL &= " AND P.Ticket_Code=T.Code AND P.Ticket_MinUnit=T.MInUnit)))"
            Found = MDB.ExecuteQuery(SQL)
        End If

        '   Mise a jour de la vue PGroupTicketList
        '   Drop de la vue/table
        If MDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet Then
            SQL = "DROP TABLE PGroupTicketList"
        Else
            SQL = "DROP VIEW PGroupTicketList"
        End If
        Found = MDB.ExecuteQuery(SQL)
        If Found Then
            '           Creation d'un nouvelle
            SQL = "CREATE VIEW PGroupTicketList AS (("
            SQL &= " SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,CA.PeriodType_Code,P.CompanyCode,"
            SQL &= " C.Name,PG.Type AS PGType,PG.Label AS PGLabel,PG.Calendar_Code,PG.Group_Code,"
            SQL &= " PG.BPriceGroup_Code,PG.Exclusive,PT.Code AS PTCode,PT.Label AS PTLabel,"
            SQL &= " P.PriceGroup_Code,P.Price,P.MoreUnitPrice,P.DiscountPrice,P.DiscountMoreUnitPrice"
            SQL &= " FROM Company AS C,PriceGroup AS PG,PeriodType AS PT,Ticket AS T,Calendar AS CA,"
            SQL &= " Price AS P,TCurrency AS TC,GroupTicket AS GT"
            SQL &= " WHERE P.PriceGroup_CompanyCode=PG.CompanyCode"
            SQL &= " AND P.PriceGroup_Code=PG.Code"
            SQL &= " AND P.CompanyCode=C.Code"

            ' These joins keep a price only when its ticket is a member of its price group's
            ' group.
            SQL &= " AND PG.Group_CompanyCode=GT.Group_CompanyCode"
            SQL &= " AND PG.Group_Code=GT.Group_Code"

            SQL &= " AND P.Ticket_CompanyCode=GT.Ticket_CompanyCode"
            SQL &= " AND P.Ticket_Code=GT.Ticket_Code"
            SQL &= " AND P.Ticket_MinUnit=GT.Ticket_MinUnit"

            SQL &= " AND P.Ticket_CompanyCode=T.CompanyCode"
            SQL &= " AND P.Ticket_Code=T.Code"
            SQL &= " AND P.Ticket_MinUnit=T.MinUnit"

            SQL &= " AND P.PeriodType_CompanyCode=PT.CompanyCode"
            SQL &= " AND P.PeriodType_Code=PT.Code"
            SQL &= " AND P.PeriodType_CalType=PT.Calendar_Type "
            SQL &= " AND P.PeriodType_Cal=PT.Calendar_Code"
            SQL &= " AND PT.CompanyCode=CA.CompanyCode"
            SQL &= " AND PT.Calendar_Code=CA.Code"
            SQL &= " AND PT.Calendar_Type=CA.Type"
            SQL &= " AND P.TCurrency_CompanyCode=TC.CompanyCode"
            SQL &= " AND P.TCurrency_Code=TC.Code"
            SQL &= " ) UNION ("
            ' Unpriced tickets appear only when they belong to the group of at least one price
            ' group; because every price-group column is padded, a ticket in several such groups
            ' yields identical rows, which UNION reduces to one.
            SQL &= "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,"
            SQL &= " NULL,NULL,NULL,0,NULL,NULL,NULL,NULL,2,NULL,NULL,NULL,0,0,0,0"
            SQL &= " FROM Ticket AS T,PriceGroup AS PG,GroupTicket AS GT"
            SQL &= " WHERE NOT EXISTS (SELECT P.CompanyCode,P.Ticket_Code,P.Ticket_MinUnit"
            SQL &= " FROM Price AS P WHERE P.Ticket_CompanyCode=T.CompanyCode"
            SQL &= " AND P.Ticket_Code=T.Code AND P.Ticket_MinUnit=T.MinUnit)"
            SQL &= " AND PG.Group_CompanyCode=GT.Group_CompanyCode"
            SQL &= " AND PG.Group_Code=GT.Group_Code"
            SQL &= " AND T.CompanyCode=GT.Ticket_CompanyCode"
            SQL &= " AND T.Code=GT.Ticket_Code"
            SQL &= " AND T.MinUnit=GT.Ticket_MinUnit))"
            Found = MDB.ExecuteQuery(SQL)
        End If


        ' Mise a jour de la vue PrintingFormatTextFieldList
        '   Drop de la vue/Table
        If MDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBJet Then
            SQL = "DROP TABLE PrintingFormatTextFieldList"
        Else
            SQL = "DROP VIEW PrintingFormatTextFieldList"
        End If
        Found = MDB.ExecuteQuery(SQL)
        If Found Then
            '   Creation d'une nouvelle
            SQL = "CREATE VIEW PrintingFormatTextFieldList AS (("
            SQL &= " SELECT TextField.CompanyCode AS TFCompanyCode,Company.Name AS CName,MoreInfo.Label AS MILabel,"
            SQL &= " Advert.Label AS ALabel, Ticket.Code AS TCode,Ticket.CompanyCode AS TCompanyCode, "
            SQL &= " Ticket.MinUnit AS TMinUnit,Ticket.MaxUnit AS TMaxUnit,Ticket.Label AS TLabel, "
            SQL &= " TextField.TicketInfoType AS TFTicketInfoType,RefInfo.Label AS RILabel,TextField.Info AS TFInfo,"
            SQL &= " TextField.XPos AS TFXPos,TextField.YPos AS TFYPos,TextField.XDim AS TFXDim, "
            SQL &= " TextField.YDim AS TFYDim, TextField.WritingDirection AS TFWritingDirection, "
            SQL &= " TextField.DisplayFormat AS TFDisplayFormat, TextField.FirstChar AS TFFirstChar, "
            SQL &= " TextField.NumberOfChar AS TFNumberOfChar,TextField.ULCase AS TFULCase, "
            SQL &= " TextField.Style AS TFStyle, TextField.BackColor AS TFBackColor, "
            SQL &= " TextField.TextColor AS TFTextColor, TextField.InfoCode AS TFInfoCode, "
            SQL &= " TextField.MoreInfo_Code AS TFMoreInfoCode,TextField.MoreInfo_CompanyCode AS TFMoreInfoCompanyCode, "
            SQL &= " TextField.Ticket_Code AS TFTicketCode, TextField.Ticket_CompanyCode AS TFTicketCompanyCode, "
            SQL &= " TextField.Advert_Code AS TFAdvertCode,TextField.Advert_CompanyCode AS TFAdvertCompanyCode, "
            SQL &= " TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company, MoreInfo, Ticket, RefInfo, Advert "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            SQL &= " AND TextField.MoreInfo_CompanyCode=MoreInfo.CompanyCode "
            SQL &= " AND TextField.MoreInfo_Code=MoreInfo.Code "
            SQL &= " AND TextField.Ticket_CompanyCode=Ticket.CompanyCode "
            SQL &= " AND TextField.Ticket_Code=Ticket.Code "
            SQL &= " AND TextField.Ticket_MinUnit=Ticket.MinUnit "
            SQL &= " AND TextField.InfoCode=RefInfo.Code "
            SQL &= " AND TextField.Advert_CompanyCode=Advert.CompanyCode "
            SQL &= " AND TextField.Advert_Code=Advert.Code "
            ' UNION drops only identical rows, so a field that matches several branches can appear
            ' in more than one row, each with a different set of label columns filled.
            SQL &= " ) UNION ("
            SQL &= "SELECT TextField.CompanyCode,Company.Name, NULL,NULL,NULL,NULL,0,0, NULL,NULL,NULL, "
            SQL &= " TextField.Info, TextField.XPos, TextField.YPos, TextField.XDim, TextField.YDim, "
            SQL &= " TextField.WritingDirection, TextField.DisplayFormat, TextField.FirstChar, "
            SQL &= " TextField.NumberOfChar, TextField.ULCase, TextField.Style, TextField.BackColor, "
            SQL &= " TextField.TextColor, TextField.InfoCode, TextField.MoreInfo_Code, "
            SQL &= " TextField.MoreInfo_CompanyCode, TextField.Ticket_Code, TextField.Ticket_CompanyCode, NULL, "
            SQL &= " NULL, TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            ' Fields with no link at all are kept here only when InfoCode is 0, so they do not
            ' overlap the RefInfo branch below.
            SQL &= " AND TextField.MoreInfo_Code IS NULL "
            SQL &= " AND TextField.MoreInfo_CompanyCode IS NULL "
            SQL &= " AND TextField.Ticket_Code IS NULL "
            SQL &= " AND TextField.Ticket_CompanyCode IS NULL "
            SQL &= " AND TextField.InfoCode=0 "
            SQL &= " AND TextField.Advert_Code IS NULL "
            SQL &= " AND TextField.Advert_CompanyCode IS NULL "
            SQL &= " ) UNION ("
            SQL &= "SELECT TextField.CompanyCode,Company.Name, NULL,NULL,NULL,NULL,0,0,NULL,NULL, "
            SQL &= " RefInfo.Label, TextField.Info,TextField.XPos,TextField.YPos, TextField.XDim,TextField.YDim, "
            SQL &= " TextField.WritingDirection,TextField.DisplayFormat,TextField.FirstChar,TextField.NumberOfChar, "
            SQL &= " TextField.ULCase, TextField.Style, TextField.BackColor, TextField.TextColor, "
            SQL &= " TextField.InfoCode,TextField.MoreInfo_Code,TextField.MoreInfo_CompanyCode, "
            SQL &= " TextField.Ticket_Code,TextField.Ticket_CompanyCode,NULL,NULL,TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company, RefInfo "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            SQL &= " AND TextField.InfoCode=RefInfo.Code "
            SQL &= " ) UNION ("
            SQL &= "SELECT TextField.CompanyCode,Company.Name,MoreInfo.Label,NULL,NULL,NULL,0,0,NULL, "
            SQL &= " NULL, NULL, TextField.Info, TextField.XPos, TextField.YPos, TextField.XDim, TextField.YDim, "
            SQL &= " TextField.WritingDirection, TextField.DisplayFormat, TextField.FirstChar, "
            SQL &= " TextField.NumberOfChar, TextField.ULCase, TextField.Style, TextField.BackColor, "
            SQL &= " TextField.TextColor, TextField.InfoCode, TextField.MoreInfo_Code, "
            SQL &= " TextField.MoreInfo_CompanyCode, TextField.Ticket_Code, TextField.Ticket_CompanyCode, NULL, "
            SQL &= " NULL, TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company, MoreInfo "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            SQL &= " AND TextField.MoreInfo_CompanyCode=MoreInfo.CompanyCode "
            SQL &= " AND TextField.MoreInfo_Code=MoreInfo.Code "
            SQL &= " ) UNION ("
            SQL &= "SELECT TextField.CompanyCode,Company.Name,NULL,Advert.Label,NULL,NULL,0,0,NULL,NULL, "
            SQL &= " NULL, TextField.Info,TextField.XPos,TextField.YPos, TextField.XDim, TextField.YDim, "
            SQL &= " TextField.WritingDirection, TextField.DisplayFormat, TextField.FirstChar, "
            SQL &= " TextField.NumberOfChar, TextField.ULCase, TextField.Style, TextField.BackColor, "
            SQL &= " TextField.TextColor, TextField.InfoCode,TextField.MoreInfo_Code, "
            SQL &= " TextField.MoreInfo_CompanyCode,TextField.Ticket_Code,TextField.Ticket_CompanyCode, "
            SQL &= " TextField.Advert_Code,TextField.Advert_CompanyCode,TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company, Advert "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            SQL &= " AND TextField.Advert_CompanyCode=Advert.CompanyCode "
            SQL &= " AND TextField.Advert_Code=Advert.Code "
            SQL &= " ) UNION ("
            SQL &= "SELECT TextField.CompanyCode,Company.Name,NULL,NULL,Ticket.Code, Ticket.CompanyCode, "
            SQL &= " Ticket.MinUnit, Ticket.MaxUnit, Ticket.Label,TextField.TicketInfoType,NULL, TextField.Info, "
            SQL &= " TextField.XPos, TextField.YPos, TextField.XDim, TextField.YDim, TextField.WritingDirection, "
            SQL &= " TextField.DisplayFormat, TextField.FirstChar, TextField.NumberOfChar, TextField.ULCase, "
            SQL &= " TextField.Style, TextField.BackColor, TextField.TextColor, TextField.InfoCode, "
            SQL &= " TextField.MoreInfo_Code,TextField.MoreInfo_CompanyCode,TextField.Ticket_Code, "
            SQL &= " TextField.Ticket_CompanyCode,NULL,NULL,TextField.PrintingFormat_Code "
            SQL &= " FROM TextField, Company, Ticket "
            SQL &= " WHERE TextField.CompanyCode=Company.Code "
            SQL &= " AND TextField.Ticket_CompanyCode=Ticket.CompanyCode "
            SQL &= " AND TextField.Ticket_Code=Ticket.Code "
            SQL &= " AND TextField.Ticket_MinUnit=Ticket.MinUnit))"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' Each index rebuild follows one rule: the old index is dropped and re-created under the
        ' same name on the company-qualified columns, and the creation runs only if the drop
        ' succeeded.
        Found = MDB.DropIndex("PrintingFormatBackground", "IPrintingFormatBackgroung2")
        If Found Then
            SQL = "CREATE INDEX IPrintingFormatBackgroung2 on PrintingFormatBackground(Background_CompanyCode,Background_Printer,Background_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        Found = MDB.DropIndex("TextField", "ITextField2")
        If Found Then
            SQL = "CREATE INDEX ITextField2 on TextField(MoreInfo_CompanyCode,MoreInfo_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        Found = MDB.DropIndex("Ticket", "ITicket1")
        If Found Then
            SQL = "CREATE INDEX ITicket1 on Ticket(ProductType_CompanyCode,ProductType_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Ticket", "ITicket2")
        If Found Then
            SQL = "CREATE INDEX ITicket2 on Ticket(CustomerType_CompanyCode,CustomerType_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Ticket", "ITicket3")
        If Found Then
            SQL = "CREATE INDEX ITicket3 on Ticket(Unit_CompanyCode,Unit_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupLinkTicket", "IPriceGroupLinkTicket1")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupLinkTicket1 on PriceGroupLinkTicket(MTicket_CompanyCode,MTicket_Code,MTicket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupLinkTicket", "IPriceGroupLinkTicket2")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupLinkTicket2 on PriceGroupLinkTicket(LTicket_CompanyCode,LTicket_Code,LTicket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupTicketMoreInfo", "IPriceGroupTicketMoreInfo1")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupTicketMoreInfo1 on PriceGroupTicketMoreInfo(MoreInfo_CompanyCode,MoreInfo_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupTicketMoreInfo", "IPriceGroupTicketMoreInfo2")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupTicketMoreInfo2 on PriceGroupTicketMoreInfo(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupTicketPrintFormat", "IPriceGroupTicketPrintFormat1")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupTicketPrintFormat1 on PriceGroupTicketPrintFormat(PrintingFormat_CompanyCode,PrintingFormat_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("PriceGroupTicketPrintFormat", "IPriceGroupTicketPrintFormat2")
        If Found Then
            SQL = "CREATE INDEX IPriceGroupTicketPrintFormat2 on PriceGroupTicketPrintFormat(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("GroupTicket", "IGroupTicket1")
        If Found Then
            ' IGroupTicket1 is re-created on CompanyCode and Group_Code without Group_CompanyCode.
            SQL = "CREATE INDEX IGroupTicket1 on GroupTicket(CompanyCode,Group_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("GroupTicket", "IGroupTicket2")
        If Found Then
            SQL = "CREATE INDEX IGroupTicket2 on GroupTicket(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Price", "IPrice1")
        If Found Then
            SQL = "CREATE INDEX IPrice1 on Price(PriceGroup_CompanyCode,PriceGroup_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Price", "IPrice2")
        If Found Then
            SQL = "CREATE INDEX IPrice2 on Price(Ticket_CompanyCode,Ticket_Code,Ticket_MinUnit)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Price", "IPrice3")
        If Found Then
            SQL = "CREATE INDEX IPrice3 on Price(PeriodType_CompanyCode,PeriodType_Cal,PeriodType_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("Price", "IPrice4")
        If Found Then
            SQL = "CREATE INDEX IPrice4 on Price(TCurrency_CompanyCode,TCurrency_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        ' The two SaleAutorisation indexes give way to two CompanyLink indexes; each CompanyLink
        ' index is created only if its SaleAutorisation drop succeeded.
        Found = MDB.DropIndex("SaleAutorisation", "ISaleAutorisation1")
        If Found Then
            SQL = "CREATE INDEX ICompanyLink1 on CompanyLink(CompanyCode)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("SaleAutorisation", "ISaleAutorisation2")
        If Found Then
            SQL = "CREATE INDEX ICompanyLink2 on CompanyLink(SupplierCompany_Code)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("ExchangeRate", "IExchangeRate1")
        If Found Then
            SQL = "CREATE INDEX IExchangeRate1 on ExchangeRate(TCurrency_CompanyCode1,TCurrency_Code1)"
            Found = MDB.ExecuteQuery(SQL)
        End If
        Found = MDB.DropIndex("ExchangeRate", "IExchangeRate2")
        If Found Then
            SQL = "CREATE INDEX IExchangeRate2 on ExchangeRate(TCurrency_CompanyCode2,TCurrency_Code2)"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' Config references TCurrency and PaymentType by (CompanyCode, Code), so it is created
        ' after those keys were rebuilt above; its three foreign keys rely on them.
        SQL = "CREATE TABLE Config (" & _
            "MainCurrency_CompanyCode char(5) not null," & _
            "MainCurrency_Code char(5) not null," & _
            "TermPayment_CompanyCode char(5) not null," & _
            "TermPayment_Code char(5) not null," & _
            "CashPayment_CompanyCode char(5) not null," & _
            "CashPayment_Code char(5) not null," & _
            "UseControlTicketNumber bit not null," & _
            "NewFontsCodingUnit bit not null," & _
            "StartDate datetime not null," & _
            "EndDate datetime not null" & _
            ")"

        Found = MDB.ExecuteQuery(SQL)

        ' Everything up to the matching End If, including the Config row, TCurrency.WithBlank, the
        ' Company columns and the InfoList types, runs only when Config was created in this pass,
        ' so a pass where Config already exists skips all of it.
        If Found Then
            MDB.GrantSelectGUserOnTable("Config")

            SQL = "ALTER TABLE Config ADD CONSTRAINT Config1_FK FOREIGN KEY "
            SQL &= "(MainCurrency_CompanyCode,MainCurrency_Code) REFERENCES TCurrency (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Config ADD CONSTRAINT Config2_FK FOREIGN KEY "
            SQL &= "(TermPayment_CompanyCode,TermPayment_Code) REFERENCES PaymentType (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            SQL = "ALTER TABLE Config ADD CONSTRAINT Config3_FK FOREIGN KEY "
            SQL &= "(CashPayment_CompanyCode,CashPayment_Code) REFERENCES PaymentType (CompanyCode,Code)"
            Found = MDB.ExecuteQuery(SQL)

            '   Add La ligne de config
            If DefaultCompanyCode.Value <> "" Then
                GDataConfig = New GDataGConfig
                With GDataConfig
                    ' GConfig still points at GData.ini, opened at the start of this routine, and
                    ' its Parameters section supplies the row.
                    Call GConfig.ReadString("Parameters", "MainCurrency", "978", .MainCurrency_Code.Value)
                    .MainCurrency_CompanyCode.Value = DefaultCompanyCode.Value
                    Call GConfig.ReadString("Parameters", "Terme", "TERME", .TermPayment_Code.Value)
                    .TermPayment_CompanyCode.Value = DefaultCompanyCode.Value
                    Call GConfig.ReadString("Parameters", "Cash", "ESP", .CashPayment_Code.Value)
                    .CashPayment_CompanyCode.Value = DefaultCompanyCode.Value
                    Call GConfig.ReadBoolean("Parameters", "bUseControlTicketNumber", True, .UseControlTicketNumber.Value)
                    Call GConfig.ReadBoolean("Parameters", "bNewFontsCodingUnit", True, .NewFontsCodingUnit.Value)
                    ' ReadDate is given no default, so StartDate and EndDate keep the value GBDate
                    ' holds when the ini lacks these keys.
                    Call GConfig.ReadDate("Parameters", "StartDate", .StartDate.Value)
                    Call GConfig.ReadDate("Parameters", "EndDate", .EndDate.Value)
                    ' AddNew's result is discarded; if the insert fails, Config stays empty and
                    ' the upgrade goes on.
                    Call .AddNew(MDB)
                End With
            End If

            ' IniValue carries the number read from the ini into the WithBlank default: for
            ' example, CurrencyWithBlank=1 gives every existing currency WithBlank 1. It is
            ' reused the same way for B2BOrderBy below.
            Call GConfig.ReadInteger("Parameters", "CurrencyWithBlank", 1, IniValue)
            Found = MDB.AddColumn("TCurrency", "WithBlank", "bit not null", CStr(IniValue))


            '       Champ Discount d'un object GCG dans le company
            Dim GocgCode As New GBasic.GBString
            Call GConfig.ReadString("MoreInfoList", "SaleDiscount", "", GocgCode.Value)
            Found = MDB.AddColumn("Company", "FreeBookSaleDiscount_Code", "char(5) null", GocgCode.VBtoSQL)
            ' Each *_Code column is added with the ini code as default, then its *_CompanyCode
            ' column with the default company; the fifth argument passes the name of the code
            ' column added just before.
            Found = MDB.AddColumn("Company", "FreeBookSaleDiscount_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "FreeBookSaleDiscount_Code")
            Call GConfig.ReadString("MoreInfoList", "Name", "", GocgCode.Value)
            Found = MDB.AddColumn("Company", "FreeBookInfo1_Code", "char(5) null", GocgCode.VBtoSQL)
            Found = MDB.AddColumn("Company", "FreeBookInfo1_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "FreeBookInfo1_Code")
            Call GConfig.ReadString("MoreInfoList", "FirstName", "", GocgCode.Value)
            Found = MDB.AddColumn("Company", "FreeBookInfo2_Code", "char(5) null", GocgCode.VBtoSQL)
            Found = MDB.AddColumn("Company", "FreeBookInfo2_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "FreeBookInfo2_Code")
            Call GConfig.ReadString("MoreInfoList", "ContractCustomer", "", GocgCode.Value)
            Found = MDB.AddColumn("Company", "TermBookInfo_Code", "char(5) null", GocgCode.VBtoSQL)
            Found = MDB.AddColumn("Company", "TermBookInfo_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "TermBookInfo_Code")

            Call GConfig.ReadString("Parameters", "SecondCurrency", "", GocgCode.Value)
            ' SecondCurrency follows the same pairing, with its code from the Parameters section
            ' rather than MoreInfoList.
            Found = MDB.AddColumn("Company", "SecondCurrency_Code", "char(5) null", GocgCode.VBtoSQL)
            Found = MDB.AddColumn("Company", "SecondCurrency_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "SecondCurrency_Code")

            ' FV is overwritten here; until now it held True, the value used for UseTax and for
            ' both CompanyLink flags.
            Call GConfig.ReadBoolean("Parameters", "bAutomaticMoreInfoCancel", False, FV.Value)
            Found = MDB.AddColumn("Company", "AutomaticMoreInfoCancel", "bit not null", FV.VBtoSQL(MDB.BaseType))
            Call GConfig.ReadInteger("Order", "ContractCustomer", 1, IniValue)
            Found = MDB.AddColumn("Company", "B2BOrderBy", "int not null", CStr(IniValue))

            ' Init de la cle type
            Found = MDB.AddColumn("InfoList", "Type", "byte not null", "0")

            ' Each Infolist key picks one InfoList code, defaulting to the value in the call, and
            ' that row gets the Type number of its UPDATE. Example: with no ini entries, the list
            ' whose Code equals the Nationality default gets Type 1, and lists no key names keep 0
            ' from the column default. The WHERE clause is completed by the text VBtoSQLEgal
            ' returns.
            Call GConfig.ReadString("Infolist", "Nationality", "NAT", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=1 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "SaleDiscount", "GRAT", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=2 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "ContractCustomerType", "CCTYP", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=3 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "DateOfPayment", "ECHRE", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=4 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "DateOfPaymentType", "ECHMO", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=5 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "BillingPeriod", "FACPE", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=6 WHERE Code" & GocgCode.VBtoSQLEgal)
            Call GConfig.ReadString("Infolist", "ClientType", "CTYPE", GocgCode.Value)
            Found = MDB.ExecuteQuery("UPDATE InfoList SET Type=7 WHERE Code" & GocgCode.VBtoSQLEgal)
        End If

        ' These clean-ups sit outside the Config block, so they run on every pass; contracts of
        ' type 3 lose their contract link and become type 0.
        SQL = "UPDATE ContractCustomer SET Contract_CompanyCode=NULL, Contract_Code=NULL, ContractType=0 WHERE ContractType=3"
        Found = MDB.ExecuteQuery(SQL)
        ' InstallGICSector removes the same two service codes from GSafe's Service and UserService
        ' tables.
        SQL = "DELETE FROM CompanyService WHERE Service_Code='SGDPeriodGroupContract' OR Service_Code='SGDPeriodGroupContractUpd'"
        Found = MDB.ExecuteQuery(SQL)
        SQL = "UPDATE GroupType SET Label='Suivi Excel D3V' WHERE Code='SECTO'"
        Found = MDB.ExecuteQuery(SQL)

        SQL = "UPDATE PictureField SET ZoomX=0, ZoomY=0 WHERE PictureLoaded_Code is null"
        Found = MDB.ExecuteQuery(SQL)
        MDB.GrantSelectGUserOnTable("CompanyLink")

        '       Label of Price Group
        SQL = "CREATE TABLE PriceGroupLabel (CompanyCode char(5) not null,"
        SQL &= "Code char(5) not null,Language smallint not null,Label varchar(64) not null)"
        ' PriceGroupLabel holds one label per language for each price group, keyed by
        ' (CompanyCode, Code, Language) and tied to PriceGroup by a foreign key; none of these
        ' statements is gated on an earlier result.
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE PriceGroupLabel ADD CONSTRAINT PriceGroupLabel_PK PRIMARY KEY " & _
        " (CompanyCode, Code, Language)"
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE PriceGroupLabel ADD CONSTRAINT PriceGroupLabel1_FK FOREIGN KEY " & _
        "(CompanyCode,Code) REFERENCES PriceGroup(CompanyCode,Code)"
        Found = MDB.ExecuteQuery(SQL)
        MDB.GrantSelectGUserOnTable("PriceGroupLabel")

        '       Label of MoreInfo
        SQL = "CREATE TABLE MoreInfoLabel (CompanyCode char(5) not null,"
        SQL &= "Code char(5) not null,Language smallint not null,Label varchar(64) not null)"
        ' MoreInfoLabel has the same layout, with its foreign key on MoreInfo's (CompanyCode,
        ' Code).
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE MoreInfoLabel ADD CONSTRAINT MoreInfoLabel_PK PRIMARY KEY " & _
        " (CompanyCode, Code, Language)"
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE MoreInfoLabel ADD CONSTRAINT MoreInfoLabel1_FK FOREIGN KEY " & _
        "(CompanyCode,Code) REFERENCES MoreInfo(CompanyCode,Code)"
        Found = MDB.ExecuteQuery(SQL)
        MDB.GrantSelectGUserOnTable("MoreInfoLabel")

        '       delete table SaleAutorisation
        SQL = "DROP TABLE SaleAutorisation"
        ' Runs only when the CompanyLink copy above, which reads from this table, succeeded.
        If CompanyLinkCopied Then Found = MDB.ExecuteQuery(SQL)
        ' ActionPads is dropped and ActionPad created empty with a new layout; no rows are carried
        ' over, and neither statement waits on the other's result.
        SQL = "DROP TABLE ActionPads"
        Found = MDB.ExecuteQuery(SQL)
        '       Actionpads
        SQL = "CREATE TABLE ActionPad ( CompanyCode char(5) not null,"
        SQL &= "Code char(32) not null, Label varchar(128) not null, XMLDescription memo not null, IsSystem bit not null)"
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE ActionPad ADD CONSTRAINT ActionPad_PK PRIMARY KEY (CompanyCode,Code)"
        Found = MDB.ExecuteQuery(SQL)

        MDB.Dispose()

    End Sub

    ''' <summary>
    ''' Updates every GInvoicing database that GetGInvoicingDatabases returns, then writes three
    ''' report paths into GInvoicing.ini.
    ''' </summary>
    Private Sub UpdateGInvoicing()
        Dim MDB As GVMDB
        Dim Found As Boolean
        Dim GConfig As GBasic.GConfig

        ' Mise a jour de toutes les versions de bases de donnees
        For Each MDB In MainGVersion.GetGInvoicingDatabases(True)
            ' Only databases for which IsUpdatable returns True for 8.0.0 get the two
            ' InvoiceDetail columns and the new version; each database is disposed either way.
            If MDB.IsUpdatable(VERSION) Then
                ' Ajout des Priecegroups avec cle partagée
                ' Ajout des clés étrangères obligatoires
                Found = MDB.AddColumn("InvoiceDetail", "PriceGroup_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("InvoiceDetail", "PriceGroup_Code", "char(5) null")
                ' The version is written whatever the two AddColumn results were.
                Found = MDB.SetVersionNumber(VERSION)
            End If
            MDB.Dispose()
        Next

        ' The ini writes sit outside the loop and run on every pass, even when no database was
        ' updated.
        GConfig = New GBasic.GConfig
        GConfig.Init(MainGVersion.GPath & "\Ini\GInvoicing.ini")
        GConfig.WriteString("NoVATInvoice1", "Report", "DesignReport\NoVATInvoice1.rpt")
        GConfig.WriteString("NoVATInvoice2", "Report", "DesignReport\NoVATInvoice2.rpt")
        GConfig.WriteString("NoVATInvoice3", "Report", "DesignReport\NoVATInvoice3.rpt")
    End Sub

    ''' <summary>
    ''' Updates the GSDControl database: drops five import tables, replaces the single company
    ''' column of the ACSki link tables with one per reference, creates a one-row Config table from
    ''' GSDControl.ini and extends ACSkiCompany. It reads no version number, and it uses the module
    ''' DefaultCompanyCode directly, so it relies on UpdateGData having run first.
    ''' </summary>
    Private Sub UpdateGSDControl()
        Dim Found As Boolean
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        Dim MoreInfoPhotoControl As GBasic.GBString
        Dim SQL As String
        Dim MDB As New GVMDB

        SQL = ""
        Dim WebServer As GBasic.GBString
        Dim FV, EV As GBasic.GBBoolean
        Dim ApplicationID As Short

        GConfig.Init(MainGVersion.GPath & "\Ini\GSDControl.ini")
        Found = GConfig.ReadString("Database", "GSDControl", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Not Found Then Exit Sub

        '       Delete des tables d'import TechnoSnow pour SkiData
        Found = MDB.ExecuteQuery("DROP TABLE TechnoCompanyCashDesk")
        Found = MDB.ExecuteQuery("DROP TABLE TechnoValidity")
        Found = MDB.ExecuteQuery("DROP TABLE TechnoTicket")
        Found = MDB.ExecuteQuery("DROP TABLE TechnoSeason")
        Found = MDB.ExecuteQuery("DROP TABLE TechnoPosition")

        ' GCompanyCode gives way to one company column per referenced code. The nullable ones pass
        ' the name of their code column as fifth argument, while GCustomerType_CompanyCode is not
        ' null and passes none.
        Found = MDB.DropColumn("ACSkiCustomerTypeLink", "GCompanyCode")
        Found = MDB.AddColumn("ACSkiCustomerTypeLink", "GContractCustomer_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "GContractCustomer_Code")
        Found = MDB.AddColumn("ACSkiCustomerTypeLink", "GPriceGroup_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "GPriceGroup_Code")
        Found = MDB.AddColumn("ACSkiCustomerTypeLink", "GProductType_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "GProductType_Code")
        Found = MDB.AddColumn("ACSkiCustomerTypeLink", "GCustomerType_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL)
        Found = MDB.AddColumn("ACSkiCustomerTypeLink", "GMoreInfo_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "GMoreInfo_Code")

        Found = MDB.DropColumn("ACSkiValidityLink", "GCompanyCode")
        Found = MDB.AddColumn("ACSkiValidityLink", "GUnit_CompanyCode", "char(5) not null", DefaultCompanyCode.VBtoSQL, "GUnit_Code")
        Found = MDB.AddColumn("ACSkiValidityLink", "GProductType_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "GProductType_Code")

        '       Ajout des Photo Plan/Event, Webserver
        SQL = "CREATE TABLE Config( UseBarCode bit not null, HS2KeepLog bit not null, SD370ApplicationId smallint not null )"
        Found = MDB.ExecuteQuery(SQL)
        If Found Then
            Found = MDB.GrantSelectGUserOnTable("Config")
            FV = New GBasic.GBBoolean
            EV = New GBasic.GBBoolean
            Call GConfig.ReadBoolean("Control", "BarCode", False, FV.Value)
            Call GConfig.ReadBoolean("Control", "HS2KeepLog", False, EV.Value)
            ' ApplicationID is a Short read from Ski ApplicationID, default 19, and appended to
            ' the INSERT with ToString.
            GConfig.ReadInteger("Ski", "ApplicationID", 19, ApplicationID)
            SQL = "INSERT INTO Config(UseBarCode,HS2KeepLog,SD370ApplicationId) VALUES(" & _
            FV.VBtoSQL(MDB.BaseType) & "," & _
            EV.VBtoSQL(MDB.BaseType) & "," & _
            ApplicationID.ToString & ")"
            Found = MDB.ExecuteQuery(SQL)
        End If

        ' ACSkiCompany's key is rebuilt on GCompanyCode alone; the drop comes first so the name
        ' can be reused.
        SQL = "ALTER TABLE ACSkiCompany DROP CONSTRAINT ACSkiCompany_PK"
        Found = MDB.ExecuteQuery(SQL)
        SQL = "ALTER TABLE ACSkiCompany ADD CONSTRAINT ACSkiCompany_PK PRIMARY KEY ( GCompanyCode)"
        Found = MDB.ExecuteQuery(SQL)

        WebServer = New GBasic.GBString
        MoreInfoPhotoControl = New GBasic.GBString

        Call GConfig.ReadString("Sale", "WebServerName", "", WebServer.Value)
        Call GConfig.ReadString("Sale", "MoreInfoPhotoControl", "", MoreInfoPhotoControl.Value)

        ' Both values are trimmed before they become column defaults, so padding in the ini does
        ' not reach the database.
        WebServer.Value = WebServer.Value.Trim
        MoreInfoPhotoControl.Value = MoreInfoPhotoControl.Value.Trim
        Found = MDB.DropColumn("ACSkiCompany", "SDLabel")
        Found = MDB.AddColumn("ACSkiCompany", "WebServerName", "varchar(128) null", WebServer.VBtoSQL)
        Found = MDB.AddColumn("ACSkiCompany", "MoreInfoPhotoControl_Code", "char(5) null", MoreInfoPhotoControl.VBtoSQL)
        ' The company part of MoreInfoPhotoControl uses the module DefaultCompanyCode; the fifth
        ' argument names the code column added just before.
        Found = MDB.AddColumn("ACSkiCompany", "MoreInfoPhotoControl_CompanyCode", "char(5) null", DefaultCompanyCode.VBtoSQL, "MoreInfoPhotoControl_Code")

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Updates the database named in GIEI.ini: adds B2CPaymentMoreInfoCode to Config, widens
    ''' Person.ClientCode to char(9) and calls InsertStringInColumn on it with "00" and 2, 5, 7, the
    ''' same arguments the client-code columns get elsewhere in this module.
    ''' </summary>
    Private Sub UpdateGiei()
        Dim Found As Boolean
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        Dim MDB As New GVMDB

        GConfig.Init(MainGVersion.GPath & "\Ini\GIEI.ini")
        Found = GConfig.ReadString("Database", "GIEI", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Not Found Then Exit Sub

        Found = MDB.AddColumn("Config", "B2CPaymentMoreInfoCode", "char(5) null")
        '   Assure pour les bases postérieures à la version 7.0
        Found = MDB.ExtendColumn("Person", "ClientCode", "char(9) null")
        Found = MDB.InsertStringInColumn("Person", "ClientCode", "00", 2, 5, 7)
        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the GDTA model database and its three ini files into place; no existing database is
    ''' opened or changed.
    ''' </summary>
    Private Sub InstallGDTA()
        MainGVersion.CopyModel("DB", "GDTA.mdb")
        MainGVersion.CopyModel("INI", "GDTA.ini")
        MainGVersion.CopyModel("INI", "GDTASale.ini")
        MainGVersion.CopyModel("INI", "GUIDTA.ini")
    End Sub

    ''' <summary>
    ''' Upgrades the GGClient and GGClientLocal databases named in the local GGClient.ini, then
    ''' renames client photos. For each database it adds company-code columns to Config and the
    ''' payment order tables, then widens every client and family code to char(9), which means
    ''' removing and re-creating the keys, foreign keys and indexes built on those codes. Nothing
    ''' runs while DefaultCompanyCode is empty.
    ''' </summary>
    Private Sub UpdateGGClient()
        If DefaultCompanyCode.Value = "" Then Exit Sub
        Dim Found As Boolean
        Dim CompanyCode As GBasic.GBString
        ' Filled and read at indexes 1 and 2 by the loop below; index 0 is not read.
        Dim DBNames(2) As String
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        CompanyCode = New GBasic.GBString
        Dim I As Short ' Utilisé dans boucle FOR
        Dim RecordCount As Integer
        Dim NewFileName As String
        Dim PhotoPath As String
        Dim RSet1 As GBasic.GMDBResultSet
        Dim MDB As GVMDB
        Dim StringCode As New GBasic.GBString
        Dim TableName As String
        Dim NumericCode As Short
        Dim SplittedLine() As String
        Dim FileName As String

        RSet1 = Nothing
        PhotoPath = ""
        DBNames(1) = "GGClient"
        DBNames(2) = "GGClientLocal"
        GConfig.Init(MainGVersion.GLocalPath & "\LocalIni\GGClient.ini")
        ' The photo folder defaults to GPath\Photo\Client; it is read before the loop because the
        ' renaming after the loop needs it.
        Found = GConfig.ReadString("Database", "GClientPhotoPath", MainGVersion.GPath & "\Photo\Client", PhotoPath)

        For I = 1 To 2

            MDB = New GVMDB
            Found = GConfig.ReadString("LocalDatabase", DBNames(I), "", DataBasePath)
            If Found Then Found = MDB.Init(DataBasePath)
            ' Exit For stops both databases when the first cannot be opened, while the photo
            ' renaming after the loop still runs.
            If Not Found Then Exit For

            If MDB.IsUpdatable(VERSION) Then
                Found = MDB.ExecuteQueryWithResult("SELECT CompanyCode FROM Config", RSet1, RecordCount)
                ' If Config already has a readable CompanyCode column, this database is closed
                ' unchanged. The next database and the photo renaming still run.
                If Found Then RSet1.Close() : MDB.Dispose() : Continue For
                ' The company code is taken from the first Client row. CompanyCode is created once
                ' before the loop, so if the second database has no clients it keeps the code read
                ' from the first.
                Found = MDB.ExecuteQueryWithResult("SELECT TOP 1 CompanyCode from Client", RSet1, RecordCount)
                If Found Then
                    If RecordCount > 0 Then
                        CompanyCode.SQLToVB(RSet1.rdoColumns("CompanyCode").Value)
                    End If
                End If
                If Not IsNothing(RSet1) Then RSet1.Close()

                ' All new Config columns are nullable; CompanyCode is then set on every Config
                ' row, and each of the others only when its list code is non-empty.
                Found = MDB.AddColumn("Config", "CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "ILCountry_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "ILNationality_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "ILIdentity_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "ILCause_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "ILHeading_CompanyCode", "char(5) null")

                Found = MDB.AddColumn("Config", "OEndPayment_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "OCreditPayment_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "OCancelReason_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "OSource_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "OStatus_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "OPrintSupport_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "FamilyType_CompanyCode", "char(5) null")
                Found = MDB.AddColumn("Config", "FamilyLink_CompanyCode", "char(5) null")
                Found = MDB.ExecuteQuery("UPDATE config set CompanyCode=" & CompanyCode.VBtoSQL)

                ' Only the first Config row is read to decide which company columns to set, while
                ' each UPDATE has no WHERE and applies to every Config row.
                Found = MDB.ExecuteQueryWithResult("SELECT * from Config", RSet1, RecordCount)
                If Found Then
                    If RecordCount > 0 Then

                        ' Example: if InfoListCountry holds a code and InfoListCause is empty,
                        ' ILCountry_CompanyCode is set to the client company code and
                        ' ILCause_CompanyCode stays NULL.
                        StringCode.SQLToVB(RSet1.rdoColumns("InfoListCountry").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set ILCountry_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("InfoListNationality").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set ILNationality_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("InfoListIdentity").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set ILIdentity_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("InfoListCause").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set ILCause_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("InfoListHeading").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set ILHeading_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderEndPaymentType").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OEndPayment_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderCreditPaymentType").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OCreditPayment_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderCancelReasonList").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OCancelReason_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderSourceList").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OSource_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderStatusList").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OStatus_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("OrderPrintingSupport").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set OPrintSupport_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If

                        StringCode.SQLToVB(RSet1.rdoColumns("FamilyTypeList").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set FamilyType_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If
                        StringCode.SQLToVB(RSet1.rdoColumns("FamilyLinkList").Value)
                        If StringCode.Value <> "" Then
                            Found = MDB.ExecuteQuery("UPDATE config set FamilyLink_CompanyCode=" & CompanyCode.VBtoSQL)
                        End If

                    End If

                End If
                If Not IsNothing(RSet1) Then RSet1.Close()

                TableName = ""

                ' Maps 1 to 4 onto the four payment order tables and gives each the same three
                ' not-null company columns, all defaulting to the client company code.
                For NumericCode = 1 To 4

                    Select Case NumericCode
                        Case 1
                            TableName = "CurrentPaymentOrder"
                        Case 2
                            TableName = "CancelPaymentOrder"
                        Case 3
                            TableName = "EncashPaymentOrder"
                        Case 4
                            TableName = "ArchivePaymentOrder"
                    End Select

                    Found = MDB.AddColumn(TableName, "Payment_CompanyCode", "char(5) not null", CompanyCode.VBtoSQL)
                    Found = MDB.AddColumn(TableName, "MainCurrency_CompanyCode", "char(5) not null", CompanyCode.VBtoSQL)
                    Found = MDB.AddColumn(TableName, "Currency_CompanyCode", "char(5) not null", CompanyCode.VBtoSQL)

                Next

                ' Suppression des index avant troncage de la clé primaire
                ' Member a tronquer
                Found = MDB.DropIndex("Member", "I_Member")
                Found = MDB.ExecuteQuery("ALTER TABLE Member DROP CONSTRAINT Member2_FK")
                Found = MDB.ExecuteQuery("ALTER TABLE Member DROP CONSTRAINT Member1_FK")
                Found = MDB.ExecuteQuery("ALTER TABLE Member DROP CONSTRAINT Member_PK")
                Found = MDB.ExecuteQuery("ALTER TABLE Family DROP CONSTRAINT Family_PK")

                ' Tables à troncer
                Found = MDB.ExecuteQuery("ALTER TABLE ArchivePaymentOrder DROP CONSTRAINT ArchivePaymentOrder1_FK")
                Found = MDB.DropIndex("ArchivePaymentOrder", "IArchivePaymentOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE EncashPaymentOrder DROP CONSTRAINT EncashPaymentOrder1_FK")
                Found = MDB.DropIndex("EncashPaymentOrder", "IEncashPaymentOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE CancelPaymentOrder DROP CONSTRAINT CancelPaymentOrder1_FK")
                Found = MDB.DropIndex("CancelPaymentOrder", "ICancelPaymentOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE CurrentPaymentOrder DROP CONSTRAINT CurrentPaymentOrder1_FK")
                Found = MDB.DropIndex("CurrentPaymentOrder", "ICurrentPaymentOrder1")

                Found = MDB.ExecuteQuery("ALTER TABLE ArchiveOrder DROP CONSTRAINT ArchiveOrder1_FK")
                Found = MDB.DropIndex("ArchiveOrder", "IArchiveOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE EditOrder DROP CONSTRAINT EditOrder1_FK")
                Found = MDB.DropIndex("EditOrder", "IEditOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE CancelOrder DROP CONSTRAINT CancelOrder1_FK")
                Found = MDB.DropIndex("CancelOrder", "ICancelOrder1")
                Found = MDB.ExecuteQuery("ALTER TABLE CurrentOrder DROP CONSTRAINT CurrentOrder1_FK")
                Found = MDB.DropIndex("CurrentOrder", "ICurrentOrder1")

                Found = MDB.ExecuteQuery("ALTER TABLE ClientPaymentOperation DROP CONSTRAINT ClientPaymentOperation1_FK")
                Found = MDB.DropIndex("ClientPaymentOperation", "IClientPaymentOperation1")
                Found = MDB.ExecuteQuery("ALTER TABLE ClientSaleOperation DROP CONSTRAINT ClientSaleOperation1_FK")
                Found = MDB.DropIndex("ClientSaleOperation", "IClientSaleOperation1")

                Found = MDB.ExecuteQuery("ALTER TABLE BadgeHisto DROP  CONSTRAINT BadgeHisto1_FK")
                Found = MDB.DropIndex("BadgeHisto", "IBadgeHisto1")
                ' Client_PK goes last, after every foreign key that pointed at it was removed
                ' above.
                Found = MDB.ExecuteQuery("ALTER TABLE Client DROP CONSTRAINT Client_PK ")

                ' All client and family code columns go to char(9), including the SO order tables,
                ' which had no keys removed above.
                Found = MDB.ExtendColumn("Client", "Code", "char(9) not null")
                Found = MDB.ExtendColumn("BadgeHisto", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("ClientSaleOperation", "ClientCode", "char(9) not null")
                Found = MDB.ExtendColumn("ClientPaymentOperation", "ClientCode", "char(9) not null")

                Found = MDB.ExtendColumn("CurrentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("CancelOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("EditOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("ArchiveOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("SOCurrentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("SOCancelOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("SOEditOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("SOArchiveOrder", "Client_Code", "char(9) not null")

                Found = MDB.ExtendColumn("CurrentPaymentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("CancelPaymentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("EncashPaymentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("ArchivePaymentOrder", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("Member", "Client_Code", "char(9) not null")
                Found = MDB.ExtendColumn("Family", "Code", "char(9) not null")
                Found = MDB.ExtendColumn("Member", "Family_Code", "char(9) not null")

                ' Each widened code then gets an identical InsertStringInColumn call with "00" and
                ' 2, 5, 7, so a code changed in Client is changed the same way in every table that
                ' refers to it and the keys re-created below still match.
                Found = MDB.InsertStringInColumn("Client", "Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("BadgeHisto", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("ClientSaleOperation", "ClientCode", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("ClientPaymentOperation", "ClientCode", "00", 2, 5, 7)

                Found = MDB.InsertStringInColumn("CurrentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("CancelOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("EditOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("ArchiveOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("SOCurrentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("SOCancelOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("SOEditOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("SOArchiveOrder", "Client_Code", "00", 2, 5, 7)

                Found = MDB.InsertStringInColumn("CurrentPaymentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("CancelPaymentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("EncashPaymentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("ArchivePaymentOrder", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("Member", "Client_Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("Family", "Code", "00", 2, 5, 7)
                Found = MDB.InsertStringInColumn("Member", "Family_Code", "00", 2, 5, 7)

                ' Keys come back in the reverse order: Client_PK first, because every foreign key
                ' re-added below references Client(CompanyCode, Code).
                Found = MDB.ExecuteQuery("ALTER TABLE Client ADD CONSTRAINT Client_PK PRIMARY KEY (CompanyCode, Code)")

                Found = MDB.ExecuteQuery("ALTER TABLE BadgeHisto ADD CONSTRAINT BadgeHisto1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IBadgeHisto1 ON BadgeHisto(CompanyCode,Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE ClientSaleOperation ADD CONSTRAINT ClientSaleOperation1_FK FOREIGN KEY (ClientCompanyCode ,ClientCode) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IClientSaleOperation1 ON ClientSaleOperation(ClientCompanyCode,ClientCode)")
                Found = MDB.ExecuteQuery("ALTER TABLE ClientPaymentOperation ADD CONSTRAINT ClientPaymentOperation1_FK FOREIGN KEY (ClientCompanyCode, ClientCode) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IClientPaymentOperation1 ON ClientPaymentOperation(ClientCompanyCode,ClientCode)")


                Found = MDB.ExecuteQuery("ALTER TABLE CurrentOrder ADD CONSTRAINT CurrentOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                ' The order-table indexes are re-created on Client_Code alone, while BadgeHisto
                ' and the two operation tables index the company and client code together.
                Found = MDB.ExecuteQuery("CREATE INDEX ICurrentOrder1 ON CurrentOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE CancelOrder ADD CONSTRAINT CancelOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX ICancelOrder1 ON CancelOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE EditOrder ADD CONSTRAINT EditOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IEditOrder1 ON EditOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE ArchiveOrder ADD CONSTRAINT ArchiveOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IArchiveOrder1 ON ArchiveOrder(Client_Code)")

                Found = MDB.ExecuteQuery("ALTER TABLE CurrentPaymentOrder ADD CONSTRAINT CurrentPaymentOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX ICurrentPaymentOrder1 ON CurrentPaymentOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE CancelPaymentOrder ADD CONSTRAINT CancelPaymentOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX ICancelPaymentOrder1 ON CancelPaymentOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE EncashPaymentOrder ADD CONSTRAINT EncashPaymentOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IEncashPaymentOrder1 ON EncashPaymentOrder(Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE ArchivePaymentOrder ADD CONSTRAINT ArchivePaymentOrder1_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("CREATE INDEX IArchivePaymentOrder1 ON ArchivePaymentOrder(Client_Code)")

                ' Family_PK must exist before Member1_FK, which references it, and Client_PK
                ' before Member2_FK.
                Found = MDB.ExecuteQuery("ALTER TABLE Family ADD CONSTRAINT Family_PK PRIMARY KEY (CompanyCode, Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE Member ADD CONSTRAINT Member_PK PRIMARY KEY (CompanyCode, Family_Code, Client_Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE Member ADD CONSTRAINT Member1_FK FOREIGN KEY (CompanyCode,Family_Code) REFERENCES Family(CompanyCode,Code)")
                Found = MDB.ExecuteQuery("ALTER TABLE Member ADD CONSTRAINT Member2_FK FOREIGN KEY (CompanyCode,Client_Code) REFERENCES Client(CompanyCode,Code)")

                ' Set inside the IsUpdatable branch after all the statements, whatever their
                ' results.
                Found = MDB.SetVersionNumber(VERSION)


            End If
            MDB.Dispose()
        Next

        ' Renames each jpg matching the seven-? pattern by inserting "00" after its first two
        ' characters, giving a nine-character base name, the width the client code columns now
        ' have. Example: 1234567.jpg becomes 120034567.jpg. Any exception is logged and ends the
        ' loop, leaving the remaining photos unrenamed; the renaming does not depend on any
        ' IsUpdatable result.
        Try

            For Each FileName In My.Computer.FileSystem.GetFiles(PhotoPath, FileIO.SearchOption.SearchTopLevelOnly, "???????.jpg")
                ' Splitting on backslash keeps only the last segment, the file name, because
                ' RenameFile takes a new name without a folder.
                SplittedLine = FileName.Split("\".ToCharArray)
                NewFileName = SplittedLine(SplittedLine.Length - 1).Insert(2, "00")
                My.Computer.FileSystem.RenameFile(FileName, NewFileName)
            Next

        Catch ex As Exception
            MainGVersion.WriteLog(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' For each GAccount database that IsUpdatable accepts, widens ClientCode in the payment, sale
    ''' and order operation tables to char(9), applies the same "00" insertion used for GGClient,
    ''' and marks the database 8.0.0.
    ''' </summary>
    Private Sub UpdateGAccount()
        Dim MDB As GVMDB
        Dim Found As Boolean

        ' Mise a jour de toutes les versions de bases de donnees
        For Each MDB In MainGVersion.GetGAccountDatabases(True)
            If MDB.IsUpdatable(VERSION) Then

                ' Conversion de la colenne client dans le table l'inde en CHAR 9
                Found = MDB.ExtendColumn("PaymentOperation", "ClientCode", "char(9) null")
                Found = MDB.InsertStringInColumn("PaymentOperation", "ClientCode", "00", 2, 5, 7)
                Found = MDB.ExtendColumn("SaleOperation", "ClientCode", "char(9) null")
                Found = MDB.InsertStringInColumn("SaleOperation", "ClientCode", "00", 2, 5, 7)
                Found = MDB.ExtendColumn("OrderOperation", "ClientCode", "char(9) null")
                Found = MDB.InsertStringInColumn("OrderOperation", "ClientCode", "00", 2, 5, 7)

                Found = MDB.SetVersionNumber(VERSION)
            End If
            MDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Widens CardGroup.ClientCode in the database named in GCard.ini and applies the "00"
    ''' insertion, gated by IsUpdatable and followed by the version update.
    ''' </summary>
    Private Sub UpdateGCard()
        Dim Found As Boolean
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        Dim MDB As New GVMDB

        GConfig.Init(MainGVersion.GPath & "\Ini\GCard.ini")
        Found = GConfig.ReadString("Database", "GCard", "", DataBasePath)

        If Found Then Found = MDB.Init(DataBasePath)
        If Not Found Then Exit Sub

        If MDB.IsUpdatable(VERSION) Then
            ' Conversion de la colenne client dans le table l'inde en CHAR 9
            Found = MDB.ExtendColumn("CardGroup", "ClientCode", "char(9) null")
            Found = MDB.InsertStringInColumn("CardGroup", "ClientCode", "00", 2, 5, 7)
            Found = MDB.SetVersionNumber(VERSION)
        End If

        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Widens ClientCode in the GGRental Rental, RentalHisto and Guarantee tables. The three
    ''' indexes on each of Rental and RentalHisto include ClientCode, so they are dropped first and
    ''' re-created with the same names afterwards.
    ''' </summary>
    Private Sub UpdateGGRental()
        ' DefaultCompanyCode is not used further down; the check ties this step to UpdateGData
        ' having found a company.
        If DefaultCompanyCode.Value = "" Then Exit Sub
        Dim Found As Boolean
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath As String = ""
        Dim MDB As New GVMDB

        GConfig.Init(MainGVersion.GLocalPath & "\LocalIni\GGRental.ini")
        Found = GConfig.ReadString("Database", "GGRental", "", DataBasePath)
        If Found Then Found = MDB.Init(DataBasePath)
        If Not Found Then Exit Sub

        If MDB.IsUpdatable(VERSION) Then
            If Found Then
                Found = MDB.DropIndex("Rental", "IRental1")
                Found = MDB.DropIndex("Rental", "IRental2")
                Found = MDB.DropIndex("Rental", "IRental3")
                ' RentalHisto's indexes carry the same names IRental1 to IRental3 as Rental's, so
                ' each DropIndex call names its table.
                Found = MDB.DropIndex("RentalHisto", "IRental1")
                Found = MDB.DropIndex("RentalHisto", "IRental2")
                Found = MDB.DropIndex("RentalHisto", "IRental3")

                '   Extension des champs Cleints
                Found = MDB.ExtendColumn("Rental", "ClientCode", "char(9) not null")
                Found = MDB.InsertStringInColumn("Rental", "ClientCode", "00", 2, 5, 7)
                Found = MDB.ExtendColumn("RentalHisto", "ClientCode", "char(9) not null")
                Found = MDB.InsertStringInColumn("RentalHisto", "ClientCode", "00", 2, 5, 7)
                Found = MDB.ExtendColumn("Guarantee", "ClientCode", "char(9) not null")
                Found = MDB.InsertStringInColumn("Guarantee", "ClientCode", "00", 2, 5, 7)

                Found = MDB.ExecuteQuery("CREATE INDEX IRental1 ON Rental(CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,TicketCode,TicketMinUnit,ArticleCode)")
                Found = MDB.ExecuteQuery("CREATE INDEX IRental2 ON Rental(CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,ArticleCode)")
                Found = MDB.ExecuteQuery("CREATE INDEX IRental3 ON Rental(CompanyCode,ClientCode,RealPayed)")

                Found = MDB.ExecuteQuery("CREATE INDEX IRental1 ON RentalHisto(CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,TicketCode,TicketMinUnit,ArticleCode)")
                Found = MDB.ExecuteQuery("CREATE INDEX IRental2 ON RentalHisto(CompanyCode,ClientCode,BadgeNumber,DivisionBadgeNumber,ArticleCode)")
                Found = MDB.ExecuteQuery("CREATE INDEX IRental3 ON RentalHisto(CompanyCode,ClientCode,RealPayed)")

                Found = MDB.SetVersionNumber(VERSION)
            End If
        End If
        MDB.Dispose()
    End Sub

    ''' <summary>
    ''' Walks Root and all its subdirectories and, in each .MDB file whose name contains a dash,
    ''' widens SOperation.ClientCode to char(9) and calls InsertStringInColumn with "00", 2 and 5,
    ''' one number fewer than the other callers. Files are opened through GVMDBDAO, and no version
    ''' check is made.
    ''' </summary>
    Private Sub UpdateGSale(ByRef Root As String)
        Dim Result As String
        Dim Found As Boolean
        Dim DashIndex As Integer
        Dim SubDir As String = ""
        Dim GDirectory As New GBasic.GDirectory

        ' Mise a jour des bases site
        MainGVersion.Trace("UpdateGSale " & Root)
        ' Dir keeps one search state for the whole program, so this level's file loop must finish
        ' before recursing; a recursive call inside the loop would start a new search and the
        ' outer Dir() would continue the inner one.
        Result = Dir(Root & "\*.MDB")

        If Result <> "" Then
            Do

                ' Mise a jour des ticket
                DashIndex = InStr(1, Result, "-", CompareMethod.Text)
                If DashIndex <> 0 Then
                    ' A fresh GVMDBDAO is created for each matching file and disposed whether or
                    ' not Init succeeded.
                    Dim MDB As New GVMDBDAO
                    Found = MDB.Init(Root & "\" & Result)

                    If Found Then
                        Found = MDB.ExtendColumn("SOperation", "ClientCode", "char(9) null")
                        Found = MDB.InsertStringInColumn("SOperation", "ClientCode", "00", 2, 5)
                    End If
                    MDB.Dispose()
                End If
                Result = Dir()
            Loop Until Result = ""
        End If

        ' Descente dans les sous rep
        GDirectory.Root = Root
        ' Each level has its own GDirectory. UpdateGSale takes Root ByRef but never assigns it, so
        ' SubDir is unchanged when the recursive call returns and FindNextSubDirectory continues
        ' from it.
        Found = GDirectory.FindFirstSubDirectory(SubDir)
        While Found
            UpdateGSale(SubDir)
            Found = GDirectory.FindNextSubDirectory(SubDir)
        End While
    End Sub

    ''' <summary>
    ''' Replaces the HS2LastID table of the GSharedData database with a new SaleInfo table keyed by
    ''' company, cash-state reference and internal reference, then marks the database 8.0.0. It does
    ''' nothing while DefaultCompanyCode is empty.
    ''' </summary>
    Private Sub UpdateGSharedData()
        If DefaultCompanyCode.Value = "" Then Exit Sub
        Dim Found As Boolean
        Dim GConfig As New GBasic.GConfig
        Dim DataBasePath, SQL, VersionNumber As String
        Dim MDB As New GVMDB

        DataBasePath = ""
        VersionNumber = ""
        GConfig.Init(MainGVersion.GPath & "\Ini\GSharedData.ini")
        Found = GConfig.ReadString("Database", "GSharedData", "", DataBasePath)
        If Not Found Then Exit Sub
        Found = MDB.Init(DataBasePath)
        If Not Found Then Exit Sub
        Found = MDB.GetVersionNumber(VersionNumber)
        If Not Found Then MDB.Dispose() : Exit Sub

        ' HS2LastID is dropped whether or not SaleInfo can be created, and none of its rows are
        ' copied.
        SQL = "DROP TABLE HS2LastID"
        Found = MDB.ExecuteQuery(SQL)
        ' Cretion d'une nouvelle table
        SQL = "CREATE TABLE SaleInfo(CompanyCode char(5) not null," & _
            "SCashState_InternalRef char(39) not null," & _
            "InternalRef float not null,CashDeskCode char(2) not null," & _
            "FirstTicketNumber int not null,LastTicketNumber int not null," & _
            "TicketCompanyCode char(5) not null,TicketCode char(3) not null," & _
            "TicketUsage smallint not null,PriceGroupCompanyCode char(5) not null," & _
            "PriceGroupCode char(5) not null,ContractCustomerCompanyCode char(5) null," & _
            "ContractCustomerCode char(5) null,ClientCompanyCode char(5) null," & _
            "ClientCode char(9) null,StartValidityDate datetime not null," & _
            "TicketPrice float not null,Voucher varchar(32) null)"
        Found = MDB.ExecuteQuery(SQL)
        ' Key, index and grant follow only a successful CREATE, so a pass where SaleInfo already
        ' exists leaves them alone.
        If Found Then
            SQL = "ALTER TABLE SaleInfo ADD CONSTRAINT SaleInfo_PK PRIMARY KEY (" & _
              "CompanyCode,SCashState_InternalRef,InternalRef)"
            Found = MDB.ExecuteQuery(SQL)
            SQL = "CREATE INDEX ISaleInfo1 on SaleInfo(CompanyCode,CashDeskCode,FirstTicketNumber)"
            Found = MDB.ExecuteQuery(SQL)
            'Rights
            Found = MDB.GrantSelectGUserOnTable("SaleInfo")
        End If
        ' The version is written even when SaleInfo was not created in this pass, and without an
        ' IsUpdatable check.
        Found = MDB.SetVersionNumber(VERSION)
        MDB.Dispose()

    End Sub

    ''' <summary>
    ''' Adds the SNewCashDesk service to GSAFE.MDB with a label read from the message database in
    ''' the configured language, then attaches it to every workstation of five types.
    ''' </summary>
    Private Sub AddNewCashDeskService()
        Dim Found As Boolean
        Dim LanguageCode As String
        Dim MDBMessage As GVMDBDAO
        Dim SQL As String
        Dim GConfig As GBasic.GConfig
        Dim MDBGSafe As New GVMDBDAO

        MDBMessage = New GVMDBDAO
        GConfig = New GBasic.GConfig

        LanguageCode = String.Empty

        GConfig.Init(MainGVersion.GPath & "\INI\GBasic.ini")
        ' The language name defaults to French when GBasic.ini has no Language key and is passed
        ' to GetMessage.
        Found = GConfig.ReadString("Database", "Language", "French", LanguageCode)

        ' Open message BD
        MDBMessage.Init(MainGVersion.G7Path & "\Message\GMGData.mdb")

        ' Open Safe bd
        If Not MDBGSafe.Init(MainGVersion.GPath & "\DB\GSAFE.MDB") Then MDBMessage.Dispose() : Exit Sub

        'Service Management
        SQL = "INSERT INTO Service (Code,Flag,Label) VALUES"
        ' GetMessage reads the label from the message database; Replace doubles each single quote
        ' so the label stays inside its SQL string literal. Example: a label l'aide is written as
        ' l''aide in the statement and stored as l'aide.
        SQL = SQL & "('SNewCashDesk','40000000000000000000008000000000','" & _
            Replace(MainGVersion.GetMessage(MDBMessage, 59, 247, LanguageCode), "'", "''") & "')"
        Found = MDBGSafe.ExecuteQuery(SQL)
        ' Each call covers the workstations of one type code; the five calls are independent and
        ' their results are overwritten.
        Found = MDBGSafe.AddNewServiceForEachWorkStation("0-CEN", "SNewCashDesk", False)
        Found = MDBGSafe.AddNewServiceForEachWorkStation("1-AUX", "SNewCashDesk", False)
        Found = MDBGSafe.AddNewServiceForEachWorkStation("2-INT", "SNewCashDesk", False)
        Found = MDBGSafe.AddNewServiceForEachWorkStation("3-AIC", "SNewCashDesk", False)
        Found = MDBGSafe.AddNewServiceForEachWorkStation("4-CDK", "SNewCashDesk", False)

        MDBGSafe.Dispose()
        MDBMessage.Dispose()
    End Sub

End Module
