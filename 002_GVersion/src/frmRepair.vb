' A repair dialog for the versioning tool. It shows version, season, path and DSN details for each
' SQL-enabled database except GGRental, and lets the user re-run conversions from a chosen
' version, reset DSNs, read database versions, copy the details to the clipboard, or open regedit
' and the ODBC panel. LoadInfos is the single routine that rebuilds the list view, and the reset
' and check handlers call it again afterwards. AddPropertyValue and SkipLine write every row, and
' the clipboard handler reads that one- or two-column layout back.
Imports GBasic.GDsn
Imports Microsoft.Win32
Public Class frmRepair

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Me.Close()

    End Sub


    Private Sub cmdForceUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdForceUpdate.Click
        ' The flag is set on MainGVersion before ApplyGVersion runs, so the conversion run sees
        ' the checkbox state.
        MainGVersion.bForceUpdateSQLDatabases = chkForceUpdateSQL.Checked

        Dim sLocalVersion As String

        ' The selected version is the starting point: per the tooltip, conversions after it (not
        ' including it) up to NewVersion are applied.
        sLocalVersion = CType(cboVersions.SelectedItem, GVVersion).Value
        Me.Hide()
        Call MainGVersion.WriteLog("Force GVersion From " & sLocalVersion & " To " & MainGVersion.NewVersion)
        MainGVersion.ApplyGVersion(sLocalVersion, False)
        ' Shell returns without waiting, so Notepad stays open with the log after this form
        ' closes.
        Shell("notepad.exe " & MainGVersion.GetLogFileName)

        Me.Close()
    End Sub

    Private Sub frmRepair_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Only administrators get the regedit shortcut.
        cmdRegedit.Enabled = GBasicCS.Tool.IsUserAdministrator

        ' 6.2.0 is added by hand ahead of the list that GetVersionsForRepair builds from 6.3.0, so
        ' index 0 preselects 6.2.0.
        cboVersions.Items.Add(New GVVersion("6.2.0", Nothing))

        cboVersions.Items.AddRange(GVVersion.GetVersionsForRepair("6.3.0", NewVersion).ToArray)
        cboVersions.SelectedIndex = 0

        ToolTip1.SetToolTip(cmdForceUpdate, "Will apply the conversions from (not including) the selected version")
        ToolTip1.SetToolTip(cmdResetDSN, "Will reset all DSNs to {GPATH}\DB\xxxx.mdb (Access database) - Will not affect GAccount and GInvoicing databases" & vbCrLf & _
                            "Tick the checkbox if you also want to reset (to Access) the following SQL databases: GGClient, GSale, GStock")
        ToolTip1.SetToolTip(cmdCheckDatabaseVersion, "Will display database version below (may take some time if some SQL databases are not online)")
        ToolTip1.InitialDelay = 0
        ' AutoPopDelay is in milliseconds, so the long DSN tooltip stays up for 20 seconds.
        ToolTip1.AutoPopDelay = 20000

        ' False means no database is opened on load; versions are only read through the Check
        ' Database Version button.
        LoadInfos(False)

    End Sub
    ''' <summary>
    ''' Reads one value from LocalIni\GGClient.ini under the local path; sValue starts empty and ""
    ''' is passed as the default.
    ''' </summary>
    Private Function ReadGGClientIni(section As String, key As String) As String

        Dim sValue As String = ""
        Dim sIniPath As String
        sIniPath = GLocalPath & "\LocalIni\GGClient.ini"

        Dim config As New GBasic.GConfig
        config.Init(sIniPath)
        config.ReadString(section, key, "", sValue, False)
        Return sValue

    End Function
    ''' <summary>
    ''' Each database row ends up as one of: DSN not found, missing Access file, or a description
    ''' (server and database, or the mdb path) that gets a version or an access error appended when
    ''' readVersion is True.
    ''' </summary>
    Private Sub LoadInfos(readVersion As Boolean)

        Dim sDatabaseVersion As String = ""
        Call MainGVersion.ReadVersion(GPath & "\INI", sDatabaseVersion)

        lstInfo.Items.Clear()
        AddPropertyValue("Installed Version", GBasicCS.GG7.GetAppInstallVersion)
        AddPropertyValue("Current Version (GBasic.ini)", sDatabaseVersion)
        AddPropertyValue("Season", GB.ActiveSeasonCode & " - " & GB.ActiveSeasonLabel)
        SkipLine()
        AddPropertyValue("G7Path", GBasicCS.GG7.GetG7Path)
        AddPropertyValue("GPath", GB.GPath)
        AddPropertyValue("GSharedPath", GBasicCS.GG7.GetGSharedPath)
        SkipLine()
        For Each iDB As GDeclaration.DatabaseEnum In GDeclaration.SQLEnabledDatabases

            If iDB = GDeclaration.DatabaseEnum.GGRental Then
                Continue For
            End If

            Dim sDsn As String
            If iDB = GDeclaration.DatabaseEnum.GGClient Then
                'Special case: For GGClient, dsn depends on local .ini file
                sDsn = ReadGGClientIni("Database", "GGClient")
            Else
                sDsn = MainGVersion.GetDSNName(iDB)
            End If
            Dim dsn As GBasic.GDsn = GBasic.GDsn.GetDSN(sDsn)

            If dsn Is Nothing Then
                AddPropertyValue(iDB.ToString, "DSN <" & sDsn & "> not found")
                Continue For
            End If

            Dim sAccessName As String = iDB.ToString & ".mdb"

            Dim sDescr As String
            If dsn.Type = GBasic.GDeclaration.EDBDriverType.EDBSQLServer Then
                sDescr = dsn.SQLServer & " (" & dsn.SQLDatabase & ")"
            Else
                Dim sMDBFileName As String = dsn.AccessDBQ
                ' For Access DSNs a missing file is reported and the row ends there, so no
                ' connection is attempted.
                If System.IO.File.Exists(sMDBFileName) = False Then
                    AddPropertyValue(iDB.ToString, "File missing: " & sMDBFileName)
                    Continue For
                End If
                sDescr = sMDBFileName
            End If
            If readVersion Then
                Dim DB As New GVMDB
                ' On failure the DSN name, and for Jet also the DBQ and system database paths, are
                ' appended to help diagnose the connection.
                If DB.InitDontChangePassword(dsn.Name) Then
                    Dim sDBVersion As String = ""
                    If DB.GetVersionNumber(sDBVersion) Then
                        sDescr &= " - " & sDBVersion
                    Else
                        sDescr &= " - Cannot read version (see GVersion log file)"
                    End If
                    ' Dispose is only reached when initialisation succeeded.
                    DB.Dispose()
                Else

                    sDescr &= " - Database is not accessible (see GVersion log file)"
                    sDescr &= " - DSN=<" & sDsn & ">"
                    If dsn.Type = GBasic.GDeclaration.EDBDriverType.EDBJet Then
                        sDescr &= " DBQ=<" & dsn.AccessDBQ & "> SystemDB=<" & dsn.AccessSystemDB & ">"
                    End If
                End If
            End If

            AddPropertyValue(iDB.ToString, sDescr)
        Next

        ' Columns are sized once, after all rows exist.
        lstInfo.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

    End Sub

    Private Sub AddPropertyValue(ByVal prop As String, ByVal value As String)
        Dim lvi As ListViewItem
        lvi = lstInfo.Items.Add(prop)
        ' An empty value leaves the row with a single subitem, which is how SkipLine makes a blank
        ' separator and why the clipboard code checks Count = 2.
        If String.IsNullOrEmpty(value) = False Then
            lvi.SubItems.Add(value)
        End If
    End Sub


    Private Sub SkipLine()
        AddPropertyValue("", "")
    End Sub


    Private Sub cmdResetDSN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResetDSN.Click
        Me.Cursor = Cursors.WaitCursor
        ' The argument is the negation of the checkbox; the tooltip says ticking it also resets
        ' GGClient, GSale and GStock to Access.
        MainGVersion.AddAllDsn((chkResetDSNSQL.Checked = False))
        MainGVersion.ResetGGClient((chkResetDSNSQL.Checked = False))
        MainGVersion.CheckSharedDB()
        Call MainGVersion.WriteLog("ResetDSN done")
        LoadInfos(False)
        Me.Cursor = Cursors.Default
        MsgBox("Reset DSN done")
    End Sub

    Private Sub cmdCheckDatabaseVersion_Click(sender As System.Object, e As System.EventArgs) Handles cmdCheckDatabaseVersion.Click
        Me.Cursor = Cursors.WaitCursor
        ' InitRegistry runs before LoadInfos(True), which is the only path that opens the
        ' databases.
        InitRegistry()
        LoadInfos(True)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdCopyToClipboard_Click(sender As System.Object, e As System.EventArgs) Handles cmdCopyToClipboard.Click
        Dim sb As New System.Text.StringBuilder
        For Each lvi As ListViewItem In lstInfo.Items
            ' Labels are padded to 30 characters, e.g. "GPath" plus 25 spaces, then " : " and the
            ' value.
            sb.Append(lvi.Text.PadRight(30))
            If lvi.SubItems IsNot Nothing AndAlso lvi.SubItems.Count = 2 Then
                Dim value As String = lvi.SubItems(1).Text
                If value <> "" Then
                    sb.Append(" : " & value)
                End If
            End If
            sb.AppendLine()
        Next
        Try
            Dim dataObj As New DataObject
            dataObj.SetData(DataFormats.Text, sb.ToString())
            ' Passing True keeps the text on the clipboard after the program exits; any clipboard
            ' exception is ignored.
            Clipboard.SetDataObject(dataObj, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdRegedit_Click(sender As System.Object, e As System.EventArgs) Handles cmdRegedit.Click
        Dim sPosteDeTravailKeyName As String = "Poste de travail"
        Dim rk_clsid As RegistryKey
        ' The default value of this CLSID key is used as the name of regedit's root node; the
        ' literal above is the fallback when the key is absent.
        rk_clsid = Registry.ClassesRoot.OpenSubKey("CLSID\{20D04FE0-3AEA-1069-A2D8-08002B30309D}")
        If rk_clsid IsNot Nothing Then
            sPosteDeTravailKeyName = CType(rk_clsid.GetValue(""), String)
            rk_clsid.Close()
        End If

        Dim RegeditKey As RegistryKey
        RegeditKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit", True)
        If RegeditKey IsNot Nothing Then
            ' Writing LastKey makes regedit open directly at this path under HKEY_USERS\.DEFAULT.
            RegeditKey.SetValue("LastKey", sPosteDeTravailKeyName & "\HKEY_USERS\.DEFAULT\Software\IXNOREL\General")
            RegeditKey.Close()
        End If
        Shell("regedit", AppWinStyle.NormalFocus)
    End Sub

    Private Sub cmdShowODBCPanel_Click(sender As System.Object, e As System.EventArgs) Handles cmdShowODBCPanel.Click
        ' Opens the ODBC data source administrator through the Control Panel applet loader.
        Shell("rundll32.exe shell32.dll,Control_RunDLL odbccp32.cpl", AppWinStyle.NormalFocus)
    End Sub

    Private Sub cmdRefreshSystemLabelsAndActionPads_Click(sender As System.Object, e As System.EventArgs) Handles cmdRefreshSystemLabelsAndActionPads.Click
        ' Only the UpdateActionPads mode is requested here.
        MainGVersion.UpdateSystemData(GVersion.MainGVersion.UpdGDataMode.UpdateActionPads)
        MsgBox("Refresh System Labels & Action pads  done")
    End Sub
End Class
