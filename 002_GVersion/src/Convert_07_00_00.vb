' Upgrades existing databases and installed files to the 07.00.00 data layout. Conversion_07_00_00
' drives it by calling each step once, in a fixed order, after writing a trace line. Each step
' opens its own database object, runs schema changes and row updates or deletions, then disposes
' the object. The changes include added columns, dropped and recreated views, a new table and a
' column rebuild. Database paths come from ini files under GPath or GLocalPath, or, for sale
' files, from a recursive scan of GPath\DB. Most statement results are stored in bOk and then
' overwritten, so a failed statement does not stop the ones after it; only opening a database and
' reading its version decide whether a step runs at all.
Option Strict Off
Option Explicit On

Imports GBasic.GDirectory
Imports GBasic.GDeclaration
Imports GBasic.GConfig

''' <summary>
''' The constant, type and variable regions are empty, so every procedure works only on its own
''' locals and the shared paths imported from GBasic.
''' </summary>
Module Convert_07_00_00


#Region "Private constantes"
#End Region

#Region "Private types"
#End Region

#Region "Private variables"
#End Region

#Region "Private functions prototypes"
    ''' <summary>
    ''' Adds the IsAlreadyStored bit column to SaleOperation, passing "0" with the not null type, in
    ''' each database that GetGAccountDatabases(True) returns. Each database is disposed inside the
    ''' loop right after its change. A failed AddColumn on one database does not skip the others,
    ''' because bOk is never tested.
    ''' </summary>
    Private Sub UpdateGAccount()
        Dim bOk As Boolean
        Dim DBGAccount As GVMDB
        For Each DBGAccount In GetGAccountDatabases(True)
            bOk = DBGAccount.AddColumn("SaleOperation", "IsAlreadyStored", "bit not null", "0")
            DBGAccount.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds seven list views in the database named by the GData key of the Database section of
    ''' Ini\GData.ini. It then adds bank columns to Account, removes the rows tied to the EXTEN
    ''' group type and adds a cash desk column. All seven drops run before any create, because
    ''' CREATE VIEW fails when the name is still in use; this way every name is free before its view
    ''' is recreated.
    ''' </summary>
    Private Sub UpdateGData()
        Dim bOk As Boolean
        Dim GLocal As GConfig
        Dim SDBFilePath As String
        Dim SDelete As String
        Dim SDatabase As String
        Dim DBGData As GVMDB
        Dim SVersion As String

        GLocal = New GConfig
        SDBFilePath = ""
        DBGData = New GVMDB
        SVersion = ""

        ' The ini location is fixed under GPath, but the database path itself is read from the
        ' ini, so the ini decides which database is upgraded.
        GLocal.Init(GPath & "\Ini\GData.ini")
        bOk = GLocal.ReadString("Database", "GData", "", SDBFilePath)

        ' Each step runs only if the one before succeeded. A missing or empty ini value, a
        ' database that will not open or a version that cannot be read all end the procedure,
        ' after disposing the object, with no schema change made.
        If bOk Then bOk = DBGData.Init(SDBFilePath)
        If bOk Then bOk = DBGData.GetVersionNumber(SVersion)
        If bOk = False Then
            DBGData.Dispose()
            Exit Sub
        End If

        ' On the EDBJet base type the old list is removed with DROP TABLE, on any other type with
        ' DROP VIEW. The result of each drop is overwritten, so a list that does not exist yet
        ' does not stop the rest.
        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE CalendarList"
        Else
            SDelete = "DROP VIEW CalendarList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE CalendarsList"
        Else
            SDelete = "DROP VIEW CalendarsList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE PriceGroupList"
        Else
            SDelete = "DROP VIEW PriceGroupList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE PGroupTicketList"
        Else
            SDelete = "DROP VIEW PGroupTicketList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE PrintingFormatTextFieldList"
        Else
            SDelete = "DROP VIEW PrintingFormatTextFieldList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE CalendarList2"
        Else
            SDelete = "DROP VIEW CalendarList2"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)

        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDelete = "DROP TABLE PackageList"
        Else
            SDelete = "DROP VIEW PackageList"
        End If
        bOk = DBGData.ExecuteQuery(SDelete)


        ' CalendarList is a union of three branches with the same nine columns by position. The
        ' first gives calendars with their period types and formatted period start and end dates;
        ' the second, calendars with neither a period type nor a period; the third, calendars with
        ' period types but no period. Column names come only from the first branch's aliases. For
        ' example, a calendar with two period types and no period yields two rows from the third
        ' branch, each with its type's code and label and NULL dates.
        SDatabase = "CREATE VIEW CalendarList AS (" & _
            "(SELECT Calendar.CompanyCode AS CCompanyCode,Calendar.Code AS CCode,"
        SDatabase = SDatabase & "Calendar.Type AS CType,Calendar.Label AS CLabel,PeriodType.Code AS PTCode,"
        SDatabase = SDatabase & "PeriodType.Label AS PTLabel,Company.Name AS CompName,"
        ' Dates become text through Format on EDBJet and through dbo.FormatDate otherwise, so on
        ' any other base type the database must already provide a FormatDate function in the dbo
        ' schema, or the create fails.
        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDatabase = SDatabase & "Format(Period.StartDate,'dd/mm/yyyy hh:nn:ss') AS PStartDate,"
            SDatabase = SDatabase & "Format(Period.EndDate,'dd/mm/yyyy hh:nn:ss') AS PEndDate"
        Else
            SDatabase = SDatabase & "dbo.FormatDate(Period.StartDate,'dd/mm/yyyy hh:nn:ss') AS PStartDate,"
            SDatabase = SDatabase & "dbo.FormatDate(Period.EndDate,'dd/mm/yyyy hh:nn:ss') AS PEndDate"
        End If
        ' Tables are listed with commas and joined in WHERE, so a calendar whose company row is
        ' missing is left out of every branch.
        SDatabase = SDatabase & " FROM Calendar, Period, PeriodType, company"
        SDatabase = SDatabase & " WHERE Calendar.companyCode = company.Code"
        SDatabase = SDatabase & " AND Period.CompanyCode = PeriodType.CompanyCode"
        SDatabase = SDatabase & " AND Period.Calendar_Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Period.Calendar_Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Period.PeriodType_Code = PeriodType.Code"
        SDatabase = SDatabase & " AND Calendar.Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Calendar.Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = PeriodType.CompanyCode)"
        SDatabase = SDatabase & " UNION (SELECT Calendar.CompanyCode,Calendar.Code,Calendar.Type,Calendar.Label,"
        SDatabase = SDatabase & "NULL,NULL,Company.Name,NULL,NULL"
        SDatabase = SDatabase & " FROM Calendar, company"
        SDatabase = SDatabase & " WHERE NOT EXISTS (SELECT Code FROM PeriodType AS PT"
        SDatabase = SDatabase & " WHERE PT.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND PT.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND PT.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND NOT EXISTS (SELECT InternalRef FROM Period AS P"
        SDatabase = SDatabase & " WHERE p.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND P.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND P.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = Company.Code)"
        SDatabase = SDatabase & " UNION (SELECT Calendar.CompanyCode,Calendar.Code,Calendar.Type,Calendar.Label,"
        SDatabase = SDatabase & "PeriodType.Code , PeriodType.Label, company.Name, Null, Null"
        SDatabase = SDatabase & " FROM Calendar, PeriodType, company"
        SDatabase = SDatabase & " WHERE NOT EXISTS (SELECT InternalRef FROM Period AS P"
        SDatabase = SDatabase & " WHERE p.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND P.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND P.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = Company.Code"
        SDatabase = SDatabase & " AND Calendar.Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Calendar.Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = PeriodType.CompanyCode))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        ' CalendarsList pairs each calendar with each of its period types and carries its default
        ' period code from Calendar.PeriodType_Code. It adds one row, with NULL type label and
        ' code, for each calendar whose PeriodType_Code is NULL. A calendar that has a default
        ' code but no PeriodType rows appears in neither branch.
        SDatabase = "CREATE VIEW CalendarsList AS (" & _
            "("
        SDatabase = SDatabase & "SELECT Calendar.CompanyCode AS CCompanyCode,Calendar.Code AS CCode,"
        SDatabase = SDatabase & "Calendar.Type AS CType,Calendar.Label AS CLabel,Company.Name AS CompName,"
        SDatabase = SDatabase & "Calendar.PeriodType_Code AS DefaultPeriod,PeriodType.Label AS PTLabel,"
        SDatabase = SDatabase & "PeriodType.code as PTCode FROM Calendar, company, PeriodType"
        SDatabase = SDatabase & " WHERE Calendar.companyCode = PeriodType.companyCode"
        SDatabase = SDatabase & " AND Calendar.Code=PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Calendar.Type=PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Calendar.CompanyCode=Company.Code) UNION ("
        SDatabase = SDatabase & "SELECT Calendar.CompanyCode,Calendar.Code,Calendar.Type,Calendar.Label,"
        SDatabase = SDatabase & "company.Name,Calendar.PeriodType_Code,NULL, NULL"
        SDatabase = SDatabase & " FROM Calendar, company"
        SDatabase = SDatabase & " WHERE Calendar.companyCode = company.Code"
        SDatabase = SDatabase & " AND Calendar.PeriodType_Code IS NULL))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        ' PriceGroupList lists each price row with its ticket, company, price group, period type
        ' and calendar, then each ticket that has no Price row for its company, code and minimum
        ' unit. The second branch fills the same twenty columns by position: NULL for text and
        ' code columns, 0 for PGType, 2 for Exclusive and 0 for the four price columns.
        SDatabase = "CREATE VIEW PriceGroupList AS (("
        SDatabase = SDatabase & "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,CA.PeriodType_Code,"
        SDatabase = SDatabase & "P.CompanyCode,C.Name,PG.Type AS PGType,PG.Label AS PGLabel,"
        SDatabase = SDatabase & "PG.Calendar_Code,PG.Group_Code,PG.BPriceGroup_Code,PG.Exclusive,"
        SDatabase = SDatabase & "PT.Code AS PTCode,PT.Label AS PTLabel,P.PriceGroup_Code,P.Price,"
        SDatabase = SDatabase & "p.MoreUnitPrice , p.DiscountPrice, p.DiscountMoreUnitPrice"

        SDatabase = SDatabase & " FROM Company AS C,PriceGroup AS PG,PeriodType AS PT,Ticket AS T,Calendar AS CA,"
        SDatabase = SDatabase & "Price As p, TCurrency As TC"

        SDatabase = SDatabase & " WHERE p.companyCode = pg.companyCode"
        SDatabase = SDatabase & " AND P.PriceGroup_Code=PG.Code"
        SDatabase = SDatabase & " AND P.CompanyCode=C.Code"
        SDatabase = SDatabase & " AND P.CompanyCode=T.CompanyCode"
        SDatabase = SDatabase & " AND P.Ticket_Code=T.Code"
        SDatabase = SDatabase & " AND P.Ticket_MinUnit=T.MinUnit"
        SDatabase = SDatabase & " AND P.CompanyCode=PT.CompanyCode"
        SDatabase = SDatabase & " AND P.PeriodType_Code=PT.Code"
        SDatabase = SDatabase & " AND P.PeriodType_CalType=PT.Calendar_Type"
        SDatabase = SDatabase & " AND P.PeriodType_Cal=PT.Calendar_Code"
        SDatabase = SDatabase & " AND PT.CompanyCode=CA.CompanyCode"
        SDatabase = SDatabase & " AND PT.Calendar_Type=CA.Type"
        SDatabase = SDatabase & " AND PT.Calendar_Code=CA.Code"
        ' TCurrency only filters here: a price whose TCurrency_Code matches no TCurrency row drops
        ' out of the view, although no TCurrency column is selected.
        SDatabase = SDatabase & " AND P.TCurrency_Code=TC.Code) UNION ("
        SDatabase = SDatabase & "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,"
        SDatabase = SDatabase & "NULL,NULL,NULL,0,NULL,NULL,NULL,NULL,2,NULL,NULL,NULL,0,0,0,0"
        SDatabase = SDatabase & " FROM Ticket AS T"
        SDatabase = SDatabase & " WHERE NOT EXISTS (SELECT P.CompanyCode,P.Ticket_Code,P.Ticket_MinUnit"
        SDatabase = SDatabase & " FROM Price AS P WHERE p.companyCode = T.companyCode"
        SDatabase = SDatabase & " AND P.Ticket_Code=T.Code"
        SDatabase = SDatabase & " AND P.Ticket_MinUnit=T.MInUnit)))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        ' PGroupTicketList uses the same joins as PriceGroupList plus GroupTicket. A price
        ' therefore appears only when its ticket belongs to the group named by its price group's
        ' Group_CompanyCode and Group_Code.
        SDatabase = "CREATE VIEW PGroupTicketList AS (("
        SDatabase = SDatabase & "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,CA.PeriodType_Code,P.CompanyCode,"
        SDatabase = SDatabase & "C.Name,PG.Type AS PGType,PG.Label AS PGLabel,PG.Calendar_Code,PG.Group_Code,"
        SDatabase = SDatabase & "PG.BPriceGroup_Code,PG.Exclusive,PT.Code AS PTCode,PT.Label AS PTLabel,"
        SDatabase = SDatabase & "p.PriceGroup_Code , p.Price, p.MoreUnitPrice, p.DiscountPrice, p.DiscountMoreUnitPrice"

        SDatabase = SDatabase & " FROM Company AS C,PriceGroup AS PG,PeriodType AS PT,Ticket AS T,Calendar AS CA,"
        SDatabase = SDatabase & "Price As p, TCurrency As TC, GroupTicket As GT"

        SDatabase = SDatabase & " WHERE p.companyCode = pg.companyCode"
        SDatabase = SDatabase & " AND P.PriceGroup_Code=PG.Code"
        SDatabase = SDatabase & " AND P.CompanyCode=C.Code"
        SDatabase = SDatabase & " AND PG.Group_CompanyCode=GT.CompanyCode"
        SDatabase = SDatabase & " AND PG.Group_Code=GT.Group_Code"
        SDatabase = SDatabase & " AND P.CompanyCode=GT.CompanyCode"
        SDatabase = SDatabase & " AND P.Ticket_Code=GT.Ticket_Code"
        SDatabase = SDatabase & " AND P.Ticket_MinUnit=GT.Ticket_MinUnit"
        SDatabase = SDatabase & " AND P.CompanyCode=T.CompanyCode"
        SDatabase = SDatabase & " AND P.Ticket_Code=T.Code"
        SDatabase = SDatabase & " AND P.Ticket_MinUnit=T.MinUnit"
        SDatabase = SDatabase & " AND P.CompanyCode=PT.CompanyCode"
        SDatabase = SDatabase & " AND P.PeriodType_Code=PT.Code"
        SDatabase = SDatabase & " AND P.PeriodType_CalType=PT.Calendar_Type"
        SDatabase = SDatabase & " AND P.PeriodType_Cal=PT.Calendar_Code"
        SDatabase = SDatabase & " AND PT.CompanyCode=CA.CompanyCode"
        SDatabase = SDatabase & " AND PT.Calendar_Code=CA.Code"
        SDatabase = SDatabase & " AND PT.Calendar_Type=CA.Type"
        SDatabase = SDatabase & " AND P.TCurrency_Code=TC.Code) UNION ("
        ' Unpriced tickets are joined to every price group whose group contains them. A ticket in
        ' a group used by three price groups gives three identical rows, and UNION merges them
        ' into one because only ticket columns and constants are selected.
        SDatabase = SDatabase & "SELECT T.Code AS TCode,T.MinUnit,T.MaxUnit,T.Label,"
        SDatabase = SDatabase & "NULL,NULL,NULL,0,NULL,NULL,NULL,NULL,2,NULL,NULL,NULL,0,0,0,0"
        SDatabase = SDatabase & " FROM Ticket AS T,PriceGroup AS PG,GroupTicket AS GT"
        SDatabase = SDatabase & " WHERE NOT EXISTS (SELECT P.CompanyCode,P.Ticket_Code,P.Ticket_MinUnit"
        SDatabase = SDatabase & " FROM Price AS P WHERE p.companyCode = T.companyCode"
        SDatabase = SDatabase & " AND P.Ticket_Code=T.Code"
        SDatabase = SDatabase & " AND P.Ticket_MinUnit=T.MinUnit)"
        SDatabase = SDatabase & " AND PG.Group_CompanyCode=GT.CompanyCode"
        SDatabase = SDatabase & " AND PG.Group_Code=GT.Group_Code"
        SDatabase = SDatabase & " AND T.CompanyCode=GT.CompanyCode"
        SDatabase = SDatabase & " AND T.Code=GT.Ticket_Code"
        SDatabase = SDatabase & " AND T.MinUnit=GT.Ticket_MinUnit ))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        ' PrintingFormatTextFieldList returns text fields with the labels of the items they refer
        ' to, as a union of six branches over the same twenty-eight columns. One branch covers
        ' fields linked to all of MoreInfo, Ticket, RefInfo and Advert. One covers fields linked
        ' to none (InfoCode 0 and every code NULL). The other four each cover a single link. The
        ' single-link branches do not require the other links to be empty, so a field linked to
        ' both MoreInfo and Advert comes out once from each of those branches, with different
        ' label columns filled.
        SDatabase = "CREATE VIEW PrintingFormatTextFieldList AS (("
        SDatabase = SDatabase & "SELECT TextField.CompanyCode AS TFCompanyCode,Company.Name AS CName,MoreInfo.Label AS MILabel,Advert.Label AS ALabel,"
        SDatabase = SDatabase & "Ticket.Code AS TCode,Ticket.MinUnit AS TMinUnit,Ticket.MaxUnit AS TMaxUnit,Ticket.Label AS TLabel,"
        SDatabase = SDatabase & "TextField.TicketInfoType AS TFTicketInfoType,RefInfo.Label AS RILabel,TextField.Info AS TFInfo,"
        SDatabase = SDatabase & "TextField.XPos AS TFXPos,TextField.YPos AS TFYPos,TextField.XDim AS TFXDim,TextField.YDim AS TFYDim,"
        SDatabase = SDatabase & "TextField.WritingDirection AS TFWritingDirection,TextField.DisplayFormat AS TFDisplayFormat,"
        SDatabase = SDatabase & "TextField.FirstChar AS TFFirstChar,TextField.NumberOfChar AS TFNumberOfChar,TextField.ULCase AS TFULCase,"
        SDatabase = SDatabase & "TextField.Style AS TFStyle,TextField.BackColor AS TFBackColor,TextField.TextColor AS TFTextColor,"
        SDatabase = SDatabase & "TextField.InfoCode AS TFInfoCode,TextField.MoreInfo_Code AS TFMoreInfoCode,TextField.Ticket_Code AS TFTicketCode,"
        SDatabase = SDatabase & "TextField.Advert_Code AS TFAdvertCode,TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company, MoreInfo, Ticket, RefInfo, Advert"
        SDatabase = SDatabase & " WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.MoreInfo_CompanyCode=MoreInfo.CompanyCode"
        SDatabase = SDatabase & " AND TextField.MoreInfo_Code=MoreInfo.Code"
        SDatabase = SDatabase & " AND TextField.Ticket_CompanyCode=Ticket.CompanyCode"
        SDatabase = SDatabase & " AND TextField.Ticket_Code=Ticket.Code"
        SDatabase = SDatabase & " AND TextField.Ticket_MinUnit=Ticket.MinUnit"
        SDatabase = SDatabase & " AND TextField.InfoCode=RefInfo.Code"
        SDatabase = SDatabase & " AND TextField.Advert_CompanyCode=Advert.CompanyCode"
        SDatabase = SDatabase & " AND TextField.Advert_Code=Advert.Code) UNION ("
        ' Outside the full and ticket branches, the ticket minimum and maximum unit columns hold 0
        ' rather than NULL. The advert code column is NULL everywhere except the full and advert
        ' branches.
        SDatabase = SDatabase & "SELECT TextField.CompanyCode,Company.Name, NULL,NULL,NULL,0,0, NULL,NULL,NULL, TextField.Info,"
        SDatabase = SDatabase & "TextField.XPos, TextField.YPos, TextField.XDim, TextField.YDim, TextField.WritingDirection,"
        SDatabase = SDatabase & "TextField.DisplayFormat, TextField.FirstChar, TextField.NumberOfChar, TextField.ULCase,"
        SDatabase = SDatabase & "TextField.Style, TextField.BackColor, TextField.TextColor,"
        SDatabase = SDatabase & "TextField.InfoCode , TextField.MoreInfo_Code, TextField.Ticket_Code, NULL, TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.MoreInfo_Code IS NULL AND TextField.Ticket_Code IS NULL"
        SDatabase = SDatabase & " AND TextField.InfoCode=0 AND TextField.Advert_Code IS NULL) UNION ("
        SDatabase = SDatabase & "SELECT TextField.CompanyCode,Company.Name, NULL,NULL,NULL,0,0,NULL,NULL,RefInfo.Label,"
        SDatabase = SDatabase & "TextField.Info,TextField.XPos,TextField.YPos, TextField.XDim,TextField.YDim,"
        SDatabase = SDatabase & "TextField.WritingDirection,TextField.DisplayFormat,TextField.FirstChar,TextField.NumberOfChar,"
        SDatabase = SDatabase & "TextField.ULCase, TextField.Style, TextField.BackColor, TextField.TextColor,"
        SDatabase = SDatabase & "TextField.InfoCode,TextField.MoreInfo_Code,TextField.Ticket_Code, NULL,TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company, RefInfo WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.InfoCode=RefInfo.Code) UNION ("
        SDatabase = SDatabase & "SELECT TextField.CompanyCode,Company.Name,MoreInfo.Label,NULL,NULL,0,0,NULL,NULL,NULL,"
        SDatabase = SDatabase & "TextField.Info,TextField.XPos,TextField.YPos,TextField.XDim,TextField.YDim,"
        SDatabase = SDatabase & "TextField.WritingDirection,TextField.DisplayFormat,TextField.FirstChar, TextField.NumberOfChar,"
        SDatabase = SDatabase & "TextField.ULCase,TextField.Style,TextField.BackColor,TextField.TextColor,"
        SDatabase = SDatabase & "TextField.InfoCode,TextField.MoreInfo_Code,TextField.Ticket_Code,NULL,TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company, MoreInfo WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.MoreInfo_CompanyCode=MoreInfo.CompanyCode"
        SDatabase = SDatabase & " AND TextField.MoreInfo_Code=MoreInfo.Code) UNION ("
        SDatabase = SDatabase & "SELECT TextField.CompanyCode,Company.Name,NULL,Advert.Label,NULL,0,0,NULL,NULL,NULL,"
        SDatabase = SDatabase & "TextField.Info,TextField.XPos,TextField.YPos,TextField.XDim,TextField.YDim,"
        SDatabase = SDatabase & "TextField.WritingDirection,TextField.DisplayFormat, TextField.FirstChar,TextField.NumberOfChar,"
        SDatabase = SDatabase & "TextField.ULCase,TextField.Style,TextField.BackColor,TextField.TextColor,"
        SDatabase = SDatabase & "TextField.InfoCode,TextField.MoreInfo_Code,TextField.Ticket_Code,TextField.Advert_Code,TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company, Advert WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.Advert_CompanyCode=Advert.CompanyCode"
        SDatabase = SDatabase & " AND TextField.Advert_Code=Advert.Code) UNION ("
        SDatabase = SDatabase & "SELECT TextField.CompanyCode,Company.Name,NULL,NULL,Ticket.Code, Ticket.MinUnit, Ticket.MaxUnit,"
        SDatabase = SDatabase & "Ticket.Label,TextField.TicketInfoType,NULL,TextField.Info,TextField.XPos,TextField.YPos,"
        SDatabase = SDatabase & "TextField.XDim,TextField.YDim,TextField.WritingDirection,TextField.DisplayFormat,TextField.FirstChar,"
        SDatabase = SDatabase & "TextField.NumberOfChar,TextField.ULCase,TextField.Style,TextField.BackColor,TextField.TextColor,"
        SDatabase = SDatabase & "TextField.InfoCode,TextField.MoreInfo_Code,TextField.Ticket_Code,NULL,TextField.PrintingFormat_Code"
        SDatabase = SDatabase & " FROM TextField, Company, Ticket WHERE TextField.companyCode = Company.Code"
        SDatabase = SDatabase & " AND TextField.Ticket_CompanyCode=Ticket.CompanyCode"
        SDatabase = SDatabase & " AND TextField.Ticket_Code=Ticket.Code AND TextField.Ticket_MinUnit=Ticket.MinUnit))"
        bOk = DBGData.ExecuteQuery(SDatabase)


        ' CalendarList2 repeats CalendarList's three branches and nine columns. The only
        ' difference is the date format string, which writes the time part as hh:mm:ss where
        ' CalendarList writes hh:nn:ss.
        SDatabase = "CREATE VIEW CalendarList2 AS (" & _
            "("
        SDatabase = SDatabase & "SELECT Calendar.CompanyCode AS CCompanyCode,Calendar.Code AS CCode,"
        SDatabase = SDatabase & "Calendar.Type AS CType,Calendar.Label AS CLabel,PeriodType.Code AS PTCode,"
        SDatabase = SDatabase & "PeriodType.Label AS PTLabel,Company.Name AS CompName,"
        If (DBGData.BaseType = EDBDriverType.EDBJet) Then
            SDatabase = SDatabase & "Format(Period.StartDate,'dd/mm/yyyy hh:mm:ss') AS PStartDate,"
            SDatabase = SDatabase & "Format(Period.EndDate,'dd/mm/yyyy hh:mm:ss') AS PEndDate"
        Else
            SDatabase = SDatabase & "dbo.FormatDate(Period.StartDate,'dd/mm/yyyy hh:mm:ss') AS PStartDate,"
            SDatabase = SDatabase & "dbo.FormatDate(Period.EndDate,'dd/mm/yyyy hh:mm:ss') AS PEndDate"
        End If
        SDatabase = SDatabase & " FROM Calendar, Period, PeriodType, company"
        SDatabase = SDatabase & " WHERE Calendar.companyCode = company.Code"
        SDatabase = SDatabase & " AND Period.CompanyCode = PeriodType.CompanyCode"
        SDatabase = SDatabase & " AND Period.Calendar_Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Period.Calendar_Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Period.PeriodType_Code = PeriodType.Code"
        SDatabase = SDatabase & " AND Calendar.Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Calendar.Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = PeriodType.CompanyCode) UNION ("
        SDatabase = SDatabase & "SELECT Calendar.CompanyCode,Calendar.Code,Calendar.Type,Calendar.Label,"
        SDatabase = SDatabase & "NULL,NULL,Company.Name,NULL,NULL"
        SDatabase = SDatabase & " FROM Calendar, company WHERE NOT EXISTS ("
        SDatabase = SDatabase & "SELECT Code FROM PeriodType AS PT"
        SDatabase = SDatabase & " WHERE PT.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND PT.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND PT.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND NOT EXISTS (SELECT InternalRef"
        SDatabase = SDatabase & " FROM Period AS P"
        SDatabase = SDatabase & " WHERE p.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND P.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND P.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = Company.Code) UNION ("
        SDatabase = SDatabase & "SELECT Calendar.CompanyCode,Calendar.Code,Calendar.Type,Calendar.Label,"
        SDatabase = SDatabase & "PeriodType.Code , PeriodType.Label, company.Name, NULL, NULL"
        SDatabase = SDatabase & " FROM Calendar, PeriodType, company WHERE NOT EXISTS ("
        SDatabase = SDatabase & "SELECT InternalRef FROM Period AS P"
        SDatabase = SDatabase & " WHERE p.companyCode = Calendar.companyCode"
        SDatabase = SDatabase & " AND P.Calendar_Code = Calendar.Code"
        SDatabase = SDatabase & " AND P.Calendar_Type = Calendar.Type)"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = Company.Code"
        SDatabase = SDatabase & " AND Calendar.Code = PeriodType.Calendar_Code"
        SDatabase = SDatabase & " AND Calendar.Type = PeriodType.Calendar_Type"
        SDatabase = SDatabase & " AND Calendar.CompanyCode = PeriodType.CompanyCode))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        ' PackageList gives one distinct row per package ticket, joining each Package to its
        ' ticket, that ticket's ParamTicket rows and their price group. The second branch repeats
        ' the twenty-two columns as NULLs and can add a row only for a company whose Code is NULL.
        SDatabase = "CREATE VIEW PackageList AS (("
        SDatabase = SDatabase & "SELECT DISTINCT Company.Name, Ticket.CompanyCode, Ticket.Code,"
        SDatabase = SDatabase & "Ticket.MinUnit, Ticket.MaxUnit, Ticket.Label AS tlabel,"
        SDatabase = SDatabase & "ParamTicket.PriceGroup_Code,ParamTicket.Ticket_Code, ParamTicket.Ticket_MinUnit,"
        SDatabase = SDatabase & "ParamTicket.ValidityDateType,ParamTicket.Printable, ParamTicket.Duplicate,"
        SDatabase = SDatabase & "ParamTicket.PriceMode,ParamTicket.TaxCode, ParamTicket.DefaultPrice,"
        SDatabase = SDatabase & "ParamTicket.ProrataPrice,ParamTicket.Discount, ParamTicket.Valid,"
        SDatabase = SDatabase & "ParamTicket.VariableSupport,ParamTicket.Calendar_Code, ParamTicket.Support_Code,"
        SDatabase = SDatabase & "PriceGroup.Label AS pglabel"
        SDatabase = SDatabase & " FROM company, Ticket, Package, ParamTicket, PriceGroup"
        SDatabase = SDatabase & " WHERE company.Code = Package.companyCode"
        SDatabase = SDatabase & " AND package.companycode = ticket.companycode"
        SDatabase = SDatabase & " AND Package.PTicket_Code = Ticket.Code"
        SDatabase = SDatabase & " AND Package.PTicket_MinUnit = Ticket.MinUnit"
        SDatabase = SDatabase & " AND Ticket.CompanyCode = ParamTicket.CompanyCode"
        SDatabase = SDatabase & " AND Ticket.Code = ParamTicket.Ticket_Code"
        SDatabase = SDatabase & " AND Ticket.MinUnit = ParamTicket.Ticket_MinUnit"
        SDatabase = SDatabase & " AND ParamTicket.CompanyCode = PriceGroup.CompanyCode"
        SDatabase = SDatabase & " AND ParamTicket.PriceGroup_Code = PriceGroup.Code) UNION ("
        SDatabase = SDatabase & "SELECT  NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,"
        SDatabase = SDatabase & "NULL,NULL,NULL,NULL,NULL,NULL,NULL, NULL,NULL,NULL,NULL"
        SDatabase = SDatabase & " FROM company WHERE company.Code IS NULL))"
        bOk = DBGData.ExecuteQuery(SDatabase)

        'GMDAY-2309
        bOk = DBGData.AddColumn("Account", "BankName", "varchar(32)", "null")
        ' Like BankName just above, each bank column is nullable and gets "null" as its default
        ' value, so the columns can be added to an Account table that already has rows without
        ' supplying data for them.
        bOk = DBGData.AddColumn("Account", "BankBIC", "varchar(20)", "null")
        bOk = DBGData.AddColumn("Account", "BankAddress1", "varchar(50)", "null")
        bOk = DBGData.AddColumn("Account", "BankAddress2", "varchar(50)", "null")
        bOk = DBGData.AddColumn("Account", "BankPostCode", "varchar(10)", "null")
        bOk = DBGData.AddColumn("Account", "BankTown", "varchar(32)", "null")
        bOk = DBGData.AddColumn("Account", "BankCountry", "varchar(32)", "null")

        'GMDAY-8101
        SDatabase = "DELETE FROM GroupTicket WHERE Group_Type='EXTEN'"
        ' The EXTEN rows are deleted from the referencing tables first: GroupTicket, then TGroup,
        ' then the GroupType row itself. That way, when each delete runs, no remaining row still
        ' names a group or group type that has already been removed.
        bOk = DBGData.ExecuteQuery(SDatabase)
        'GMDAY-8100
        SDatabase = "DELETE FROM TGroup WHERE GroupType_Code='EXTEN'"
        bOk = DBGData.ExecuteQuery(SDatabase)
        'GMDAY-8099
        SDatabase = "DELETE FROM GroupType WHERE Code='EXTEN'"
        bOk = DBGData.ExecuteQuery(SDatabase)

        'GMDAY-6907
        bOk = DBGData.AddColumn("CashDesk", "AutomatCashPaymentType", "char(5) null", "null")

        ' Disposing here on the normal path, and in the early exit above, means every path through
        ' the procedure releases the database.
        DBGData.Dispose()

    End Sub


    ''' <summary>
    ''' Walks Root and every folder below it, depth first, and upgrades each .MDB file whose name
    ''' contains a hyphen; names without one are skipped. For each such file that opens, it adds the
    ''' IsAlreadyStored bit column to SOperation, then sets the column to false wherever it is NULL.
    ''' </summary>
    Private Sub UpdateGSale(ByRef Root As String)

        Dim bOk As Boolean
        Dim SQuery As String
        Dim nInstr As Short
        Dim File As String
        Dim Directory As String = ""
        Dim GDirSale As New GBasic.GDirectory

        Trace("UpdateGSale " & Root)

        ' Dir keeps a single shared search state, so every file in this folder is listed before
        ' any recursive call starts a new Dir search. Recursing inside this loop would cut this
        ' folder's listing short.
        File = Dir(Root & "\*.MDB")
        If File <> "" Then

            Do
                ' With Option Strict Off, a nonzero position counts as True. For example,
                ' "GSale-01.mdb" gives 6 and is processed, while "GStock.mdb" gives 0 and is
                ' skipped.
                nInstr = InStr(1, File, "-", CompareMethod.Text)
                If nInstr Then
                    ' A fresh database object is made for each matching file and disposed right
                    ' after, whether or not Init succeeded.
                    Dim DBGSale As New GVMDBDAO
                    With DBGSale
                        bOk = .Init((Root & "\") & File)
                        If bOk Then
                            bOk = .AddColumn("SOperation", "IsAlreadyStored", "bit not null")
                            ' No default is passed to this AddColumn, so the UPDATE fills the rows
                            ' left NULL. The UPDATE runs whatever AddColumn returned, because only
                            ' Init gates this block.
                            SQuery = "UPDATE SOperation SET IsAlreadyStored=false WHERE IsAlreadyStored  IS NULL"
                            bOk = .ExecuteQuery(SQuery)
                        End If
                    End With
                    DBGSale.Dispose()
                End If

                File = Dir()
            Loop While File <> ""

        End If

        ' Each call creates its own GDirectory rooted at Root. Every subfolder it finds is handled
        ' by a complete recursive call before the next subfolder is fetched.
        GDirSale.Root = Root

        bOk = GDirSale.FindFirstSubDirectory(Directory)
        Do While bOk
            UpdateGSale(Directory)
            bOk = GDirSale.FindNextSubDirectory(Directory)
        Loop

    End Sub


    'GMDAY-7200
    Public Sub InstallStock()

        ' The stock database and its two ini models are copied only when DB\GStock.mdb is absent,
        ' so this step never overwrites an existing stock database. When GVER_DIST is defined, the
        ' check stays but nothing inside it is compiled, so nothing is copied.
        If Dir(GPath & "\DB\GStock.mdb") = vbNullString Then
#If Not GVER_DIST Then
            CopyModel("DB", "GStock.mdb")
            CopyModel("INI", "GStock.ini")
            CopyModel("INI", "GUIStock.ini")

#End If
        End If

    End Sub

    ''' <summary>
    ''' Copies the IEI database model and three ini models. Unlike InstallStock, it makes no
    ''' existence check here, so whether files already present are kept depends on CopyModel.
    ''' </summary>
    Public Sub InstallIEI()

        CopyModel("DB", "GIEI.mdb")
        CopyModel("INI", "GIEI.ini")
        CopyModel("INI", "GUIIEI.ini")
        CopyModel("INI", "GIEISale.ini")

    End Sub

    ''' <summary>
    ''' Registers new services through AddNewServiceCompanyAndUser, then renames the SGDStock
    ''' service in GSafe.mdb using a label read in the configured language. Each call passes a name,
    ''' a code string, two numbers, False, a default mode and a condition string. Only
    ''' SSCancelByCard uses EANSUserDefault with a non-empty condition, Service_Code = 'SSCancel'.
    ''' The first two calls use EANSCompanyDefault and the rest use EANSNone.
    ''' </summary>
    Private Sub AddNewService()

        AddNewServiceCompanyAndUser("SSDuplicateOnDemand", "40000000000000000000000100000000", 246, 31, False, EAddNewService.EANSCompanyDefault, "")
        AddNewServiceCompanyAndUser("SSRefundPartial", "40000000000000000000000040000001", 245, 31, False, EAddNewService.EANSCompanyDefault, "")

        AddNewServiceCompanyAndUser("SIEI", "00002000000000000000000000000000", 236, 3, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SIEIUpdate", "00002000000000000000000000000100", 237, 3, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SIEIPublishing", "00002000000000000000000000000200", 238, 3, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SIEISaleGeneration", "00002000000000000000000000000400", 239, 3, False, EAddNewService.EANSNone, "")

        'GMDAY-5674
        AddNewServiceCompanyAndUser("SSTK", "00001000000000000000000000000000", 241, 19, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SSTKUpdate", "00001000000000000000000000000100", 242, 19, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SSTKAdjust", "00001000000000000000000000000200", 243, 3, False, EAddNewService.EANSNone, "")
        AddNewServiceCompanyAndUser("SSTKConsolid", "00001000000000000000000000000400", 244, 3, False, EAddNewService.EANSNone, "")

        'GMDAY-6893
        AddNewServiceCompanyAndUser("SSCancelByCard", "40000000000000000000000080000000", 240, 31, False, EAddNewService.EANSUserDefault, "Service_Code = 'SSCancel'")

        Dim DBGSafe As GVMDBDAO
        Dim DBGMessage As GVMDBDAO
        Dim GIni As GConfig
        Dim sKeyLabel As String
        Dim sLabel As String
        Dim SQuery As String
        Dim bOk As Boolean

        DBGSafe = New GVMDBDAO
        DBGMessage = New GVMDBDAO
        GIni = New GConfig

        sKeyLabel = ""

        ' Only the GSafe open gates the label update; the message database Init and the language
        ' read are not checked. French is passed as the default language key.
        bOk = DBGSafe.Init(GPath & "\DB\GSafe.mdb")
        If bOk Then
            DBGMessage.Init(G7Path & "\Message\GMGData.mdb")
            GIni.Init(GPath & "\INI\GBasic.ini")
            GIni.ReadString("Database", "Language", "French", sKeyLabel)

            'GMDAY-6073 Update label of SGDStock service.
            sLabel = GetMessage(DBGMessage, 59, 36, sKeyLabel)
            ' Single quotes in the label are doubled before it goes into the SQL literal, so a
            ' label l'état becomes l''état and the statement stays well formed.
            SQuery = "UPDATE Service SET Label='" & Replace(sLabel, "'", "''") & "'"
            SQuery = SQuery & " WHERE Code='SGDStock'"
            bOk = DBGSafe.ExecuteQuery(SQuery)
        End If

        ' Both objects are disposed even when GSafe failed to open and the message database was
        ' never initialised.
        DBGSafe.Dispose()
        DBGMessage.Dispose()

    End Sub

    ''' <summary>
    ''' Applies schema changes to the database named in Ini\GSDControl.ini. These are a product type
    ''' column on ACSkiValidityLink, a new ACSkiPeriodGroup table referenced from ACSkiTicket, an
    ''' SDCodeBis copy of SDCode, five SDInitDays columns and a rebuild of GProductType_Code on
    ''' ACSkiCustomerTypeLink. It exits with no change when the ini read, the open or the version
    ''' read fails.
    ''' </summary>
    Private Sub UpdateGSDControl()

        Dim bOk As Boolean
        Dim GConf As GConfig
        Dim SDBFilePath As String
        Dim SDatabase As String
        Dim DBGSDControl As GVMDB
        Dim SVersion As String

        GConf = New GConfig
        SDBFilePath = ""
        DBGSDControl = New GVMDB
        SVersion = ""

        GConf.Init(GPath & "\Ini\GSDControl.ini")
        bOk = GConf.ReadString("Database", "GSDControl", "", SDBFilePath)

        If bOk Then bOk = DBGSDControl.Init(SDBFilePath)
        If bOk Then bOk = DBGSDControl.GetVersionNumber(SVersion)
        If bOk = False Then
            DBGSDControl.Dispose()
            Exit Sub
        End If


        'GPRI-5782 Extension of Periodgroup for the Transport
        bOk = DBGSDControl.AddColumn("ACSkiValidityLink", "GProductType_Code", "char(1) null")

        ' The table is created first and its primary key added by a separate ALTER, which needs
        ' the table to exist. The results of both are overwritten, so neither one stops the steps
        ' that follow.
        SDatabase = "CREATE TABLE ACSkiPeriodGroup(SDInternalRef int not null,SDDomainCode smallint not null," & _
            "SDLabel varchar(40) null)"
        bOk = DBGSDControl.ExecuteQuery(SDatabase)

        SDatabase = "ALTER TABLE ACSkiPeriodGroup ADD CONSTRAINT ACSkiPeriodGroup_PK PRIMARY KEY (SDInternalRef)"
        bOk = DBGSDControl.ExecuteQuery(SDatabase)

        bOk = DBGSDControl.AddColumn("ACSkiTicket", "ACSkiPeriodGroup_SDInternalRef", "int null")

        'GMDAY-6900 GUI SkiDream Evolution for Unlimited offer
        bOk = DBGSDControl.AddColumn("ACSkiValidity", "SDCodeBis", "varchar(6) null")
        ' Every existing row starts with SDCodeBis equal to its SDCode.
        SDatabase = "UPDATE ACSkiValidity SET SDCodeBis = SDCode"
        bOk = DBGSDControl.ExecuteQuery(SDatabase)

        ' CStr(-1) passes the text "-1" with each not null column, for rows that already exist.
        bOk = DBGSDControl.AddColumn("ACSkiMultiCredit", "SDInitDays1", "int not null", CStr(-1))
        bOk = DBGSDControl.AddColumn("ACSkiMultiCredit", "SDInitDays2", "int not null", CStr(-1))
        bOk = DBGSDControl.AddColumn("ACSkiMultiCredit", "SDInitDays3", "int not null", CStr(-1))
        bOk = DBGSDControl.AddColumn("ACSkiMultiCredit", "SDInitDays4", "int not null", CStr(-1))
        bOk = DBGSDControl.AddColumn("ACSkiMultiCredit", "SDInitDays5", "int not null", CStr(-1))

        'GMDAY-6901 Add new link definition for the transport
        bOk = DBGSDControl.AddColumn("ACSkiCustomerTypeLink", "Temp", "char(1) null")

        ' GProductType_Code is rebuilt as char(1) null in five steps: copy it to Temp, drop it,
        ' add it back, copy the values back, drop Temp. The chain starts from the result of this
        ' UPDATE, not of the Temp AddColumn, and stops at the first failed step. For example, if
        ' the re-add fails, the values stay in Temp and Temp is not dropped.
        SDatabase = "UPDATE ACSkiCustomerTypeLink Set Temp=GProductType_Code"
        bOk = DBGSDControl.ExecuteQuery(SDatabase)

        If bOk Then bOk = DBGSDControl.DropColumn("ACSkiCustomerTypeLink", "GProductType_Code")

        If bOk Then bOk = DBGSDControl.AddColumn("ACSkiCustomerTypeLink", "GProductType_Code", "char(1) null")

        SDatabase = "UPDATE ACSkiCustomerTypeLink Set GProductType_Code=Temp"
        If bOk Then bOk = DBGSDControl.ExecuteQuery(SDatabase)

        If bOk Then bOk = DBGSDControl.DropColumn("ACSkiCustomerTypeLink", "Temp")

        DBGSDControl.Dispose()

    End Sub


    ''' <summary>
    ''' Removes printer type 16 from the device database named in LocalIni\GDevice.ini under
    ''' GLocalPath, then disposes the database on every path.
    ''' </summary>
    Private Sub UpdateGDevice()

        Dim bOk As Boolean
        Dim GConf As GConfig
        Dim SDBFilePath As String
        Dim SDelete As String
        Dim DBGDevice As GVMDB
        Dim SVersion As String

        GConf = New GConfig
        SDBFilePath = ""
        DBGDevice = New GVMDB
        SVersion = ""

        ' The ReadString result is not checked, and GDevice is passed as its default. Only Init
        ' and the version read decide whether the deletes run.
        GConf.Init(GLocalPath & "\LocalIni\GDevice.ini")
        GConf.ReadString("Database", "GDevice", "GDevice", SDBFilePath, False)

        bOk = DBGDevice.Init(SDBFilePath)
        If bOk Then bOk = DBGDevice.GetVersionNumber(SVersion)
        If bOk = False Then
            DBGDevice.Dispose()
            Exit Sub
        End If


        'GMDAY-7750 - Remove Driver for printer Fujitsu FTP-632 MKII
        SDelete = "DELETE FROM PrinterTypePaperSource WHERE PrinterType_Code=16"
        ' Paper source rows for printer type 16 are deleted before the PrinterType row itself, so
        ' no row is left naming a removed printer type code.
        bOk = DBGDevice.ExecuteQuery(SDelete)
        SDelete = "DELETE FROM PrinterType WHERE Code=16"
        bOk = DBGDevice.ExecuteQuery(SDelete)

        DBGDevice.Dispose()

    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' Runs every conversion step once, in this order, tracing each step's name first. UpdateGSale
    ''' comes last and starts its recursive scan at GPath\DB. No step reports failure back here, so
    ''' the sequence runs to the end unless a step throws.
    ''' </summary>
    Public Sub Conversion_07_00_00()

        Trace("UpdateGAccount")
        UpdateGAccount()


        Trace("UpdateGData")
        UpdateGData()

        Trace("UpdateGDevice")
        UpdateGDevice()

        Trace("InstallIEI")
        InstallIEI()

        Trace("InstallStock")
        InstallStock()

        Trace("UpdateGSDControl")
        UpdateGSDControl()

        Trace("AddNewService")
        AddNewService()

        Trace("UpdateGSale")
        UpdateGSale(GPath & "\DB")

    End Sub




#End Region
End Module
