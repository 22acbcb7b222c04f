' Upgrades several databases to schema version 7.1.0. Conversion_07_01_00 runs seven updaters in a
' fixed order and traces each name before it runs. Each updater either reads a connection string
' from an ini file or takes ready GVMDB objects from MainGVersion. It then adds any new columns,
' stamps the version and disposes the connection. A failed config read or connection quietly ends
' that updater, and the rest still run.
Imports GBasic
Imports GBasicCS

Module Convert_07_01_00
    ''' <summary>
    ''' Passed to SetVersionNumber and IsUpdatable in this module.
    ''' </summary>
    Private Const VERSION As String = "7.1.0"
    
    ''' <summary>
    ''' The Trace call before each step names the updater that was running if a later one fails.
    ''' </summary>
    Sub Conversion_07_01_00()
        MainGVersion.Trace("UpdateGData")
        UpdateGData()
        MainGVersion.Trace("UpdateGAccount")
        UpdateGAccount()
        MainGVersion.Trace("UpdateGInvoicing")
        UpdateGInvoicing()
        MainGVersion.Trace("UpdateGSharedData")
        UpdateGSharedData()
        MainGVersion.Trace("UpdateGGRental")
        UpdateGGRental()
        MainGVersion.Trace("UpdateGGClient")
        UpdateGGClient()
        MainGVersion.Trace("UpdateGIEI")
        UpdateGIEI()
    End Sub
    
    Private Sub UpdateGData()
        Dim ok As Boolean = True
        Dim G_CONFIG As New GConfig
        Dim strConnection As String = ""
        
        Dim GDATA As New GVMDB
        
        Dim currentVersion As String = ""
        
        Const SECTION_GDATA_DB As String = "Database"
        Const PARAM_GDATA_DB As String = "GData"
        
        G_CONFIG.Init(MainGVersion.GPath & "\Ini\GData.ini")
        ok = G_CONFIG.ReadString(SECTION_GDATA_DB, PARAM_GDATA_DB, "", strConnection)
        If ok Then ok = GDATA.Init(strConnection)
        ' The version read here is never compared, so only a successful read gates the column
        ' additions below.
        If ok Then ok = GDATA.GetVersionNumber(currentVersion)
        ' GDATA already exists, so it is disposed before leaving early.
        If Not ok Then
            GDATA.Dispose()
            Exit Sub
        End If
        
        ' Both CashDesk columns are added with no IsUpdatable check, and this database's version
        ' number is never set here.
        ok = GDATA.AddColumn("CashDesk", "AutomatAllowExtensionGroup_Type", "char(5) null")
        ok = GDATA.AddColumn("CashDesk", "AutomatAllowExtensionGroup_Code", "char(5) null")
        GDATA.Dispose()
    End Sub
    
    Private Sub UpdateGAccount()
        Dim ok As Boolean
        
        ' Each database in the list is disposed inside the loop, so this routine owns them. Every
        ' one gets the column and the version stamp, with no IsUpdatable check.
        For Each GACCOUNT As GVMDB In MainGVersion.GetGAccountDatabases(True)
            ok = GACCOUNT.AddColumn("SaleOperation", "Deposit", "bit not null", 0)
            ok = GACCOUNT.SetVersionNumber(VERSION)
            GACCOUNT.Dispose()
        Next GACCOUNT
    End Sub
    
    Private Sub UpdateGInvoicing()
        Dim ok As Boolean
        
        ' Only the version stamp changes here; no schema is altered.
        For Each GINVOICING As GVMDB In MainGVersion.GetGInvoicingDatabases(True)
            ok = GINVOICING.SetVersionNumber(VERSION)
            GINVOICING.Dispose()
        Next GINVOICING
    End Sub
    
    Private Sub UpdateGGClient()
        Dim ok As Boolean = True
        Dim G_CONFIG As New GConfig
        Dim strConnection As String = ""
        
        ' Index 0 is left unused, and the loop reads entries 1 and 2 only.
        Dim DB(2) As String
        DB(1) = "GGClientLocal"
        DB(2) = "GGClient"
        
        ' The client connection strings come from the local ini folder, not the shared GPath one.
        G_CONFIG.Init(MainGVersion.GLocalPath & "\LocalIni\GGClient.ini")
        
        For i As Short = 1 To 2
            Dim GGCLIENT As New GVMDB
            ok = G_CONFIG.ReadString("LocalDatabase", DB(i), "", strConnection)
            If ok Then ok = GGCLIENT.Init(strConnection)
            ' A failure on the local database also skips the shared GGClient database that follows
            ' it.
            If Not ok Then Exit For
        
            ' Only a database that IsUpdatable accepts for VERSION gets the column and the new
            ' version.
            If GGCLIENT.IsUpdatable(VERSION) Then
                ok = GGCLIENT.AddColumn("ClientSaleOperation", "Deposit", "bit not null", 0)
                ok = GGCLIENT.SetVersionNumber(VERSION)
            End If
            GGCLIENT.Dispose()
        Next i
    End Sub
    
    Private Sub UpdateGIEI()
        Dim G_CONFIG As New GConfig
        Dim strConnection As String = ""
        Dim ok As Boolean
        
        Dim GIEI As New GVMDB
        
        G_CONFIG.Init(MainGVersion.GPath & "\Ini\GIei.ini")
        ok = G_CONFIG.ReadString("Database", "GIEI", "", strConnection)
        If ok Then ok = GIEI.Init(strConnection)
        If Not ok Then Exit Sub
        
        ' The three new columns and the stamp are applied together under a single IsUpdatable
        ' check.
        If GIEI.IsUpdatable(VERSION) Then
            ok = GIEI.AddColumn("Config", "WS370_URL", "varchar(255) null")
            ok = GIEI.AddColumn("WebPartner", "ReservedKC", "varchar(50) null")
            ok = GIEI.AddColumn("WebPartner", "UseRegAsExt", "bit not null", 0)
            ok = GIEI.SetVersionNumber(VERSION)
        End If
        GIEI.Dispose()
    End Sub
    
    Private Sub UpdateGSharedData()
        Dim G_CONFIG As New GConfig
        Dim strConnection As String = ""
        Dim ok As Boolean
        Dim currentVersion As String = ""
        
        Dim GSharedData As New GVMDB
        
        G_CONFIG.Init(MainGVersion.GPath & "\Ini\GSharedData.ini")
        
        ok = G_CONFIG.ReadString("Database", "GSharedData", "", strConnection)
        
        If ok Then ok = GSharedData.Init(strConnection)
        ' Reading the version only confirms that the connection works, and the stamp below is
        ' written either way.
        If ok Then ok = GSharedData.GetVersionNumber(currentVersion)
        If Not ok Then
            GSharedData.Dispose()
            Exit Sub
        End If
        
        ok = GSharedData.SetVersionNumber(VERSION)
        GSharedData.Dispose()
    End Sub
    
    Private Sub UpdateGGRental()
        Dim G_CONFIG As New GConfig
        Dim strConnection As String = ""
        Dim ok As Boolean
        Dim currentVersion As String = ""
        
        Dim GGRental As New GVMDB
        
        ' Like GGClient, this database is configured from the local ini path.
        G_CONFIG.Init(MainGVersion.GLocalPath & "\LocalIni\GGRental.ini")
        
        ok = G_CONFIG.ReadString("Database", "GGRental", "", strConnection)
        
        If ok Then ok = GGRental.Init(strConnection)
        If ok Then ok = GGRental.GetVersionNumber(currentVersion)
        If Not ok Then
            GGRental.Dispose()
            Exit Sub
        End If
        
        ok = GGRental.SetVersionNumber(VERSION)
        GGRental.Dispose()
    End Sub
    
End Module
