<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRepair
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdForceUpdate = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboVersions = New System.Windows.Forms.ComboBox()
        Me.chkForceUpdateSQL = New System.Windows.Forms.CheckBox()
        Me.cmdResetDSN = New System.Windows.Forms.Button()
        Me.chkResetDSNSQL = New System.Windows.Forms.CheckBox()
        Me.lstInfo = New System.Windows.Forms.ListView()
        Me.colProperty = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colValue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCheckDatabaseVersion = New System.Windows.Forms.Button()
        Me.cmdCopyToClipboard = New System.Windows.Forms.Button()
        Me.cmdRegedit = New System.Windows.Forms.Button()
        Me.cmdShowODBCPanel = New System.Windows.Forms.Button()
        Me.cmdRefreshSystemLabelsAndActionPads = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(693, 364)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(70, 23)
        Me.cmdClose.TabIndex = 0
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdForceUpdate
        '
        Me.cmdForceUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdForceUpdate.Location = New System.Drawing.Point(10, 277)
        Me.cmdForceUpdate.Name = "cmdForceUpdate"
        Me.cmdForceUpdate.Size = New System.Drawing.Size(101, 23)
        Me.cmdForceUpdate.TabIndex = 2
        Me.cmdForceUpdate.Text = "Force Update"
        Me.cmdForceUpdate.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(117, 282)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(30, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "From"
        '
        'cboVersions
        '
        Me.cboVersions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboVersions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVersions.FormattingEnabled = True
        Me.cboVersions.Location = New System.Drawing.Point(153, 277)
        Me.cboVersions.Name = "cboVersions"
        Me.cboVersions.Size = New System.Drawing.Size(76, 21)
        Me.cboVersions.TabIndex = 4
        '
        'chkForceUpdateSQL
        '
        Me.chkForceUpdateSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkForceUpdateSQL.AutoSize = True
        Me.chkForceUpdateSQL.Checked = True
        Me.chkForceUpdateSQL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkForceUpdateSQL.Location = New System.Drawing.Point(235, 279)
        Me.chkForceUpdateSQL.Name = "chkForceUpdateSQL"
        Me.chkForceUpdateSQL.Size = New System.Drawing.Size(352, 17)
        Me.chkForceUpdateSQL.TabIndex = 5
        Me.chkForceUpdateSQL.Text = "Also apply to GSale,GGClient, GStock, GDTA, GAccount, GInvoicing"
        Me.chkForceUpdateSQL.UseVisualStyleBackColor = True
        '
        'cmdResetDSN
        '
        Me.cmdResetDSN.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdResetDSN.Location = New System.Drawing.Point(10, 306)
        Me.cmdResetDSN.Name = "cmdResetDSN"
        Me.cmdResetDSN.Size = New System.Drawing.Size(219, 23)
        Me.cmdResetDSN.TabIndex = 7
        Me.cmdResetDSN.Text = "Reset DSN"
        Me.cmdResetDSN.UseVisualStyleBackColor = True
        '
        'chkResetDSNSQL
        '
        Me.chkResetDSNSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkResetDSNSQL.AutoSize = True
        Me.chkResetDSNSQL.Location = New System.Drawing.Point(235, 310)
        Me.chkResetDSNSQL.Name = "chkResetDSNSQL"
        Me.chkResetDSNSQL.Size = New System.Drawing.Size(160, 17)
        Me.chkResetDSNSQL.TabIndex = 8
        Me.chkResetDSNSQL.Text = "Reset also SQL Server DSN"
        Me.chkResetDSNSQL.UseVisualStyleBackColor = True
        '
        'lstInfo
        '
        Me.lstInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colProperty, Me.colValue})
        Me.lstInfo.FullRowSelect = True
        Me.lstInfo.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstInfo.Location = New System.Drawing.Point(10, 41)
        Me.lstInfo.MultiSelect = False
        Me.lstInfo.Name = "lstInfo"
        Me.lstInfo.Size = New System.Drawing.Size(751, 230)
        Me.lstInfo.TabIndex = 16
        Me.lstInfo.UseCompatibleStateImageBehavior = False
        Me.lstInfo.View = System.Windows.Forms.View.Details
        '
        'colProperty
        '
        Me.colProperty.Text = "Property"
        Me.colProperty.Width = 320
        '
        'colValue
        '
        Me.colValue.Text = "Value"
        Me.colValue.Width = 350
        '
        'cmdCheckDatabaseVersion
        '
        Me.cmdCheckDatabaseVersion.Location = New System.Drawing.Point(12, 12)
        Me.cmdCheckDatabaseVersion.Name = "cmdCheckDatabaseVersion"
        Me.cmdCheckDatabaseVersion.Size = New System.Drawing.Size(195, 23)
        Me.cmdCheckDatabaseVersion.TabIndex = 17
        Me.cmdCheckDatabaseVersion.Text = "Refresh (Show Database Version)"
        Me.cmdCheckDatabaseVersion.UseVisualStyleBackColor = True
        '
        'cmdCopyToClipboard
        '
        Me.cmdCopyToClipboard.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCopyToClipboard.Location = New System.Drawing.Point(648, 277)
        Me.cmdCopyToClipboard.Name = "cmdCopyToClipboard"
        Me.cmdCopyToClipboard.Size = New System.Drawing.Size(115, 23)
        Me.cmdCopyToClipboard.TabIndex = 18
        Me.cmdCopyToClipboard.Text = "Copy to Clipboard"
        Me.cmdCopyToClipboard.UseVisualStyleBackColor = True
        '
        'cmdRegedit
        '
        Me.cmdRegedit.Location = New System.Drawing.Point(664, 12)
        Me.cmdRegedit.Name = "cmdRegedit"
        Me.cmdRegedit.Size = New System.Drawing.Size(101, 23)
        Me.cmdRegedit.TabIndex = 19
        Me.cmdRegedit.Text = "Launch Regedit"
        Me.cmdRegedit.UseVisualStyleBackColor = True
        '
        'cmdShowODBCPanel
        '
        Me.cmdShowODBCPanel.Location = New System.Drawing.Point(543, 12)
        Me.cmdShowODBCPanel.Name = "cmdShowODBCPanel"
        Me.cmdShowODBCPanel.Size = New System.Drawing.Size(115, 23)
        Me.cmdShowODBCPanel.TabIndex = 20
        Me.cmdShowODBCPanel.Text = "Show ODBC Panel"
        Me.cmdShowODBCPanel.UseVisualStyleBackColor = True
        '
        'cmdRefreshSystemLabelsAndActionPads
        '
        Me.cmdRefreshSystemLabelsAndActionPads.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRefreshSystemLabelsAndActionPads.Location = New System.Drawing.Point(11, 335)
        Me.cmdRefreshSystemLabelsAndActionPads.Name = "cmdRefreshSystemLabelsAndActionPads"
        Me.cmdRefreshSystemLabelsAndActionPads.Size = New System.Drawing.Size(219, 23)
        Me.cmdRefreshSystemLabelsAndActionPads.TabIndex = 21
        Me.cmdRefreshSystemLabelsAndActionPads.Text = "Refresh System Labels && Action pads"
        Me.cmdRefreshSystemLabelsAndActionPads.UseVisualStyleBackColor = True
        '
        'frmRepair
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(775, 399)
        Me.Controls.Add(Me.cmdRefreshSystemLabelsAndActionPads)
        Me.Controls.Add(Me.cmdShowODBCPanel)
        Me.Controls.Add(Me.cmdRegedit)
        Me.Controls.Add(Me.cmdCopyToClipboard)
        Me.Controls.Add(Me.cmdCheckDatabaseVersion)
        Me.Controls.Add(Me.lstInfo)
        Me.Controls.Add(Me.chkResetDSNSQL)
        Me.Controls.Add(Me.cmdResetDSN)
        Me.Controls.Add(Me.chkForceUpdateSQL)
        Me.Controls.Add(Me.cboVersions)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdForceUpdate)
        Me.Controls.Add(Me.cmdClose)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRepair"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Repair "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdForceUpdate As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboVersions As System.Windows.Forms.ComboBox
    Friend WithEvents chkForceUpdateSQL As System.Windows.Forms.CheckBox
    Friend WithEvents cmdResetDSN As System.Windows.Forms.Button
    Friend WithEvents chkResetDSNSQL As System.Windows.Forms.CheckBox
    Public WithEvents lstInfo As System.Windows.Forms.ListView
    Friend WithEvents colProperty As System.Windows.Forms.ColumnHeader
    Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdCheckDatabaseVersion As System.Windows.Forms.Button
    Friend WithEvents cmdCopyToClipboard As System.Windows.Forms.Button
    Friend WithEvents cmdRegedit As System.Windows.Forms.Button
    Friend WithEvents cmdShowODBCPanel As System.Windows.Forms.Button
    Friend WithEvents cmdRefreshSystemLabelsAndActionPads As System.Windows.Forms.Button
End Class
