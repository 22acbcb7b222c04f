Option Strict On
Option Explicit On 

Module Convert_12_00_00
    ''' <summary>
    ''' Passed to IsUpdatable to decide whether UpdateGDTA runs its changes, and then stamped with
    ''' SetVersionNumber. UpdateGACDTA and UpdateGData never check or set it.
    ''' </summary>
    Private Const VERSION As String = "12.0.0"

    ''' <summary>
    ''' The three updaters run in this fixed order. Each opens and releases its own database and
    ''' returns no status, so a failure in one does not stop the next.
    ''' </summary>
    Public Sub Conversion_12_00_00()
        MainGVersion.Trace("Update GDTA")
        UpdateGDTA()

        MainGVersion.Trace("Update GACDTA")
        UpdateGACDTA()

        MainGVersion.Trace("Update GData")
        UpdateGData()
    End Sub

    Private Sub UpdateGDTA()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim sQuery As String = ""
        Dim rc As Boolean = False

        ' Pairs of code and label. For every company they replace the whole
        ' SupportedManufacturer list. Codes are strings because they are quoted with VBtoSQL.
        Dim RequiredSupportedManufacturers(,) As String = {
            {"0", "Testing"},
            {"1", "NagraID"},
            {"2", "VisionCard"},
            {"3", "Fleischhauer"},
            {"4", "Swatch"},
            {"5", "TicketCorner"},
            {"24", "Paragon"},
            {"25", "Isra"},
            {"26", "Picdi"}}

        gGConfig.Init(MainGVersion.GPath & "\INI\GDTA.ini")
        rc = gGConfig.ReadString("Database", "GDTA", "GDTA", gDatabaseName)
        If (rc = True) Then rc = gGVMDB.Init(gDatabaseName)

        ' Every GDTA change needs three things: the database name was read and opened, the
        ' database accepts version 12.0.0, and its driver is SQL Server. If any of these fails,
        ' only Dispose runs.
        If (rc = True) AndAlso (gGVMDB.IsUpdatable(VERSION)) AndAlso (gGVMDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer) Then

            Dim gQueryResult As GBasic.GMDBResultSet = Nothing

            Dim gCurrentCompany As New GBasic.GBString
            ' One pass per CompanyCode row in Config.
            rc = gGVMDB.ExecuteQueryWithResultNoNbr("SELECT CompanyCode FROM Config", gQueryResult)
            If (rc = True) Then
                Do While gQueryResult.EOF = False
                    gCurrentCompany.SQLToVB(gQueryResult.rdoColumns("CompanyCode").Value)

                    Dim gDBResult As GBasic.GMDBResultSet = Nothing
                    Dim rowsAffected As Integer = 0

                    ' If Flexspace is not yet defined, add it
                    rc = gGVMDB.ExecuteQueryWithResult("SELECT ChipTypeCode FROM SupportedChipType WHERE ChipTypeCode='1' AND CompanyCode" & gCurrentCompany.VBtoSQLEgal, gDBResult, rowsAffected)
                    ' The insert happens only when the lookup succeeded and found no Flexspace row
                    ' for this company. The insert's own result is not kept, because rc is
                    ' overwritten by the DELETE below.
                    If (rc = True And rowsAffected = 0) Then
                        rc = gGVMDB.ExecuteQuery("INSERT INTO SupportedChipType (CompanyCode, ChipTypeCode, ChipTypeLabel) VALUES (" & gCurrentCompany.VBtoSQL & "," & "'1'" & "," & "'Flexspace'" & ")")
                    End If
                    ' The per-company lookup result is closed before the next query. A new one is
                    ' opened on every loop pass.
                    If gDBResult IsNot Nothing Then gDBResult.Close()

                    ' Add missing Manufacturers
                    gGVMDB.BeginTransaction()
                    ' The DELETE and all the inserts share one transaction. Once rc turns false,
                    ' the remaining inserts are skipped, and EndTransaction receives that false
                    ' value.
                    rc = gGVMDB.ExecuteQuery("DELETE FROM SupportedManufacturer WHERE CompanyCode" & gCurrentCompany.VBtoSQLEgal)
                    ' GetLength(0) is the number of rows, which is 9 here, so i runs from 0 to 8.
                    For i As Integer = 0 To RequiredSupportedManufacturers.GetLength(0) - 1
                        If rc Then
                            Dim currentCode As New GBasic.GBString(RequiredSupportedManufacturers(i, 0))
                            Dim currentLabel As New GBasic.GBString(RequiredSupportedManufacturers(i, 1))
                            sQuery = "INSERT INTO SupportedManufacturer (CompanyCode, ManufacturerCode, ManufacturerLabel) VALUES ({0}, {1}, {2})"
                            ' For example, the row {"24", "Paragon"} becomes VALUES (company,
                            ' '24'-quoted, 'Paragon'-quoted), each value quoted by VBtoSQL.
                            rc = gGVMDB.ExecuteQuery(String.Format(sQuery, gCurrentCompany.VBtoSQL, currentCode.VBtoSQL, currentLabel.VBtoSQL))
                        End If
                    Next i
                    gGVMDB.EndTransaction(rc)

                    ' Only the Config cursor is advanced.
                    gQueryResult.MoveNext()
                Loop

                ' The Config cursor is closed only on the path where the Config query succeeded.
                If gQueryResult IsNot Nothing Then gQueryResult.Close()
            End If
            ' The version is stamped even when the Config query fails and no company was
            ' processed.
            gGVMDB.SetVersionNumber(VERSION)
        End If

        ' This line runs on every path, whether or not any update was applied.
        gGVMDB.Dispose()
    End Sub

    Private Sub UpdateGData()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim rc As Boolean

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\Ini\GData.ini")
        ' Unlike UpdateGDTA, this update has no version or driver check. The column add and the
        ' ActionPad delete run whenever the database opens.
        rc = gGConfig.ReadString("Database", "GData", "", gDatabaseName)
        If (rc = True) Then rc = gGVMDB.Init(gDatabaseName)

        If (rc = True) Then
            'tax fiscal ID
            gGVMDB.AddColumn("Tax", "FiscalId", "varchar(32) null")

            'remove Additional Data page
            DeleteOldActionPad(gGVMDB)

            gGVMDB.Dispose()
            gGVMDB = Nothing
        End If
    End Sub

    Private Sub UpdateGACDTA()
        Dim gGVMDB As New GVMDB
        ' The database name is passed directly rather than read from an INI file. If Init fails,
        ' the method returns before creating anything.
        If (gGVMDB.Init("GACDTA") = False) Then Return

        'TicketAttributes
        Dim sQuery As String = "CREATE Table TicketAttributes (CatalogId varchar(64) not null,ProductId varchar(64) not null,"
        sQuery &= "ConsumerId varchar(64) not null,PriceCatId varchar(64) not null,PKey varchar(64) not null,"
        sQuery &= "AttributeTypeId varchar(64) not null, StrValue varchar(64) not null, PType byte not null)"

        ' The primary key on the five id columns is added only when CreateTable reports success.
        ' The result of the ALTER is not checked.
        If (gGVMDB.CreateTable(sQuery) = True) Then
            gGVMDB.ExecuteQuery("ALTER TABLE TicketAttributes ADD CONSTRAINT TicketAttributes_PK PRIMARY KEY (CatalogId, ProductId, ConsumerId, PriceCatId, PKey)")
        End If

        gGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' The result is not checked. If no ActionPad row has that code, nothing is removed.
    ''' </summary>
    Private Sub DeleteOldActionPad(ByVal gDataGVMDB As GVMDB)
        ' Code is compared with a fixed literal, so at most the rows carrying that exact code are
        ' deleted.
        gDataGVMDB.ExecuteQuery("DELETE FROM [ActionPad] WHERE Code='AdditionalDataPad'")
    End Sub
End Module
