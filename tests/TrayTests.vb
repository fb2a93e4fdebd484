''' <summary>
''' Tests the tray side of the main window: hiding on minimize, the tray menu items, balloon notices
''' and the cleanup done on close. The tests check results through the endpoint's listen properties
''' and the tray icon's texts, not just the form controls.
''' </summary>
Public Class TrayTests
    Inherits WindowTest

    <Fact>
    Public Sub MinimizeHidesToTrayAndShowBringsBack()
        Dim form = StartForm()
        form.WindowState = FormWindowState.Minimized
        Assert.True(Pump(2000, Function() Not form.Visible))
        form.miTrayShow.PerformClick()
        Assert.True(Pump(3000, Function() form.Visible AndAlso form.WindowState = FormWindowState.Normal))
    End Sub

    <Fact>
    Public Sub TrayListenItemTogglesAndTheIconTextIsCut()
        StartForm().Close()
        ' An 80-character device name makes the icon text too long, so only its first 63
        ' characters may show.
        EndpointsFile.Update(Mic, Sub(e) e.Name = New String("x"c, 80))
        Dim form = StartForm(keepFiles:=True)
        form.miTrayToggle.PerformClick()
        Assert.Equal(True, ListenProp(Mic, 1))
        Assert.Equal("聴くをOFFにする", form.miTrayToggle.Text)
        Assert.Equal(("ToggleMicListen - " & New String("x"c, 80)).Substring(0, 63), form.notifyIcon1.Text)
        form.miTrayToggle.PerformClick()
        Assert.Equal(False, ListenProp(Mic, 1))
        Assert.Equal("聴くをONにする", form.miTrayToggle.Text)
    End Sub

    <Fact>
    Public Sub NoticesFollowTheirSwitches()
        ' The notice switch for the listen key is off, so the key must change the device but leave
        ' the balloon empty.
        Dim form = StartForm("hotkey.listen=3,76" & vbLf & "notify.hotkey_listen=False")
        Xdotool("key ctrl+alt+l")
        Assert.True(Pump(3000, Function() Equals(ListenProp(Mic, 1), True)))
        Assert.Equal("", form.notifyIcon1.BalloonTipText)
        OnDialog(Of AppSettingsForm)(Sub(d) Click(d, "OK"))
        form.mnuGeneralSettings.PerformClick()
        Assert.Equal("設定を保存しました。", form.notifyIcon1.BalloonTipText)
    End Sub

    <Fact>
    Public Sub ClosingReleasesHotKeysRemovesTheIconAndSaves()
        Dim form = StartForm("hotkey.listen=3,76")
        ' Deleting the settings file before closing proves that Close writes it again.
        File.Delete(Path.Combine(SettingsFolder, "settings.ini"))
        form.Close()
        Assert.False(form.notifyIcon1.Visible)
        Assert.Contains("hotkey.listen=3,76", SettingsText())
        Xdotool("key ctrl+alt+l")
        ' Close must unregister the key, so after a short wait the press leaves listening off.
        Pump(500)
        Assert.Equal(False, ListenProp(Mic, 1))
    End Sub
End Class
