<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.menuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGeneralSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHotKeySettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProfiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProfileShortcuts = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProfilesSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.lblIn = New System.Windows.Forms.Label()
        Me.lst = New System.Windows.Forms.ListBox()
        Me.lblOut = New System.Windows.Forms.Label()
        Me.lstOut = New System.Windows.Forms.ListBox()
        Me.chkListen = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.notifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cmsTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miTrayToggle = New System.Windows.Forms.ToolStripMenuItem()
        Me.miTrayShow = New System.Windows.Forms.ToolStripMenuItem()
        Me.miTraySeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.miTrayExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuStrip1.SuspendLayout()
        Me.cmsTray.SuspendLayout()
        Me.SuspendLayout()
        '
        'menuStrip1
        '
        Me.menuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettings, Me.mnuProfiles})
        Me.menuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.menuStrip1.Name = "menuStrip1"
        Me.menuStrip1.Size = New System.Drawing.Size(560, 24)
        '
        'mnuSettings
        '
        Me.mnuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGeneralSettings, Me.mnuHotKeySettings, Me.mnuSettingsSeparator, Me.mnuExit})
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Text = T("menu.settings", "設定")
        Me.mnuGeneralSettings.Name = "mnuGeneralSettings"
        Me.mnuGeneralSettings.Text = T("menu.general_settings", "全般設定...")
        Me.mnuHotKeySettings.Name = "mnuHotKeySettings"
        Me.mnuHotKeySettings.Text = T("menu.hotkey_settings", "ホットキー設定...")
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Text = T("menu.exit", "終了")
        '
        'mnuProfiles
        '
        Me.mnuProfiles.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSaveProfile, Me.mnuProfileShortcuts, Me.mnuProfilesSeparator})
        Me.mnuProfiles.Name = "mnuProfiles"
        Me.mnuProfiles.Text = T("menu.profiles", "プロファイル")
        Me.mnuSaveProfile.Name = "mnuSaveProfile"
        Me.mnuSaveProfile.Text = T("menu.save_profile", "現在の設定をプロファイルとして保存...")
        Me.mnuProfileShortcuts.Name = "mnuProfileShortcuts"
        Me.mnuProfileShortcuts.Text = T("menu.profile_shortcuts", "プロファイルショートカット...")
        '
        'lblIn
        '
        Me.lblIn.AutoSize = True
        Me.lblIn.Location = New System.Drawing.Point(12, 32)
        Me.lblIn.Name = "lblIn"
        Me.lblIn.Text = T("label.recording_devices", "録音デバイス")
        '
        'lst
        '
        Me.lst.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.lst.IntegralHeight = False
        Me.lst.Location = New System.Drawing.Point(12, 52)
        Me.lst.Name = "lst"
        Me.lst.Size = New System.Drawing.Size(260, 240)
        Me.lst.TabIndex = 0
        '
        'lblOut
        '
        Me.lblOut.AutoSize = True
        Me.lblOut.Location = New System.Drawing.Point(288, 32)
        Me.lblOut.Name = "lblOut"
        Me.lblOut.Text = T("label.playback_devices", "再生デバイス（聴く出力先）")
        '
        'lstOut
        '
        Me.lstOut.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstOut.IntegralHeight = False
        Me.lstOut.Location = New System.Drawing.Point(288, 52)
        Me.lstOut.Name = "lstOut"
        Me.lstOut.Size = New System.Drawing.Size(260, 240)
        Me.lstOut.TabIndex = 1
        '
        'chkListen
        '
        Me.chkListen.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.chkListen.AutoSize = True
        Me.chkListen.Location = New System.Drawing.Point(12, 302)
        Me.chkListen.Name = "chkListen"
        Me.chkListen.TabIndex = 2
        Me.chkListen.Text = T("label.listen", "このデバイスを聴く")
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(12, 332)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(536, 40)
        '
        'notifyIcon1
        '
        Me.notifyIcon1.ContextMenuStrip = Me.cmsTray
        Me.notifyIcon1.Text = "ToggleMicListen"
        '
        'cmsTray
        '
        Me.cmsTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miTrayToggle, Me.miTrayShow, Me.miTraySeparator, Me.miTrayExit})
        Me.cmsTray.Name = "cmsTray"
        Me.miTrayToggle.Name = "miTrayToggle"
        Me.miTrayShow.Name = "miTrayShow"
        Me.miTrayShow.Text = T("tray.show", "表示")
        Me.miTrayExit.Name = "miTrayExit"
        Me.miTrayExit.Text = T("menu.exit", "終了")
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 380)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.chkListen)
        Me.Controls.Add(Me.lstOut)
        Me.Controls.Add(Me.lblOut)
        Me.Controls.Add(Me.lst)
        Me.Controls.Add(Me.lblIn)
        Me.Controls.Add(Me.menuStrip1)
        Me.MainMenuStrip = Me.menuStrip1
        Me.Name = "Form1"
        Me.Text = "ToggleMicListen"
        Me.menuStrip1.ResumeLayout(False)
        Me.menuStrip1.PerformLayout()
        Me.cmsTray.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents menuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGeneralSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHotKeySettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettingsSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProfiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProfileShortcuts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProfilesSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblIn As System.Windows.Forms.Label
    Friend WithEvents lst As System.Windows.Forms.ListBox
    Friend WithEvents lblOut As System.Windows.Forms.Label
    Friend WithEvents lstOut As System.Windows.Forms.ListBox
    Friend WithEvents chkListen As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents notifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents cmsTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents miTrayToggle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miTrayShow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents miTraySeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents miTrayExit As System.Windows.Forms.ToolStripMenuItem
End Class
