' Installs or upgrades the application's databases and configuration, driven by one command-line
' argument. Main reads the folder paths from the registry through InitRegistry, sets up GB and the
' log, then takes one of four paths: the repair form, a first install (copy the model files, then
' create the DSNs and shortcuts), a same-version refresh, or an upgrade through ApplyGVersion.
' ApplyGVersion runs the conversion steps in order, then stamps NewVersion into the shared
' databases, the per-company databases, the .mdb files and the .ini files. The path fields,
' SeasonCode, NewVersion and the mode flags are module-wide state: Main sets them and the helpers
' read them. InitRegistry must run before any helper that builds a path.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports GBasic

Module MainGVersion
    Public GB As GGBasic
    Public GPath As String
    Public G7Path As String
    Public GLocalPath As String
    Public GSharedPath As String
    ''' <summary>
    ''' Season code read from [Season] Code in GPath\INI\GSeason.ini; GetGAccountMDB and
    ''' GetGInvoicingMDB append it to SQL database names.
    ''' </summary>
    Public SeasonCode As String
    ''' <summary>
    ''' Target version, read from the GBasic.ini in G7Path\MODELINI; every stamping helper writes
    ''' this value.
    ''' </summary>
    Public NewVersion As String
    ''' <summary>
    ''' Holds a connection only while GetAllCompanyCodes runs; it is disposed before that function
    ''' returns on each path after a successful Init.
    ''' </summary>
    Private MDBCompany As GVMDB
    ''' <summary>
    ''' True for -install and -admin; suppresses the message boxes, the confirmation prompts and the
    ''' backup of DB and INI.
    ''' </summary>
    Private IsModeBatch As Boolean
    Private IsModeInstall As Boolean
    ''' <summary>
    ''' Set by -r; Main then opens frmRepair instead of converting.
    ''' </summary>
    Private IsModeRepair As Boolean
    ''' <summary>
    ''' Set when an install finds no GPath\DB folder; MakeShortcuts reads it to decide whether to
    ''' write InstallLanguage into GBasic.ini.
    ''' </summary>
    Private IsFirstInstall As Boolean
    ''' <summary>
    ''' Set only by the -vupdt argument in this module.
    ''' </summary>
    Public bForceUpdateSQLDatabases As Boolean
    ''' <summary>
    ''' Comes from the setup type. On a first install it keeps the copied GSeason.ini, and on a
    ''' later install it restores a missing one from the model.
    ''' </summary>
    Public IsInstallCentral As Boolean
    ''' <summary>
    ''' Setup language. MakeShortcuts writes it into GBasic.ini on a first install when it is not
    ''' empty.
    ''' </summary>
    Public InstallLanguage As String

    'Clés des registres utilisés
    Private Const RegKeyIxnorelMain As String = ".Default\Software\IXNOREL" 'Main Ixnorel
    ''' <summary>
    ''' Of these three keys, InitRegistry checks only this one, under HKEY_USERS; a missing key
    ''' stops Main before any work is done.
    ''' </summary>
    Private Const RegKeyIxnorelInstallation As String = ".Default\Software\IXNOREL\Installation"
    Private Const RegKeyIxnorelGeneral As String = ".Default\Software\IXNOREL\GENERAL"

    ''' <summary>
    ''' Empty until InitLog sets it; until then WriteLog fails silently inside its Try.
    ''' </summary>
    Private _LogFileName As String

#Region "Refresh Icon in shell"
    ''' <summary>
    ''' Shell event for a changed file association; MakeFileAssociation sends it after each change
    ''' so Explorer refreshes the icons.
    ''' </summary>
    Private Const SHCNE_ASSOCCHANGED = &H8000000
    Private Const SHCNF_IDLIST As Integer = &H0

    Private Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Int32, ByVal uFlags As Int32, ByVal dwItem1 As Int32, ByVal dwItem2 As Int32)
#End Region

    ''' <summary>
    ''' Command() returns the whole argument tail, so a mode is recognised only when its switch is
    ''' the sole argument; any other text runs the interactive upgrade.
    ''' </summary>
    Public Sub Main()
        GBasicCS.HandleException.ActivateExceptionHandler()

        ' Stays "" when GPath\INI has no GBasic.ini, which makes CompareVersion return 255 further
        ' down.
        Dim OldVersion As String = ""

        If Command() = "-install" Then
            IsModeBatch = True
            IsModeInstall = True
        ElseIf Command() = "-admin" Then
            IsModeBatch = True
            IsModeInstall = False
        ElseIf Command() = "-r" Then
            IsModeRepair = True
        ElseIf Command() = "-vupdt" Then 'update sql shared db
            bForceUpdateSQLDatabases = True
        ElseIf Command() = "-cleaninstall" Then
            ' Runs before InitRegistry and GB setup: it only removes the file association and the
            ' shortcuts, and MakeShortcuts(False) touches neither GB nor the paths.
            MakeShortcuts(False)
            Exit Sub
        End If

        ' Must come first: it fills G7Path, GLocalPath, GPath and GSharedPath, which InitLog and
        ' every copy and DSN helper depend on.
        If Not InitRegistry() Then
            Exit Sub
        End If

        GB = New GBGlobal().GB

        'Init MB
        If Not GB.Init(True) Then
            Exit Sub
        End If

        ' Placed after InitRegistry because the log folder is under GLocalPath; an early exit
        ' above therefore leaves no log.
        InitLog()
        WriteLog(Now() & " Début du GVersion")
        Dim ControlVersion As Boolean

        ' Repair reads the season and the target version but not the installed version, then hands
        ' control to the modal frmRepair and exits when it closes.
        If IsModeRepair Then
            SeasonCode = ReadSeasonCode()
            ReadVersion(G7Path + "\MODELINI", NewVersion)
            WriteLog("Season=<" + SeasonCode + ">")

            'Init form

            'Show form
            Dim frm As New frmRepair()
            frm.ShowDialog()
            Exit Sub
        End If

        ' A missing GPath\DB folder on -install is treated as a first install; the interactive and
        ' -admin modes never take this path.
        If IsModeInstall AndAlso Dir(GPath + "\DB", FileAttribute.Directory) = "" Then
            'First Install : create database files, ini files, dsns, shortcuts
            IsFirstInstall = True
            WriteLog("Première installation")

            WriteLog("Copie des fichiers sous DB")
            ' The DB folder gets only .mdb files, the INI folder gets every file; CopyAll also
            ' recreates the subfolders.
            CopyAll(G7Path & "\MODELDB", GPath & "\DB", "*.mdb")

            WriteLog("Copie des fichiers sous INI")
            CopyAll(G7Path & "\MODELINI", GPath & "\INI", "*.*")

            ' Removes the per-company templates from the copied DB folder; all three deletes share
            ' one Try, so an error is ignored.
            Try
                Kill(GPath & "\DB\GAccount.mdb")
                Kill(GPath & "\DB\GInvoicing.mdb")
                Kill(GPath & "\DB\GImportExport.mdb")
            Catch ex As Exception

            End Try

            ' Non-central installs drop the copied season file.
            If (Not IsInstallCentral) Then
                Kill(GPath + "\INI\GSeason.ini")
            End If

            WriteLog("Création des DSN")
            ' False recreates every DSN as an Access DSN, even where an SQL Server DSN of the same
            ' name exists.
            AddAllDsn(False)
            WriteLog("Création des raccourcis")
            MakeShortcuts(True)
            WriteLog("Fin du GVersion")
            ' A first install ends here: no version comparison, no conversion and no version
            ' stamping.
            Exit Sub
        End If

        ' An existing GSeason.ini is kept; the model copy only fills a gap.
        If (IsModeInstall And IsInstallCentral) Then
            If Not System.IO.File.Exists(GPath + "\INI\GSeason.ini") Then
                CopyModel("INI", "GSeason.ini")
            End If
        End If

        'Second Install : apply  GVersion files
        SeasonCode = ReadSeasonCode()
        ' Installed version from GPath\INI, target version from the model folder. A missing
        ' GBasic.ini gives "", which CompareVersion turns into 255.
        ReadVersion(GPath + "\INI", OldVersion)
        ReadVersion(G7Path + "\MODELINI", NewVersion)

        WriteLog("Season=<" + SeasonCode + ">" + " OldVersion=" + OldVersion + " NewVersion=" + NewVersion)
        ' True only when all three numeric parts match, e.g. "5.1.0" against "5.1.0"; any 255 or
        ' ±1 result goes on to the checks below.
        ControlVersion = CompareVersion(OldVersion, NewVersion) = 0

        If ControlVersion Then
            If Not IsModeBatch Then
                MsgBox("La version courante est déjà la version " + NewVersion, MsgBoxStyle.Information, "Procédure de mise à jour")
            End If

            If IsModeInstall Then
                'Make shortcuts
                WriteLog("Création des raccourcis")
                MakeShortcuts(True)

                WriteLog("Création des DSN")
                AddAllDsn(True)
            End If

            ' Even with nothing to convert, the action-pad marker file is written.
            UpdateSystemData(UpdGDataMode.UpdateActionPads)

            WriteLog("Fin du GVersion")

            ' For -admin with nothing to convert, the log file is deleted so no empty run is kept.
            If (IsModeBatch And Not IsModeInstall) Then
                Try
                    System.IO.File.Delete(_LogFileName)
                Catch
                End Try
            End If

            Exit Sub
        End If

        ' Rejects downgrades and every 255 result (empty, leading dot, not three parts). For
        ' example, "6.0.0" against "5.9.9" gives 1 from the first part.
        If CompareVersion(OldVersion, NewVersion) > 0 Then
            MsgBox("Erreur : il est impossible de convertir de la version " + OldVersion + " dans la version " + NewVersion, MsgBoxStyle.Critical, "Procédure de mise à jour")
            Exit Sub
        End If

        ' Outcomes: Yes to the backup question gives True; No, then Yes to the last confirmation
        ' gives False; No, then No gives True; any Cancel exits. Batch mode asks nothing and keeps
        ' False.
        Dim bSaveDbIni As Boolean = False
        If Not IsModeBatch Then
            Dim ButtonPressed As MsgBoxResult
            ButtonPressed = MsgBox("Confirmez-vous la mise à jour de la version " + OldVersion + " en version " + NewVersion, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Procédure de mise à jour")
            If ButtonPressed = MsgBoxResult.No Then
                Exit Sub
            End If

            'Save Previous Install
            ButtonPressed = MsgBox("Voulez-vous effectuer une sauvegarde de la version courante (" + OldVersion + ") ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, "Procédure de mise à jour")
            If ButtonPressed = MsgBoxResult.Cancel Then
                Exit Sub
            End If

            If ButtonPressed = MsgBoxResult.No Then
                ButtonPressed = MsgBox("Etes-vous sur de vouloir convertir les bases de données sans effectuer une sauvegarde ?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.DefaultButton2, "Dernière confirmation avant la mise à jour")
                If ButtonPressed = MsgBoxResult.Cancel Then
                    Exit Sub
                End If

                If ButtonPressed <> MsgBoxResult.Yes Then
                    bSaveDbIni = True
                End If
            Else
                bSaveDbIni = True
            End If


        End If

        ApplyGVersion(OldVersion, bSaveDbIni)
    End Sub

    ''' <summary>
    ''' Runs the conversion. It backs up DB and INI, recreates the DSNs on install, writes
    ''' NewVersion into GBasic.ini, runs each step, and then stamps NewVersion everywhere.
    ''' frmProgress shows the progress and Trace writes to its labels.
    ''' </summary>
    Friend Sub ApplyGVersion(ByVal oldVersion As String, ByVal saveDbIni As Boolean)
        Cursor.Current = Cursors.WaitCursor

        frmProgress.Show()

        ' The backup folder name has the old version appended, e.g. "5.1.0" gives GPath\DB5.1.0
        ' and GPath\INI5.1.0. Copy errors are ignored so the conversion still runs.
        If saveDbIni And (Not IsModeBatch) Then
            'Save Previous Install
            frmProgress.lblProgress.Text = "Sauvegarde des bases de données de la version " + oldVersion

            Application.DoEvents()
            Try
                CopyAll(GPath + "\DB", GPath + "\DB" + oldVersion, "*.*")
                CopyAll(GPath + "\INI", GPath + "\INI" + oldVersion, "*.*")
            Catch ex As Exception

            End Try
        End If

        ' True keeps any SQL Server DSN and recreates only the others as Access DSNs.
        If IsModeInstall Then
            Trace("Création des DSN")
            AddAllDsn(True)
        End If

        frmProgress.lblProgress.Text = "Conversion des bases de données" + ControlChars.NewLine + "de la version " + oldVersion + " en version " + NewVersion

        ' cree une ligne blanche dans log
        WriteLog("Conversion : " + oldVersion + " -> " + NewVersion + vbCrLf)

        Application.DoEvents()

        ' An empty list stops before GBasic.ini is touched, so the installed version stays
        ' unchanged.
        Dim versions As List(Of GVVersion) = GVVersion.GetVersions(oldVersion, NewVersion)
        If versions.Count = 0 Then
            MsgBox("Erreur : il est impossible de convertir la version " + oldVersion, MsgBoxStyle.Critical, "Procédure de mise à jour")
            Exit Sub
        End If

        ' Update version
        UpdateVersionINI(GPath + "\INI\GBasic.ini", NewVersion)

        ' GBasic.ini already carries NewVersion at this point. If a step fails, it is rewritten to
        ' the last step that succeeded, or back to oldVersion when the first step fails.
        Dim lastConvert As GVVersion = Nothing
        For Each v As GVVersion In versions
            WriteLog("")
            WriteLog("==============================")
            WriteLog("CONVERSION " + v.Value)
            WriteLog("==============================")
            frmProgress.lblConvert.Text = " Conversion des données en " + v.Value
            Application.DoEvents()
            Try
                ' Steps run in list order; the first exception stops every later step and the
                ' stamping below.
                v.Convert()
                lastConvert = v
            Catch ex As Exception
                Dim exMess As String = ex.ToString
                WriteLog(exMess)
                MsgBox(exMess, MsgBoxStyle.Critical, "GVersion - La conversion a echouée : " + v.Value)
                frmProgress.Close()
                If lastConvert IsNot Nothing Then
                    UpdateVersionINI(GPath + "\INI\GBasic.ini", lastConvert.Value)
                Else
                    UpdateVersionINI(GPath + "\INI\GBasic.ini", oldVersion)
                End If
                Exit Sub
            End Try
        Next

        'Copie du model GAdmin.ini
        frmProgress.Show()
        frmProgress.Activate()
        ' Overwrites GLocalPath\ADMIN\GAdmin.ini with the model copy from G7Path\MODELADMIN; a
        ' copy error is ignored.
        CopyModelAdmin("GAdmin.ini")

        'Update version partagées
        Trace("Mise à jour version bases de données partagées")
        ' Order matters: CheckSharedDB moves stale shared .mdb files out of GPath\DB before
        ' UpdateVersionMDB would stamp them with NewVersion.
        UpdateVersionSharedDB()

        Trace("Mise à jour version GAccount & GInvoicing")
        UpdateVersionGAccountGInvoicing()

        Trace("Vérif bases de données partagées (CheckSharedDB)")
        CheckSharedDB()

        'Update version sub directories
        Trace("Mise à jour de la version des bases de données Access (GPath\DB)")
        UpdateVersionMDB(GPath + "\DB")

        Trace("Mise à jour de la version des fichiers de configuration (GPath\INI)")
        ' Stamps every .ini under GPath\INI, GBasic.ini included, with NewVersion.
        UpdateVersionINI(GPath + "\INI")

        'Make shortcuts
        If IsModeInstall Then
            Trace("Création des raccourcis")
            MakeShortcuts(True)
        End If

        ' Uses the default mode, so the action-pad marker is written, as on the same-version path.
        UpdateSystemData()

        WriteLog("================")
        WriteLog("Fin du GVersion")
        WriteLog("================")

        frmProgress.Close()
        Cursor.Current = Cursors.Default

        If Not IsModeBatch Then
            MsgBox("Mise à jour de la version " + oldVersion + " en version " + NewVersion + " terminée avec succès", MsgBoxStyle.Information, "Procédure de mise à jour")
        End If
    End Sub

    ''' <summary>
    ''' Make file association with .g7data extension
    ''' </summary>
    Private Sub MakeFileAssociation(ByVal bCreate As Boolean)

        ' Creating writes two keys under HKEY_CLASSES_ROOT: the extension key's default value
        ' names the handler key, and that key's shell\open\command holds the launch command.
        If bCreate Then
            Registry.ClassesRoot.CreateSubKey(".g7data").SetValue("", "TorvoZo.GuiTransmission.1")
            ' The command quotes the executable path and passes the opened file as FILE:"<path>".
            Registry.ClassesRoot.CreateSubKey("TorvoZo.GuiTransmission.1\shell\open\command").SetValue("", """" + GGBasic.GetExePath() + "\GUITransmission.exe"" FILE:""%1""")
        Else
            Try
                ' Errors from the deletes are ignored, so removing keys that are already gone does
                ' not stop the shortcut work.
                Registry.ClassesRoot.DeleteSubKeyTree(".g7data")
                Registry.ClassesRoot.DeleteSubKeyTree("TorvoZo.GuiTransmission.1")
            Catch ex As Exception

            End Try
        End If

        ' Sent in both branches so Explorer drops cached icons after a create or a delete.
        SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, 0, 0)

    End Sub




    ''' <summary>
    ''' Create or delete all shortcuts
    ''' </summary>
    Private Sub MakeShortcuts(ByVal bCreate As Boolean)
        Dim MUIG As GUI.GUIGlobal = New GUI.GUIGlobal
        ' The association changes before the GU.Init check, so it happens even when shortcut work
        ' is then skipped.
        MakeFileAssociation(bCreate)

        If Not MUIG.GU.Init Then
            Exit Sub
        End If

        If bCreate Then
            ' All shortcuts are deleted before they are created, so repeated installs leave one
            ' set.
            GUI.GShortcut.DeleteAllShortcuts()
            ' The setup language is saved only on a first install and only when it is set, before
            ' the shortcuts are created.
            If IsFirstInstall AndAlso Not String.IsNullOrEmpty(InstallLanguage) Then
                Dim configGBasic As New GConfig
                configGBasic.Init(GPath & "\Ini\GBasic.ini")
                configGBasic.WriteString("Database", "Language", InstallLanguage)
                GB.Language = InstallLanguage
            End If
            GUI.GShortcut.CreateAllShortcuts()
        Else
            GUI.GShortcut.DeleteAllShortcuts()
        End If
    End Sub

    Friend Function InitRegistry() As Boolean

        ' Registry.Users is HKEY_USERS; the check reads the .Default profile, so it does not
        ' depend on the current user.
        If Registry.Users.OpenSubKey(RegKeyIxnorelInstallation) Is Nothing Then
            MsgBox("G7 n'a pas été installé sur ce poste (info base de registre manquantes)", MsgBoxStyle.OkOnly)
            Return False
        End If


        InstallLanguage = GBasicCS.GG7.GetLanguageFromSetup()
        IsInstallCentral = GBasicCS.GG7.IsSetupTypeCentral()

        ' The paths are checked in this order and the first empty one stops with its own message;
        ' later paths are then not read.
        G7Path = GBasicCS.GG7.GetG7Path

        If G7Path = "" Then
            MsgBox("La variable G7PATH n'a pas été trouvée !!", MsgBoxStyle.Critical, "Procédure de conversion")
            Return False
        End If

        GLocalPath = GBasicCS.GG7.GetGLocalPath

        If GLocalPath = "" Then
            MsgBox("La variable GLocalPath n'a pas été trouvée !!", MsgBoxStyle.Critical, "Procédure de conversion")
            Return False
        End If

        GPath = GBasicCS.GG7.GetGPath

        If GPath = "" Then
            MsgBox("La variable GPATH n'a pas été trouvée !!", MsgBoxStyle.Critical, "Procédure de conversion")
            Return False
        End If

        GSharedPath = GBasicCS.GG7.GetGSharedPath

        If GSharedPath = "" Then
            MsgBox("La variable GSharedPATH n'a pas été trouvée !!", MsgBoxStyle.Critical, "Procédure de conversion")
            Return False
        End If

        Return True
    End Function

    Public Sub CopyModel(ByVal SubDirectory As String, ByVal File As String)
        ' For example, CopyModel("INI", "GSeason.ini") copies G7Path\MODELINI\GSeason.ini to
        ' GPath\INI\GSeason.ini.
        Dim From As String = G7Path & "\MODEL" & SubDirectory & "\" & File
        Dim Destin As String = GPath & "\" & SubDirectory & "\" & File

        Try
            ' FileCopy overwrites an existing target; an error such as a missing model file is
            ' ignored.
            FileCopy(From, Destin)
        Catch e As Exception
        End Try
    End Sub

    Public Sub CopyModelAdmin(ByVal File As String)
        Dim From As String = G7Path & "\MODELADMIN\" & File
        Dim Destin As String = GLocalPath & "\ADMIN\" & File

        Try
            FileCopy(From, Destin)
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies matching files, then recurses into each subfolder, keeping the relative layout under
    ''' Destin. Pattern filters files at every level.
    ''' </summary>
    Private Sub CopyAll(ByVal Source As String, ByVal Destin As String, ByRef Pattern As String)
        Dim File As String
        Dim RepSource As String = ""
        Dim RepDest As String
        Dim bSuccess As Boolean

        'Create Destination sub folder
        Dim Directory As New GBasic.GDirectory

        Try
            ' MkDir throws when the folder already exists; the error is ignored so copying into an
            ' existing tree works.
            MkDir(Destin)
        Catch e As Exception
        End Try


        ' Dir keeps one process-wide enumeration, so this loop must finish before the recursive
        ' calls below start a new one.
        File = Dir(Source & "\" & Pattern, FileAttribute.Normal)

        If File <> "" Then
            Do
                ' Copy errors are not caught here. They reach the caller: ApplyGVersion catches
                ' them, the first-install path in Main does not.
                FileCopy(Source & "\" & File, Destin & "\" & File)
                File = Dir()
            Loop While File <> ""
        End If
        Directory.Root = Source
        bSuccess = Directory.FindFirstSubDirectory(RepSource)
        While bSuccess
            ' Replaces the Source prefix with Destin. For example, Source "D:\G\DB", Destin
            ' "D:\G\DB5.1.0" and RepSource "D:\G\DB\C01" give "D:\G\DB5.1.0\C01".
            RepDest = Destin & Right(RepSource, Len(RepSource) - Len(Source))
            CopyAll(RepSource, RepDest, Pattern)
            bSuccess = Directory.FindNextSubDirectory(RepSource)
        End While
    End Sub

    ''' <summary>
    ''' Registers the fixed set of DSNs. Model and work databases under G7Path are always recreated
    ''' as Access DSNs, while data databases under GPath\DB follow bKeepExistingSQLServer.
    ''' </summary>
    Friend Sub AddAllDsn(ByVal bKeepExistingSQLServer As Boolean)
        Dim GUISeasonList() As String = {"GUIInvoicing", "GReport", "GReportRental", "GReportClient", "GReportExport" _
                                       , "GReportStock", "GReportImport"}
        Dim GDataList() As String = {"GData", "GDCBedDay", "GDCBlock", "GDCComm", "GDCRide", "GDCReservation", "GDevice" _
                                   , "GUIAccount", "GSDControl", "GSafe", "GGResource", "GCard", "GTempo", "GClub", "GCmq" _
                                   , "GAction", "GHobbies", "GGCardSystem", "GGArticle", "GGExport", "GGImport" _
                                   , "GSTGMLoyalty", "GFreeTime", "GICSector", "GDTA", "GStock", "GACDTA", "GLoyaltyMiles", "GSale"}

        'G7 WorkDB
        AddDsn("GTransmission", G7Path & "\ModelDB\GTransmission.mdb", False)
        ' These two point to the read-only model folder, not to a copy under GPath.
        AddDsn("GGQuery", G7Path & "\ModelDB\GGQuery.mdb", False)
        For Each dsnName As String In GUISeasonList
            AddDsn(dsnName, G7Path + "\WorkDB\" & dsnName + ".mdb", False)
        Next

        'GDB
        For Each dsnName As String In GDataList
            ' With True, a data DSN already on SQL Server is left as it is and only the others
            ' become Access DSNs on GPath\DB\<name>.mdb.
            AddDsn(dsnName, GPath & "\DB\" & dsnName + ".mdb", bKeepExistingSQLServer)
        Next
    End Sub

    ''' <summary>
    ''' Same rule as the data DSNs in AddAllDsn, for the single GGClient DSN.
    ''' </summary>
    Friend Sub ResetGGClient(ByVal bKeepExistingSQLServer As Boolean)
        Dim dsnName As String = "GGClient"
        AddDsn(dsnName, GPath & "\DB\" & dsnName + ".mdb", bKeepExistingSQLServer)
    End Sub

    ''' <summary>
    ''' Returns True without changes when an SQL Server DSN is kept; otherwise it (re)creates an
    ''' Access DSN and logs a failure. The callers here ignore the result.
    ''' </summary>
    Private Function AddDsn(ByVal dsnName As String, ByVal dbq As String, ByVal bKeepExistingSQLServer As Boolean) As Boolean

        Dim mDsn As New GBasic.GDsn()

        If bKeepExistingSQLServer Then
            If mDsn.Find(dsnName, GBasic.GDeclaration.EDBDriverType.EDBSQLServer) Then
                Return True
            End If
        End If

        mDsn.InitAccess(dsnName, dbq)
        Dim bSuccess As Boolean = mDsn.AddNew(False)

        If Not bSuccess Then
            WriteLog("Erreur lors de la création du DSN " & dsnName & " sur " & dbq)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads [IXNOREL] VERSION from GBasic.ini in that folder, the key UpdateVersionINI writes.
    ''' Version is "" when the file or key is absent. This call also resets the shared Dir
    ''' enumeration.
    ''' </summary>
    Friend Sub ReadVersion(ByRef SubDirectory As String, ByRef Version As String)
        Dim File As String

        Dim myPath As String = SubDirectory & "\"
        File = Dir(myPath & "GBasic.ini", FileAttribute.Normal)
        If File = "" Then
            Version = ""
        Else
            With New GConfig()
                .Init(myPath & File)

                .ReadString("IXNOREL", "VERSION", "", Version, False)
            End With
        End If
    End Sub

    'Met à jour la version de tous les fichiers MDB
    Private Sub UpdateVersionMDB(ByVal Root As String)
        Dim SourceFile As String
        Dim RepSource As String = ""

        Dim Directory As New GBasic.GDirectory

        ' Stamps NewVersion into every .mdb in Root and, recursively, in its subfolders. It uses
        ' the same Dir-then-recurse order as CopyAll.
        SourceFile = Dir(Root & "\*.mdb", FileAttribute.Normal)

        If SourceFile <> "" Then
            Do
                Dim Access As New GVMDBDAO()

                Dim bSuccess As Boolean
                ' A file that fails to open is skipped without a log entry; Dispose runs in both
                ' cases so no handle is kept.
                bSuccess = Access.Init(Root & "\" & SourceFile, False)
                If bSuccess Then
                    bSuccess = Access.SetVersionNumber(NewVersion)
                End If

                Access.Dispose()
                ' Get next file name.
                SourceFile = Dir()
            Loop While SourceFile <> ""
        End If


        Directory.Root = Root
        Dim bSuccess2 As Boolean
        bSuccess2 = Directory.FindFirstSubDirectory(RepSource)
        While bSuccess2
            UpdateVersionMDB(RepSource)
            bSuccess2 = Directory.FindNextSubDirectory(RepSource)
        End While
    End Sub


    ''' <summary>
    ''' Writes the version key into one file. Both GBasic.ini and the tree-wide overload below use
    ''' it, and ReadVersion reads the same key back.
    ''' </summary>
    Private Sub UpdateVersionINI(ByVal path As String, ByVal version As String)
        With New GConfig()
            .Init(path)

            .WriteString("IXNOREL", "VERSION", version)
        End With
    End Sub

    'Met à jour la version de tous les fichiers INI
    Private Sub UpdateVersionINI(ByVal Root As String)
        Dim SourceFile As String
        Dim RepSource As String = ""

        Dim Directory As New GBasic.GDirectory

        ' Same Dir-then-recurse pattern: every .ini in the folder is stamped before the subfolders
        ' are visited.
        SourceFile = Dir(Root & "\*.ini", FileAttribute.Normal)

        If SourceFile <> "" Then
            Do
                UpdateVersionINI(Root & "\" & SourceFile, NewVersion)

                ' Get next file name.
                SourceFile = Dir()
            Loop While SourceFile <> ""
        End If


        Directory.Root = Root
        Dim bSuccess As Boolean

        bSuccess = Directory.FindFirstSubDirectory(RepSource)
        While bSuccess
            UpdateVersionINI(RepSource)
            bSuccess = Directory.FindNextSubDirectory(RepSource)
        End While

    End Sub

    Private Sub DeleteAllDirectory(ByRef Root As String)
        Dim SourceFile As String
        Dim RepSource As String = ""
        Dim mDirectory As New GBasic.GDirectory

        ' Deletes the files, then empties each subfolder recursively, and removes Root last,
        ' because RmDir needs an empty folder.
        SourceFile = Dir(Root & "\*.*", FileAttribute.Normal)

        If SourceFile <> "" Then
            Do
                Kill(Root & "\" & SourceFile)
                ' Get next file name.
                SourceFile = Dir()
            Loop While SourceFile <> ""
        End If

        mDirectory.Root = Root
        Dim bSuccess As Boolean
        bSuccess = mDirectory.FindFirstSubDirectory(RepSource)
        While bSuccess
            DeleteAllDirectory(RepSource)
            bSuccess = mDirectory.FindNextSubDirectory(RepSource)
        End While

        Try
            ' An error from RmDir, e.g. when the folder still holds something, is ignored.
            RmDir(Root)
        Catch e As Exception
        End Try

    End Sub

    'Retourne nothing s'il n'y a pas d'éléments dans les collections
    Public Function FindColItem(ByRef col As Collection, ByRef sKey As String) As Object
        ' The Collection indexer throws for a missing key; the Catch turns that into Nothing.
        Try
            Return col(sKey)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetLogFileName() As String
        Return _LogFileName
    End Function

    Public Sub Trace(ByVal msg As String)

        ' Writes to frmProgress, so the form must exist; ApplyGVersion shows it before the first
        ' Trace.
        frmProgress.lblTrace.Text = msg
        'Force refresh of the label as textchanged event is not fired !!!
        frmProgress.Refresh()
        ' Logs the message quoted and after a blank line, e.g. Trace("Step") appends CRLF + "Step"
        ' in quotes + CRLF.
        WriteLog(vbCrLf + Chr(34) + msg + Chr(34))
    End Sub

    Public Sub TraceWithoutLog(ByVal msg As String)
        frmProgress.lblTrace.Text = msg
        'Force refresh of the label as textchanged event is not fired !!!
        frmProgress.Refresh()
    End Sub


    Public Sub WriteLog(format As String, ParamArray params As Object())
        ' format is a String.Format pattern: literal braces must be doubled.
        WriteLog(String.Format(format, params))
    End Sub


    Public Sub WriteLog(ByVal msg As String)
        Try
            ' Each call appends one line and reopens the file; errors, including a call before
            ' InitLog, are ignored.
            System.IO.File.AppendAllText(_LogFileName, msg + vbCrLf)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitLog()
        Try
            ' Creating an existing folder does not fail, so repeated InitLog calls are harmless.
            System.IO.Directory.CreateDirectory(GLocalPath & "\Log")
            ' The name is fixed once per process, e.g.
            ' GLocalPath\Log\GVersion_yyyy_MM_dd_HHmmss.log, so every call afterwards appends to
            ' the same file.
            If _LogFileName = "" Then : _LogFileName = GLocalPath & "\Log\GVersion_" & Now().ToString("yyyy_MM_dd_HHmmss") + ".log" : End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the message text in the given language column, falling back to the French column
    ''' when that cell is null, and "" when the query fails or res is not 1.
    ''' </summary>
    Public Function GetMessage(ByRef MMDB As GVMDBDAO, ByRef Domain As Short, ByRef Code As Short, ByRef Language As String) As String
        Dim res As Integer
        Dim MRS As DAO.Recordset = Nothing
        Dim Query As String
        Dim Message As String = ""


        ' Language is inserted as a column name, e.g. "English" gives "SELECT French as
        ' Default,English FROM Message WHERE Domain=59 AND Code=12".
        Query = "SELECT French as Default," & Language
        Query = Query & " FROM Message"
        Query = Query & " WHERE Domain=" & CStr(Domain)
        Query = Query & " AND Code=" & CStr(Code)

        If MMDB.ExecuteQueryWithResult(Query, MRS, res) And res = 1 Then
            If Not IsDBNull(MRS.Fields(Language).Value) Then
                Message = Trim(MRS.Fields(Language).Value)
            Else 'defaults to french
                Message = Trim(MRS.Fields("Default").Value)
            End If
        End If
        MMDB.SafeCloseResult(MRS)

        GetMessage = Message

    End Function

    ''' <summary>
    ''' Adds service Code in GSAFE and links it to the cash-desk types in CDTypes. With a mode other
    ''' than EANSNone, it also links it to each company in GDATA, and with EANSUserDefault to each
    ''' profile or user of those companies.
    ''' </summary>
    Public Sub AddNewServiceCompanyAndUser(ByVal Code As String, ByVal Flag As String, ByVal NumLabel As Short, ByVal CDTypes As GDeclaration.ECashDeskType,
                                           ByVal ToV11OrLater As Boolean, Optional ByVal mode As GDeclaration.EAddNewService = GDeclaration.EAddNewService.EANSNone,
                                           Optional Prerequisite As String = "")


        Dim GMDBSAFE As New GVMDBDAO
        Dim GMDBDATA As New GVMDBDAO
        Dim GMDBMESSAGE As New GVMDBDAO
        Dim res As Integer
        Dim MRS As DAO.Recordset = Nothing
        Dim MRS2 As DAO.Recordset = Nothing
        Dim Query As String
        Dim Label As String
        Dim Company As String
        Dim GConfig As New GConfig
        Dim Language As String = ""

        ' Falls back to "French" when GBasic.ini has no [Database] Language key.
        GConfig.Init(GPath & "\INI\GBasic.ini")
        GConfig.ReadString("Database", "Language", "French", Language, False)

        GMDBMESSAGE.Init(G7Path & "\Message\GMGData.mdb", False)

        If Not GMDBSAFE.Init(GPath & "\DB\GSAFE.MDB", False) Then
            GMDBMESSAGE.Dispose()
            Exit Sub
        End If

        Dim nInDomain As Short = 59

        Label = GetMessage(GMDBMESSAGE, nInDomain, NumLabel, Language)
        Query = "INSERT INTO Service (Code,Flag,Label) VALUES"
        ' Code and Flag are quoted by doubling single quotes; the label goes through VBtoSQL.
        Query = Query & "('" & Replace(Code, "'", "''") & "','" & Replace(Flag, "'", "''") & "'," & GBasic.GBString.VBtoSQL(Label) & ")"
        GMDBSAFE.ExecuteQuery(Query)

        ' CDTypes is a bit set, so several blocks can run, e.g. ECDTCentral Or ECDTCashDesk gives
        ' two calls.
        If CDTypes And GDeclaration.ECashDeskType.ECDTCentral Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.CENTRAL_C, Code, ToV11OrLater)
        End If

        If CDTypes And GDeclaration.ECashDeskType.ECDTAuxCentral Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.AUXCENTRAL_C, Code, ToV11OrLater)
        End If

        If CDTypes And GDeclaration.ECashDeskType.ECDTInterCentral Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.INTERCENTRAL_C, Code, ToV11OrLater)
        End If

        If CDTypes And GDeclaration.ECashDeskType.ECDTAuxInterCentral Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.AUXINTERCENTRAL_C, Code, ToV11OrLater)
        End If

        If CDTypes And GDeclaration.ECashDeskType.ECDTCashDesk Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.CASHDESK_C, Code, ToV11OrLater)
        End If

        If CDTypes And GDeclaration.ECashDeskType.ECDTSlotMachine Then
            GMDBSAFE.AddNewServiceForEachWorkStation(GDeclaration.SLOTMACHINE_C, Code, ToV11OrLater)
        End If

        ' EANSNone stops here after the Service rows, before any company or user link.
        If mode = GDeclaration.EAddNewService.EANSNone Then
            GMDBSAFE.Dispose()
            GMDBMESSAGE.Dispose()
            Exit Sub
        End If

        If Not GMDBDATA.Init(GPath & "\DB\GDATA.MDB", False) Then
            GMDBSAFE.Dispose()
            GMDBMESSAGE.Dispose()
            Exit Sub
        End If

        ' Prerequisite is raw SQL, added here after WHERE and later after AND on the GSAFE query,
        ' so it must be valid against both tables.
        Query = "SELECT DISTINCT Company_Code FROM CompanyService"
        If Prerequisite <> "" Then
            Query = Query & " WHERE " + Prerequisite
        End If
        ' On a failed query all three connections are disposed before leaving.
        If Not GMDBDATA.ExecuteQueryWithResult(Query, MRS, res) Then : GMDBSAFE.Dispose() : GMDBDATA.Dispose() : GMDBMESSAGE.Dispose() : Exit Sub : End If

        While Not MRS.EOF
            Company = Trim(MRS.Fields("Company_Code").Value)
            Query = "INSERT INTO CompanyService (Company_Code,Service_Code) VALUES"
            Query = Query & "('" & Replace(Company, "'", "''") & "', '" & Replace(Code, "'", "''") & "')"
            GMDBDATA.ExecuteQuery(Query)

            ' ToV11OrLater selects the schema: profiles in ProfileService, or users in UserService
            ' keyed by User_ProfilCode.
            If mode = GDeclaration.EAddNewService.EANSUserDefault Then
                If ToV11OrLater Then
                    Query = "SELECT DISTINCT Profile_Code"
                    Query = Query & " FROM ProfileService"
                    Query = Query & " WHERE Profile_CompanyCode = '" + Replace(Company, "'", "''") + "'"
                Else
                    Query = "SELECT DISTINCT User_Code"
                    Query = Query & " FROM UserService"
                    Query = Query & " WHERE User_ProfilCode = '" + Replace(Company, "'", "''") + "'"
                End If

                If Prerequisite <> "" Then
                    Query = Query + " AND " + Prerequisite
                End If

                If GMDBSAFE.ExecuteQueryWithResult(Query, MRS2, res) Then
                    While Not MRS2.EOF
                        If ToV11OrLater Then
                            Query = "INSERT INTO ProfileService (Profile_CompanyCode, Profile_Code, Service_Code) VALUES "
                            ' Each existing profile or user of the company gets one row for the
                            ' new service.
                            Query = Query & "('" & Replace(Company, "'", "''") & "','" & Replace(Trim(MRS2.Fields("Profile_Code").Value), "'", "''") & "','" & Replace(Code, "'", "''") & "')"
                        Else
                            Query = "INSERT INTO UserService (User_Code,Service_Code,User_ProfilCode) VALUES "
                            Query = Query & "('" & Replace(Trim(MRS2.Fields("User_Code").Value), "'", "''") & "','" & Replace(Code, "'", "''") & "','" & Replace(Company, "'", "''") & "')"
                        End If

                        GMDBSAFE.ExecuteQuery(Query)
                        MRS2.MoveNext()
                    End While
                    MRS2.Close()
                End If
            End If

            MRS.MoveNext()
        End While

        MRS.Close()

        GMDBSAFE.Dispose()
        GMDBDATA.Dispose()
        GMDBMESSAGE.Dispose()

    End Sub

    ''' <summary>
    ''' Removes the service in the order GSAFE links, then the GSAFE Service row, then the GDATA
    ''' company links. If GDATA cannot be opened, the GSAFE deletes still stand.
    ''' </summary>
    Public Sub DeleteService(ByVal Code As String, ByVal ToV11OrLater As Boolean)
        Dim GMDBSAFE As New GVMDBDAO
        Dim GMDBDATA As New GVMDBDAO
        Dim Query As String

        If Not GMDBSAFE.Init(GPath & "\DB\GSAFE.MDB", False) Then
            Exit Sub
        End If

        ' ToV11OrLater picks the same link table as in AddNewServiceCompanyAndUser.
        If ToV11OrLater Then
            Query = "DELETE FROM ProfileService WHERE Service_Code='" & Replace(Code, "'", "''") & "'"
        Else
            Query = "DELETE FROM UserService WHERE Service_Code='" & Replace(Code, "'", "''") & "'"
        End If
        GMDBSAFE.ExecuteQuery(Query)

        Query = "DELETE FROM Service WHERE Code='" & Replace(Code, "'", "''") & "'"
        GMDBSAFE.ExecuteQuery(Query)

        If Not GMDBDATA.Init(GPath & "\DB\GDATA.MDB", False) Then
            GMDBSAFE.Dispose()
            Exit Sub
        End If

        Query = "DELETE FROM CompanyService WHERE Service_Code='" & Replace(Code, "'", "''") & "'"
        GMDBDATA.ExecuteQuery(Query)

        GMDBSAFE.Dispose()
        GMDBDATA.Dispose()

    End Sub

    ''' <summary>
    ''' Returns "" when the file or the key is missing.
    ''' </summary>
    Private Function ReadSeasonCode() As String
        Dim res As String = ""
        Dim GConfig As New GConfig
        GConfig.Init(GPath + "\INI\GSeason.ini")
        GConfig.ReadString("Season", "Code", "", res, False)

        ReadSeasonCode = res

    End Function


    ''' <summary>
    ''' Returns the trimmed Code of each row in Company, or an empty array after showing an error
    ''' message.
    ''' </summary>
    Public Function GetAllCompanyCodes() As String()
        Dim GConfig As New GConfig
        Dim mList As New List(Of String)
        Dim DsnName As String = ""

        GConfig.Init(GPath & "\Ini\GData.ini")
        ' The DSN name comes from [Database] GData in GData.ini, with "GData" as default.
        GConfig.ReadString("Database", "GData", "GData", DsnName, False)

        ' Init de la database
        MDBCompany = New GVMDB
        If Not MDBCompany.Init(DsnName) Then
            MsgBox("Erreur FindFirstCompanyCode - MDBCompany.Init : " + Err.Description)
            Return mList.ToArray
        End If

        Dim res As Integer
        Dim MRS As GBasic.GMDBResultSet = Nothing
        Dim Query As String = "SELECT Code FROM Company"
        If Not MDBCompany.ExecuteQueryWithResult(Query, MRS, res) Then
            MsgBox("Erreur FindFirstCompanyCode - Select FROM Company : " + Err.Description)
            MDBCompany.Dispose()
            Return mList.ToArray
        End If

        While Not MRS.EOF
            mList.Add(Trim(MRS.rdoColumns("Code").Value))
            MRS.MoveNext()
        End While

        MRS.Close()
        MDBCompany.Dispose()

        GetAllCompanyCodes = mList.ToArray
    End Function

    ''' <summary>
    ''' Renvoie les bases GAccount de toutes les sociétés
    ''' </summary>
    ''' <remarks>Inclut les bases pour les sociétés virtuelles</remarks>
    Public Function GetGAccountDatabases(Optional ByVal beforeV17 As Boolean = False) As List(Of GVMDB)
        ' Companies without a database are skipped. Each returned GVMDB is open, so the caller
        ' must dispose it, as UpdateVersionGAccountGInvoicing does.
        Dim res As New List(Of GVMDB)

        For Each companyCode As String In GetAllCompanyCodes()
            Dim companyDb As GVMDB = GetGAccountMDB(companyCode, beforeV17)
            If companyDb IsNot Nothing Then res.Add(companyDb)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Renvoie les bases GInvoicing de toutes les sociétés
    ''' </summary>
    ''' <remarks>Inclut les bases pour les sociétés virtuelles</remarks>
    Public Function GetGInvoicingDatabases(Optional ByVal beforeV17 As Boolean = False) As List(Of GVMDB)
        Dim res As New List(Of GVMDB)

        For Each companyCode As String In GetAllCompanyCodes()
            Dim companyDb As GVMDB = GetGInvoicingMDB(companyCode, beforeV17)
            If companyDb IsNot Nothing Then res.Add(companyDb)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Saves a DSN named "GAccount" plus the company code, then opens it. Returns Nothing when the
    ''' Access file is missing or the open fails.
    ''' </summary>
    Public Function GetGAccountMDB(ByVal CompanyCode As String, ByVal beforeV17 As Boolean) As GVMDB
        Dim Server As String = ""
        Dim DriverType As String = ""
        Dim Prefix As String = "GAccount"

        Dim GConfig As New GConfig
        GConfig.Init(GPath + "\Ini\GAccount.ini")
        GConfig.ReadString("Database", "DriverType", "ACCESS", DriverType, False)
        GConfig.ReadString("Database", "Server", "(local)", Server, False)

        ' For example, company "C01" gives the DSN name "GAccountC01".
        Dim Database As String = "GAccount" + CompanyCode

        ' Init de la database
        Select Case DriverType
            ' Access: the DSN points to GPath\DB\<code>\GAccount.mdb, and only when that file
            ' exists.
            Case "ACCESS"
                Dim fileName As String = GPath + "\DB\" + CompanyCode + "\GAccount.mdb"
                ' Only take db when file exists
                If Not IO.File.Exists(fileName) Then
                    Return Nothing
                End If
                Dim msDsn As New GDsn
                msDsn.InitAccess(Database, fileName)
                msDsn.Save(False)
                WriteLog("{0}: {1}", Database, fileName)
            Case "SQL"
                Dim msDsn As New GDsn
                Dim db As String
                ' SQL: the name gets "_" and the season appended for pre-V17 layouts or a
                ' non-current season, e.g. "GAccountC01_W1" for SeasonCode "W1". Otherwise it is
                ' "GAccountC01" on Server.
                If beforeV17 Or GB.IsSeasonCurrent = False Then
                    db = Prefix + CompanyCode + "_" + SeasonCode
                Else
                    db = Prefix + CompanyCode
                End If
                msDsn.InitSQLServer(Database, Server, db)
                msDsn.Save(False)
                WriteLog("{0}: {1} on {2}", Database, db, Server)
        End Select

        ' With any other DriverType no DSN is saved and whatever DSN already has this name is
        ' opened.
        Dim MDBResult As New GVMDB
        If Not MDBResult.Init(Database) Then
            Return Nothing
        End If

        Return MDBResult
    End Function

    ''' <summary>
    ''' Same rules as GetGAccountMDB, using GInvoicing.ini, GInvoicing.mdb and the "GInvoicing"
    ''' prefix.
    ''' </summary>
    Public Function GetGInvoicingMDB(ByVal CompanyCode As String, ByVal beforeV17 As Boolean) As GVMDB
        Dim Server As String = ""
        Dim DriverType As String = ""
        Dim Prefix As String = "GInvoicing"

        Dim GConfig As New GConfig
        GConfig.Init(GPath + "\Ini\GInvoicing.ini")
        GConfig.ReadString("Database", "DriverType", "ACCESS", DriverType, False)
        GConfig.ReadString("Database", "Server", "(local)", Server, False)

        Dim Database As String = "GInvoicing" + CompanyCode

        ' Init de la database
        Select Case DriverType
            Case "ACCESS"
                Dim fileName As String = GPath + "\DB\" + CompanyCode + "\GInvoicing.mdb"
                ' Only take db when file exists
                If Not IO.File.Exists(fileName) Then
                    Return Nothing
                End If
                Dim msDsn As New GDsn
                msDsn.InitAccess(Database, fileName)
                msDsn.Save(False)
                WriteLog("{0}: {1}", Database, fileName)
            Case "SQL"
                Dim msDsn As New GDsn
                Dim db As String
                If beforeV17 Or GB.IsSeasonCurrent = False Then
                    db = Prefix + CompanyCode + "_" + SeasonCode
                Else
                    db = Prefix + CompanyCode
                End If
                msDsn.InitSQLServer(Database, Server, db)
                msDsn.Save(False)
                WriteLog("{0}: {1} on {2}", Database, db, Server)
        End Select

        Dim MDBResult As New GVMDB
        If Not MDBResult.Init(Database) Then
            Return Nothing
        End If

        Return MDBResult
    End Function

    <Flags()>
    Friend Enum UpdGDataMode
        UpdateSystemLabels = 0      ' update systemLables
        UpdateActionPads = 1        ' update actionpads
        All = 1 Or 0           ' update all actions (Systemlabels and Actionpads)
    End Enum

    ''' <summary>
    ''' Marker files are created empty in GPath; errors are ignored.
    ''' </summary>
    Friend Sub UpdateSystemData(Optional ByVal mode As UpdGDataMode = UpdGDataMode.UpdateActionPads)
        Try
            'determine which actions to ignore
            If (mode And UpdGDataMode.UpdateSystemLabels) = 0 Then IO.File.WriteAllText(IO.Path.Combine(GPath, "UpdateSL"), "") ' no updatesystranslation
            ' UpdateAP is written when the ActionPads bit is set in mode; the default and the call
            ' from Main both set it.
            If (mode And UpdGDataMode.UpdateActionPads) = UpdGDataMode.UpdateActionPads Then IO.File.WriteAllText(IO.Path.Combine(GPath, "UpdateAP"), "") ' updateactionpads

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares the three dotted parts numerically. It returns 1 when the installed version is
    ''' newer, -1 when it is older, 0 when equal, and 255 for an empty, leading-dot or malformed
    ''' version.
    ''' </summary>
    Public Function CompareVersion(ByVal ActualVersion As String, ByVal ModelVersion As String) As Integer

        ' A version that starts with "." counts as not installed, e.g. ".1.0".
        If ActualVersion = "" OrElse ActualVersion.IndexOf("."c) = 0 Then
            'Not Installed
            Return 255
        End If

        If ModelVersion = "" OrElse ModelVersion.IndexOf("."c) = 0 Then
            Return 255
        End If

        Dim aParts As String() = ActualVersion.Split("."c)
        If aParts.Length <> 3 Then
            Return 255
        End If
        Dim mParts As String() = ModelVersion.Split("."c)
        If mParts.Length <> 3 Then
            Return 255
        End If
        ' Parts are compared as integers, so "5.10.0" against "5.9.0" gives 1 from the second
        ' part, not by text order.
        If CInt(aParts(0)) > CInt(mParts(0)) Then
            Return 1
        End If
        If CInt(aParts(0)) < CInt(mParts(0)) Then
            Return -1
        End If

        If CInt(aParts(1)) > CInt(mParts(1)) Then
            Return 1
        End If
        If CInt(aParts(1)) < CInt(mParts(1)) Then
            Return -1
        End If

        If CInt(aParts(2)) > CInt(mParts(2)) Then
            Return 1
        End If
        If CInt(aParts(2)) < CInt(mParts(2)) Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Case Insensitive ContainsString
    ''' </summary>
    ''' <remarks>http://stackoverflow.com/questions/444798/case-insensitive-containsstring</remarks>
    Public Function ContainsCaseInsensitive(ByVal source As String, ByVal value As String) As Boolean
        ' Uses current-culture case-insensitive comparison; any match position counts as True.
        Return IIf(source.IndexOf(value, StringComparison.CurrentCultureIgnoreCase) = -1, False, True)
    End Function

    ''' <summary>
    ''' Finds the DSN name stored for a database enum value. The key is the enum's name, read from a
    ''' per-database ini in GPath\Ini or, for local databases, in GLocalPath\LocalIni.
    ''' </summary>
    Public Function GetDSNName(ByVal db As GDeclaration.DatabaseEnum) As String
        Dim section As String
        Dim path As String
        Const dbKey As String = "Database"
        Dim dbName As String = db.ToString()

        Select Case db
            ' Nothing here matches the enum value 0, which is therefore read from the local ini
            ' like GGClientLocal.
            Case Nothing, GDeclaration.DatabaseEnum.GGClientLocal
                section = "LocalDatabase"
                path = GLocalPath + "\LocalIni\" + dbName + ".ini"

            ' GSale is not read from any ini; its DSN name is fixed.
            Case GDeclaration.DatabaseEnum.GSale
                Return "GSale"
            Case Else
                section = dbKey
                path = GPath + "\Ini\" + dbName + ".ini"
        End Select

        Dim dbDsn As String = ""

        Dim config As New GBasic.GConfig
        config.Init(path)

        ' For example, GData reads [Database] GData from GPath\Ini\GData.ini; a missing key gives
        ' "".
        If Not config.ReadString(section, dbName, "", dbDsn, False) Then
            Return String.Empty
        End If

        Return dbDsn
    End Function

    Public Function GetDSN(ByVal db As GDeclaration.DatabaseEnum) As GBasic.GDsn
        Return GBasic.GDsn.GetDSN(GetDSNName(db))
    End Function

    ''' <summary>
    ''' Returns Nothing when no DSN name is configured or the open fails, so callers can skip that
    ''' database.
    ''' </summary>
    Public Function GetVMDB(ByVal db As GDeclaration.DatabaseEnum) As GVMDB
        Dim dbName As String = GetDSNName(db)
        If String.IsNullOrEmpty(dbName) Then Return Nothing
        Dim result As New GVMDB
        If Not result.Init(dbName) Then Return Nothing
        Return result
    End Function

    Private Sub UpdateVersionSharedDB()
        ' Forces a collection and waits for pending finalizers before the shared databases are
        ' opened, so objects left from the conversion steps are finalized first.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' Each SQL-enabled database without a DSN or that fails to open is skipped without a log
        ' entry.
        For Each db As GDeclaration.DatabaseEnum In GDeclaration.SQLEnabledDatabases
            Dim msDSN As GDsn = GetDSN(db)
            If msDSN Is Nothing Then Continue For

            Dim msDB As GVMDB = GetVMDB(db)
            If msDB Is Nothing Then Continue For

            msDB.SetVersionNumber(NewVersion)

            msDB.Dispose()
        Next
    End Sub

    Private Sub UpdateVersionGAccountGInvoicing()
        GC.Collect()
        GC.WaitForPendingFinalizers()

        For Each db As GVMDB In GetGAccountDatabases()
            db.SetVersionNumber(NewVersion)
            db.Dispose()
        Next

        For Each db As GVMDB In GetGInvoicingDatabases()
            db.SetVersionNumber(NewVersion)
            db.Dispose()
        Next
    End Sub

    Public Sub CheckSharedDB()

        For Each db As GDeclaration.DatabaseEnum In GDeclaration.SQLEnabledDatabases
            Dim msDSN As GDsn = GetDSN(db)
            If msDSN Is Nothing Then Continue For

            Dim dbName As String = db.ToString() + ".mdb"
            Dim dbPath As String = System.IO.Path.Combine(GPath, "DB\" + dbName)

            ' For a DSN on SQL Server, a leftover .mdb of the same name in GPath\DB is checked,
            ' and moved away if its version differs from NewVersion.
            If msDSN.Type = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
                ' SQL database
                If System.IO.File.Exists(dbPath) Then
                    Dim cVersion As String = ""
                    Dim Access As New GVMDBDAO
                    Dim bSuccess As Boolean
                    bSuccess = Access.Init(dbPath, False)
                    If bSuccess Then
                        ' cVersion stays "" when the file cannot be opened, which counts as a
                        ' mismatch below.
                        cVersion = Access.GetVersionNumber()
                        Access.Dispose()
                    End If

                    ' Pending finalizers run before the move is attempted.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    If cVersion <> NewVersion Then
                        ' Incorrect version : rename
                        Dim oldPath As String = System.IO.Path.Combine(GPath, "OLDDB")
                        Dim frPath As String = ""
                        Dim idx As Integer = 1
                        ' Takes the first free numbered name, e.g. with GData1.mdb already in
                        ' OLDDB the file becomes GData2.mdb.
                        Do
                            frPath = System.IO.Path.Combine(oldPath, db.ToString + CStr(idx) + ".mdb")
                            If Not System.IO.File.Exists(frPath) Then
                                ' Move
                                Exit Do
                            End If
                            idx += 1

                        Loop While idx <= 9999

                        Try
                            System.IO.Directory.CreateDirectory(oldPath)
                            System.IO.File.Move(dbPath, frPath)
                        Catch ex As Exception
                            WriteLog("Error moving old DB " + db.ToString + " " + ex.ToString)
                        End Try
                    End If
                End If
            ElseIf Not System.IO.File.Exists(dbPath) Then
                ' Access database
                Dim srcPath As String = System.IO.Path.Combine(G7Path, "MODELDB\" + dbName)
                Try
                    ' For a non-SQL DSN, a missing .mdb is restored from G7Path\MODELDB; an
                    ' existing file is never replaced, and a copy error is only logged.
                    System.IO.File.Copy(srcPath, dbPath, True)
                Catch ex As Exception
                    WriteLog("Error copying ModelDB " + db.ToString + " " + ex.ToString)
                End Try
            End If

        Next
    End Sub

End Module
