' Brings four databases to 12.2.0. Conversion_12_02_00 traces and runs the GInvoicing, GData, GDTA
' and GACDTA updates in that order. The GInvoicing update walks every database returned by
' MainGVersion.GetGInvoicingDatabases. GData and GDTA open a database named in an ini file, while
' GACDTA is opened by its fixed name. Only the GInvoicing and GDTA updates compare against VERSION
' and stamp it.
Option Strict On
Option Explicit On

Module Convert_12_02_00
    Private Const VERSION As String = "12.2.0"

    Public Sub Conversion_12_02_00()
        MainGVersion.Trace("UpdateGInvoicing")
        UpdateGInvoicing()
        MainGVersion.Trace("Update GData")
        UpdateGData()
        MainGVersion.Trace("Update GDTA")
        UpdateGDTA()
        MainGVersion.Trace("Update GACDTA")
        UpdateGACDTA()
    End Sub

    Public Sub UpdateGInvoicing()
        For Each gCurrentGInvoicingMDB As GVMDB In MainGVersion.GetGInvoicingDatabases(True)
            If gCurrentGInvoicingMDB.IsUpdatable(VERSION) Then
                ' The version is stamped only for databases where IsUpdatable(VERSION) is True
                ' and the column was added.
                If gCurrentGInvoicingMDB.AddColumn("Config", "Logo", "image null") Then
                    gCurrentGInvoicingMDB.SetVersionNumber(VERSION)
                End If
            End If
            ' Every GVMDB from the enumeration is disposed inside the loop, whether or not it
            ' needed the update.
            gCurrentGInvoicingMDB.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Creates CashDeskSaleProfile in the database named by the GData key of GData.ini.
    ''' </summary>
    Private Sub UpdateGData()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim sQuery As String
        Dim rc As Boolean

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\Ini\GData.ini")
        rc = gGConfig.ReadString("Database", "GData", "", gDatabaseName)
        If (rc = True) Then rc = gGVMDB.Init(gDatabaseName)

        If (rc = True) Then
            'CashDeskSaleProfile table
            sQuery = "CREATE TABLE CashDeskSaleProfile (CompanyCode char(5) not null, CashDesk_Code char(2) not null,"
            sQuery &= "CashDeskModel_CompanyCode char(5) not null, CashDeskModel_Code char(5) not null)"

            rc = gGVMDB.CreateTable(sQuery)

            'constraints
            If (rc = True) Then
                sQuery = "ALTER TABLE CashDeskSaleProfile ADD CONSTRAINT CashDeskSaleProfile_PK PRIMARY KEY "
                sQuery &= "(CompanyCode,CashDesk_Code,CashDeskModel_CompanyCode,CashDeskModel_Code)"
                rc = gGVMDB.ExecuteQuery(sQuery)
            End If

            If (rc = True) Then
                sQuery = "ALTER TABLE CashDeskSaleProfile ADD CONSTRAINT CashDeskSaleProfile1_FK FOREIGN KEY "
                sQuery &= "(CashDeskModel_CompanyCode,CashDeskModel_Code) REFERENCES CashDeskModel (CompanyCode,Code)"
                rc = gGVMDB.ExecuteQuery(sQuery)
            End If

            If (rc = True) Then
                sQuery = "ALTER TABLE CashDeskSaleProfile ADD CONSTRAINT CashDeskSaleProfile2_FK FOREIGN KEY "
                sQuery &= "(CompanyCode,CashDesk_Code) REFERENCES CashDesk (CompanyCode,Code)"
                rc = gGVMDB.ExecuteQuery(sQuery)
            End If

            gGVMDB.Dispose()
        End If
    End Sub

    Private Sub UpdateGDTA()
        Dim gGVMDB As New GVMDB
        Dim gDatabaseName As String = ""
        Dim gGConfig As New GBasic.GConfig
        Dim rc As Boolean = False

        'Init Gconfig and GVMDB
        gGConfig.Init(MainGVersion.GPath & "\INI\GDTA.ini")
        rc = gGConfig.ReadString("Database", "GDTA", "GDTA", gDatabaseName)
        If rc Then rc = gGVMDB.Init(gDatabaseName)

        ' Besides a successful Init, the database must be reported updatable for VERSION and must
        ' use the SQL Server driver. Otherwise only Dispose runs.
        If rc AndAlso gGVMDB.IsUpdatable(VERSION) AndAlso gGVMDB.BaseType = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
            ' The table name starts with a digit, so it must stay bracketed. The version is stamped
            ' only when both columns were added.
            rc = gGVMDB.AddColumn("[370WebCashDesk]", "TicketSellerId", "varchar(15) null")
            If rc Then rc = gGVMDB.AddColumn("[370WebCashDesk]", "TicketSellerName", "varchar(15) null")

            If rc Then gGVMDB.SetVersionNumber(VERSION)
        End If

        gGVMDB.Dispose()
    End Sub

    ''' <summary>
    ''' Adds PointOfSaleName without any version check or stamp. A failed Init returns before the
    ''' change.
    ''' </summary>
    Private Sub UpdateGACDTA()
        Dim gGVMDB As New GVMDB
        If gGVMDB.Init("GACDTA") = False Then
            Return
        End If

        gGVMDB.AddColumn("Config", "PointOfSaleName", "varchar(64) null")

        gGVMDB.Dispose()
    End Sub
End Module
