Imports System.IO

''' <summary>
''' Each test lays a fresh installation at some version, may alter its databases with SQL first,
''' then runs GVersion and reads the files back through Query and IniValue.
''' </summary>
Public Class UpgradeTests

    ''' <summary>
    ''' Query opens with FailIfMissing=True, so a missing file throws instead of yielding an empty
    ''' database, and an empty Ixnorel table fails at Rows(0).
    ''' </summary>
    Private Shared Function Version(ByVal file As String) As String
        Return CStr(Installation.Query(file, "SELECT VersionNumber FROM Ixnorel").Rows(0)(0))
    End Function

    Private Shared Function Columns(ByVal file As String, ByVal table As String) As String()
        Return Installation.Query(file, "PRAGMA table_info(" & table & ")").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name")).Trim()).ToArray()
    End Function

    ''' <summary>
    ''' Each statement runs on its own connection, in order, so later statements see earlier
    ''' changes; the returned tables are dropped.
    ''' </summary>
    Private Shared Sub Exec(ByVal file As String, ParamArray statements As String())
        For Each statement In statements
            Installation.Query(file, statement)
        Next
    End Sub

    ''' <summary>Runs GVersion -admin, answering every box; every step must end without an exception.</summary>
    Private Shared Sub AdminRunsEveryStep(ByVal inst As Installation)
        ' The "*" form presses Return on every visible GVersion window every 300 ms until the
        ' process ends, so it answers any number of boxes.
        Assert.Equal(0, inst.GVersion("-admin", "*GVersion|Return").ExitCode)
        Assert.DoesNotContain("Exception", inst.LogText())
        ' GBasic.ini reading 21.0.0 shows the run reached the target; when a step fails, the same
        ' key goes back to the old version.
        Assert.Equal("21.0.0", inst.IniValue(Path.Combine(inst.GPath, "INI", "GBasic.ini"), "IXNOREL", "VERSION"))
    End Sub

    <Fact>
    Public Sub Admin_From19_BringsSettingsAndDatabasesTo21()
        Dim inst As New Installation("--version", "19.0.0")
        Dim db = Function(name As String) Path.Combine(inst.GPath, "DB", name & ".mdb")
        ' No answers are given, so the whole run from 19.0.0 must end without showing a box.
        Assert.Equal(0, inst.GVersion("-admin").ExitCode)

        For Each ini In Directory.GetFiles(Path.Combine(inst.GPath, "INI"), "*.ini")
            Assert.Equal("21.0.0", inst.IniValue(ini, "IXNOREL", "VERSION"))
        Next
        For Each mdb In Directory.GetFiles(Path.Combine(inst.GPath, "DB"), "*.mdb", SearchOption.AllDirectories)
            Assert.Equal("21.0.0", Version(mdb))
        Next
        Assert.Equal("gsdlogin", Installation.Query(db("GSDControl"), "SELECT SqlLogin FROM Config").Rows(0)(0))
        Assert.Contains("PersonalData", Columns(db("GData"), "MoreInfo"))
        Dim config = Columns(db("GACDTA"), "Config")
        Assert.Contains("BaseServiceURL", config)
        Assert.Contains("UseOcc", config)
        ' The dropped columns; the log check below shows the drop ran, with its "OK" on the next
        ' CRLF-separated line.
        Assert.DoesNotContain("InventoryServiceURL", config)
        Assert.DoesNotContain("SalesServiceURL", config)
        ' The GSafe service label must equal the English message text of domain 59, code 282,
        ' which the failing-step test blanks.
        Dim label = Installation.Query(Path.Combine(inst.G7, "Message", "GMGData.mdb"), "SELECT English FROM Message WHERE Domain=59 AND Code=282").Rows(0)(0)
        Assert.Equal(label, Installation.Query(db("GSafe"), "SELECT Label FROM Service WHERE Code='SED3VExcelSheets'").Rows(0)(0))
        Dim log = inst.LogText()
        Assert.Contains("[GACDTA] ExecuteQuery ALTER TABLE Config DROP COLUMN SalesServiceURL" & vbCrLf & "OK", log)
        Assert.Contains("Fin du GVersion", log)
    End Sub

    <Fact>
    Public Sub Admin_From10_OnDatabasesWithOnlyIxnorel_RunsEveryStep()
        ' The loop checks only five steps by their CONVERSION lines, and Contains does not check
        ' their order.
        Dim inst As New Installation("--version", "10.0.0", "--only-ixnorel")
        AdminRunsEveryStep(inst)
        Dim log = inst.LogText()
        For Each v In {"10.1.0", "11.0.0", "15.0.0", "19.0.0", "21.0.0"}
            Assert.Contains("CONVERSION " & v, log)
        Next
        ' Only the start of the failure message is matched, so any ending counts.
        Assert.DoesNotContain("La conversion a echou", log)
        Assert.Equal("21.0.0", Version(Path.Combine(inst.GPath, "DB", "GData.mdb")))
    End Sub

    <Fact>
    Public Sub Admin_WhenTheFirstStepFails_PutsTheOldVersionBackInGBasicIni()
        Dim inst As New Installation("--version", "20.0.0")
        ' A service label with no text in any language makes the 21.0.0 step fail.
        Exec(Path.Combine(inst.G7, "Message", "GMGData.mdb"), "UPDATE Message SET French=NULL, English=NULL WHERE Domain=59 AND Code=282")
        ' GVersion still exits with 0 when a step fails; the failure shows only in the log and the
        ' restored version.
        Assert.Equal(0, inst.GVersion("-admin", "*GVersion|Return").ExitCode)
        Assert.Contains("CONVERSION 21.0.0", inst.LogText())
        Assert.Equal("20.0.0", inst.IniValue(Path.Combine(inst.GPath, "INI", "GBasic.ini"), "IXNOREL", "VERSION"))
    End Sub

    <Fact>
    Public Sub Admin_From10_KeepsActionPadDescriptionsThatHoldNoXml()
        Dim inst As New Installation("--version", "10.0.0")
        Dim gdata = Path.Combine(inst.GPath, "DB", "GData.mdb")
        ' Neither description is XML, and 'x>y' holds a markup character; both must come back
        ' unchanged, while Label and IsSystem stay NULL.
        Exec(gdata, "CREATE TABLE ActionPad (CompanyCode char(5) not null, Code varchar(32) not null, Label varchar(64) null, XMLDescription text null, IsSystem bit null)",
             "INSERT INTO ActionPad (CompanyCode, Code, XMLDescription) VALUES ('01', 'P1', 'plain text')",
             "INSERT INTO ActionPad (CompanyCode, Code, XMLDescription) VALUES ('01', 'P2', 'x>y')")
        AdminRunsEveryStep(inst)
        Assert.Equal({"plain text", "x>y"}, Installation.Query(gdata, "SELECT XMLDescription FROM ActionPad ORDER BY Code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub Admin_From10_1_ConvertsEveryCompanyOfGData()
        Dim inst As New Installation("--version", "10.1.0", "--company", "01,02")
        Dim gdata = Path.Combine(inst.GPath, "DB", "GData.mdb")
        ' Company 01 gets B2BOrderBy 1 and a tax period at rate 0; company 02 keeps B2BOrderBy
        ' NULL, has no tax, and has a ticket parameter with no tax code.
        Exec(gdata, "ALTER TABLE Company ADD Logo text null", "ALTER TABLE Company ADD B2BOrderBy int null",
             "UPDATE Company SET Logo='TG9nbzAx', B2BOrderBy=1 WHERE Code='01'", "UPDATE Company SET Logo='TG9nbzAy' WHERE Code='02'",
             "CREATE TABLE PriceGroupLinkTicket (CompanyCode char(5) not null, Code char(5) not null, Optional bit not null)",
             "INSERT INTO PriceGroupLinkTicket VALUES ('01', 'A', 1)", "INSERT INTO PriceGroupLinkTicket VALUES ('02', 'A', 1)",
             "CREATE TABLE Tax (CompanyCode char(5) not null, Code char(5) not null, Label varchar(32) null, ExternalRef varchar(32) null)",
             "CREATE TABLE TaxPeriod (CompanyCode char(5) not null, InternalRef varchar(32) null, Tax_Code char(5) not null, Rate float not null, StartDate datetime null)",
             "INSERT INTO TaxPeriod (CompanyCode, Tax_Code, Rate) VALUES ('01', 'T0', 0)",
             "CREATE TABLE ParamTicket (CompanyCode char(5) not null, Code char(5) not null, TaxCode char(5) null, Tax_CompanyCode char(5) null)",
             "INSERT INTO ParamTicket (CompanyCode, Code) VALUES ('02', 'PT')")
        AdminRunsEveryStep(inst)

        ' Convert.ToString turns DBNull into an empty string and Trim drops padding, so each value
        ' compares as plain text.
        Dim rows = Function(sql As String) Installation.Query(gdata, sql).Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0)).Trim()).ToArray()
        ' CAST AS text reads Logo back as text whatever column type the run leaves, so both values
        ' must survive unchanged.
        Assert.Equal({"TG9nbzAx", "TG9nbzAy"}, rows("SELECT CAST(Logo AS text) FROM Company ORDER BY Code"))
        Assert.Equal({"1", "1"}, rows("SELECT LinkTicketType FROM PriceGroupLinkTicket ORDER BY CompanyCode"))
        Assert.Equal({"2", "0"}, rows("SELECT Representation FROM DataPresentation WHERE DataType IN (5, 6) ORDER BY DataType"))
        ' Company 02 had no tax at all; afterwards a NOTAX tax exists for it and its ticket
        ' parameter points at it.
        Assert.Equal({"NOTAX"}, rows("SELECT TaxCode FROM ParamTicket WHERE CompanyCode='02'"))
        Assert.Equal({"NOTAX"}, rows("SELECT Code FROM Tax WHERE CompanyCode='02'"))
    End Sub

    <Fact>
    Public Sub Admin_From14_OnAnSqlServerGdtaWithoutWebCashDesks_RunsEveryStep()
        ' With --sql GDTA, that database is a SQLite file in the (local) folder of
        ' GSQLSERVER_DATA, which Exec alters directly; the table name starts with a digit, so it
        ' needs brackets.
        Dim inst As New Installation("--version", "14.0.0", "--sql", "GDTA")
        Exec(Path.Combine(inst.Env("GSQLSERVER_DATA"), "(local)", "GDTA.db"),
             "CREATE TABLE [370WebCashDesk] (CompanyCode char(5) not null, ContractorId smallint not null, CashDeskId int null, ClientID varchar(50) not null, UserName varchar(15) not null, TicketSellerName varchar(15) null)")
        AdminRunsEveryStep(inst)
    End Sub

    <Fact>
    Public Sub Admin_WithSqlServerDatabases_StampsThemAndChecksTheSharedDatabases()
        Dim inst As New Installation("--version", "19.0.0", "--sql", "GSale", "--accounts", "SQL")
        ' An .mdb left under DB for a SQL Server DSN, at another version; an Access one gone.
        Dim leftover = Path.Combine(inst.GPath, "DB", "GSale.mdb")
        File.Copy(Path.Combine(inst.GPath, "DB", "GDTA.mdb"), leftover)
        File.Delete(Path.Combine(inst.GPath, "DB", "GStock.mdb"))
        Assert.Equal(0, inst.GVersion("-admin").ExitCode)

        Dim server = Path.Combine(inst.Env("GSQLSERVER_DATA"), "(local)")
        ' The SQL Server files, including the per-company GAccount01 and GInvoicing01, are stamped
        ' 21.0.0 in Ixnorel.
        Assert.Equal("21.0.0", Version(Path.Combine(server, "GSale.db")))
        Assert.Equal("21.0.0", Version(Path.Combine(server, "GAccount01.db")))
        Assert.Equal("21.0.0", Version(Path.Combine(server, "GInvoicing01.db")))
        ' The leftover .mdb is gone from DB, while OLDDB\GSale1.mdb still reads 19.0.0.
        Assert.False(File.Exists(leftover))
        Assert.Equal("19.0.0", Version(Path.Combine(inst.GPath, "OLDDB", "GSale1.mdb")))
        ' GStock.mdb, deleted before the run, exists again at 21.0.0.
        Assert.Equal("21.0.0", Version(Path.Combine(inst.GPath, "DB", "GStock.mdb")))
    End Sub

    <Fact>
    Public Sub Admin_OnANewerInstallation_SaysSoAndChangesNothing()
        ' 22.0.0 is above the 21.0.0 target; one box whose caption matches "mise" is answered, and
        ' GBasic.ini, GData.mdb and the absent UpdateAP marker show nothing changed.
        Dim inst As New Installation("--version", "22.0.0")
        Assert.Equal(0, inst.GVersion("-admin", "mise|Return").ExitCode)
        Assert.Equal("22.0.0", inst.IniValue(Path.Combine(inst.GPath, "INI", "GBasic.ini"), "IXNOREL", "VERSION"))
        Assert.Equal("22.0.0", Version(Path.Combine(inst.GPath, "DB", "GData.mdb")))
        Assert.False(File.Exists(Path.Combine(inst.GPath, "UpdateAP")))
    End Sub

    <Fact>
    Public Sub Interactive_ConfirmedWithBackup_CopiesDbAndIniThenUpgrades()
        Dim inst As New Installation("--version", "19.0.0")
        Dim caption = "mise"
        ' An empty switch takes the interactive path; three boxes whose caption matches "mise" are
        ' answered in turn, each waited for up to 120 seconds.
        Assert.Equal(0, inst.GVersion("", caption & "|Return", caption & "|Return", caption & "|Return").ExitCode)
        ' The backups sit in DB19.0.0 and INI19.0.0, the folder name plus the old version, and
        ' keep 19.0.0 while DB moves to 21.0.0.
        Assert.Equal("19.0.0", Version(Path.Combine(inst.GPath, "DB19.0.0", "GData.mdb")))
        Assert.Equal("19.0.0", inst.IniValue(Path.Combine(inst.GPath, "INI19.0.0", "GBasic.ini"), "IXNOREL", "VERSION"))
        Assert.Equal("21.0.0", Version(Path.Combine(inst.GPath, "DB", "GData.mdb")))
    End Sub
End Class
