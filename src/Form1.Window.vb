Imports NAudio.CoreAudioApi

Partial Public Class Form1

    ' Set in the constructor when the program starts in the tray; the first show is then skipped.
    Private startHidden As Boolean = False
    ''' <summary>
    ''' Set while ShowFromTray runs so the Resize handler does not hide the form it is restoring.
    ''' </summary>
    Private restoringFromTray As Boolean = False

    Public Sub New()
        ' Settings are loaded before anything else, so the device reload, profile menu and hotkey
        ' registration below see the saved language and keys.
        LoadSettings()
        InitializeComponent()
        InitDeviceContextMenus()
        AddHandler lst.MouseDown, AddressOf lst_MouseDown
        AddHandler lstOut.MouseDown, AddressOf lstOut_MouseDown
        AddHandler mnuGeneralSettings.Click, AddressOf OnOpenGeneralSettings
        notifyIcon1.Icon = Me.Icon
        notifyIcon1.Visible = True

        Try
            ' If creation throws, enumr stays Nothing and SafeReloadDevices reports the failure in
            ' the status label with the reason given to it.
            enumr = New MMDeviceEnumerator()
        Catch
            enumr = Nothing
        End Try
        SafeReloadDevices(T("status.devices_unavailable", "デバイスを取得できません"))
        RefreshProfilesMenu()
        ApplyLoadedHotKeys()
        ' Read last and used once by SetVisibleCore on the first show.
        startHidden = ShouldStartMinimizedOnLaunch()
    End Sub

    Protected Overrides Sub SetVisibleCore(value As Boolean)
        If startHidden Then
            ' Started in the tray: the window gets its handle but stays hidden.
            startHidden = False
            value = False
            ' The form still gets a handle, although it is not shown.
            If Not IsHandleCreated Then CreateHandle()
        End If
        MyBase.SetVisibleCore(value)
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimizing hides the form to the tray, except while closing or while ShowFromTray is
        ' restoring it.
        If Me.WindowState = FormWindowState.Minimized AndAlso Not isClosingApp AndAlso Not restoringFromTray Then Me.Hide()
    End Sub

    Private Sub ShowFromTray()
        ' The window may come back minimized (Mono's does); Resize must not hide it again.
        restoringFromTray = True
        Try
            Me.Show()
            If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
        Finally
            restoringFromTray = False
        End Try
        ' Brings the shown form to the front after it has been restored.
        Me.Activate()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Set first so the Resize handler does nothing during shutdown; the hotkeys are
        ' unregistered before their host window is released, and settings are saved last.
        isClosingApp = True
        UnregisterAllHotKeys()
        ReleaseHotKeyHost()
        notifyIcon1.Visible = False
        SaveSettingsImmediate()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click, miTrayExit.Click
        Me.Close()
    End Sub

    Private Sub miTrayShow_Click(sender As Object, e As EventArgs) Handles miTrayShow.Click, notifyIcon1.DoubleClick
        ShowFromTray()
    End Sub

    Private Sub miTrayToggle_Click(sender As Object, e As EventArgs) Handles miTrayToggle.Click
        ' Changing Checked runs chkListen_CheckedChanged, which writes the setting; with no device
        ' selected the checkbox is disabled and nothing happens.
        If chkListen.Enabled Then chkListen.Checked = Not chkListen.Checked
    End Sub

    Private Sub ShowTrayTip(title As String, text As String)
        notifyIcon1.BalloonTipTitle = title
        notifyIcon1.BalloonTipText = text
        ' The balloon is asked to stay for 3000 milliseconds.
        notifyIcon1.ShowBalloonTip(3000)
    End Sub

    Private Sub UpdateTrayText()
        Dim text = "ToggleMicListen"
        If Not String.IsNullOrEmpty(currentId) Then
            text &= " - " & CurrentDeviceName() & ": " & If(chkListen.Checked, "ON", "OFF")
        End If
        ' The tray icon's text holds 63 characters at most.
        notifyIcon1.Text = If(text.Length > 63, text.Substring(0, 63), text)
    End Sub

    Private Sub UpdateToggleMenuText(isOn As Boolean)
        ' The item says what a click will do.
        miTrayToggle.Text = If(isOn, T("tray.listen_off", "聴くをOFFにする"), T("tray.listen_on", "聴くをONにする"))
    End Sub

    Private Sub mnuHotKeySettings_Click(sender As Object, e As EventArgs) Handles mnuHotKeySettings.Click
        Using dlg As New SettingsForm(hkListenSetting, hkMuteRecSetting, hkMutePlaySetting, hkShowFormSetting, uiLang)
            Dim result As DialogResult = If(Me.Visible, dlg.ShowDialog(Me), dlg.ShowDialog())
            If result <> DialogResult.OK Then Exit Sub

            ' Kept in the same order as the four fields, so a failed check can restore each one.
            Dim oldKeys = {hkListenSetting, hkMuteRecSetting, hkMutePlaySetting, hkShowFormSetting}
            hkListenSetting = dlg.HotKeyListen
            hkMuteRecSetting = dlg.HotKeyMuteRec
            hkMutePlaySetting = dlg.HotKeyMutePlay
            hkShowFormSetting = dlg.HotKeyShowForm
            If Not ValidateHotKeysDistinct(True) Then
                ' The old keys stay registered and saved.
                hkListenSetting = oldKeys(0)
                hkMuteRecSetting = oldKeys(1)
                hkMutePlaySetting = oldKeys(2)
                hkShowFormSetting = oldKeys(3)
                Exit Sub
            End If
            ' Only keys that passed the check are registered and saved.
            RegisterAllHotKeys(True)
            SaveSettingsImmediate()
        End Using
    End Sub
End Class
