''' <summary>
''' Applies the 20.0.0 schema changes to three databases in a fixed order: GSDControl, then GData,
''' then GACDTA. GSDControl and GData get their database names from ini files under GPath. If a name
''' cannot be read or the connection fails, that step is skipped. GACDTA is opened by the fixed name
''' "GACDTA". Each step opens its own GVMDB and disposes it after its changes.
''' </summary>
Module Convert_20_00_00

  'Convert from V.10.1.0 to V.20.0.0
  Private Const VERSION As String = "20.0.0"

  Public Sub Conversion_20_00_00()

    'Update GSDControl
    Trace("UpdateGSDControl")
    UpdateGSDControl()

    'Update GData
    Trace("UpdateGData")
    UpdateGData()

    'Update GACDTA
    Trace("Update GACDTA")
    UpdateGACDTA()

  End Sub

  Private Sub UpdateGSDControl()
    Dim GSDControl_Config As New GBasic.GConfig
    Dim gSDControlDatabase As String = String.Empty
    Dim gSDControlGVMDB As New GVMDB
    GSDControl_Config.Init(GPath & "\Ini\GSDControl.ini")
    If GSDControl_Config.ReadString("Database", "GSDControl", "", gSDControlDatabase, False) AndAlso gSDControlGVMDB.Init(gSDControlDatabase) Then
      Dim sqlLogin As String = "sa"
      ' The SD370 Login value defaults to "sa" when the key is absent. That value, passed through
      ' VBtoSQL, is given to AddColumn for the new not-null SqlLogin column.
      GSDControl_Config.ReadString("SD370", "Login", sqlLogin, sqlLogin, False)
      gSDControlGVMDB.AddColumn("Config", "SqlLogin", "varchar(255) not null", GBasic.GBString.VBtoSQL(sqlLogin), Nothing)
      gSDControlGVMDB.Dispose()
    End If
  End Sub

  Private Sub UpdateGData()
    Dim configGData As New GBasic.GConfig
    Dim gDataOK As Boolean
    Dim gDataDatabase As String = ""
    Dim gDataGVMDB As New GVMDB
    configGData.Init(GPath & "\Ini\GData.ini")
    gDataOK = configGData.ReadString("Database", "GData", "", gDataDatabase, False)
    If gDataOK Then gDataOK = gDataGVMDB.Init(gDataDatabase)
    If gDataOK Then
      gDataOK = gDataGVMDB.AddColumn("MoreInfo", "PersonalData ", "bit not null", "0", Nothing)
      gDataGVMDB.Dispose()
    End If
  End Sub

  Private Sub UpdateGACDTA()
    Dim gACDTAGVMDB As New GVMDB
    If gACDTAGVMDB.Init("GACDTA") Then
      ' The four per-service URL columns are dropped in favour of the single BaseServiceURL
      ' column, and none of their values are copied over.
      gACDTAGVMDB.DropColumn("Config", "InventoryServiceURL")
      gACDTAGVMDB.DropColumn("Config", "PermissionServiceURL")
      gACDTAGVMDB.DropColumn("Config", "ContactServiceURL")
      gACDTAGVMDB.DropColumn("Config", "SalesServiceURL")
      gACDTAGVMDB.AddColumn("Config", "BaseServiceURL", "varchar(255) null", Nothing, Nothing)
      gACDTAGVMDB.AddColumn("Config", "UseOcc", "bit not null", "0", Nothing)
      gACDTAGVMDB.DropColumn("Notification", "ShortName")
      gACDTAGVMDB.DropColumn("Notification", "UserName")
      gACDTAGVMDB.DropColumn("Notification", "Password")
      gACDTAGVMDB.DropColumn("Notification", "ConfigurationServiceURL")
      gACDTAGVMDB.Dispose()
    End If
  End Sub

End Module
