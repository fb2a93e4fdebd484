''' <summary>
''' Drives the main window through global hot keys sent with xdotool, then checks the endpoint
''' state, the tray balloon and the settings text that each key produces. Each test starts the form,
''' sometimes with initial settings text, then assigns or presses keys. It waits through Pump for
''' the endpoint to change, because a key press reaches the window only after the dialog or xdotool
''' call returns. Starting a second form with keepFiles is how the tests check that keys are saved
''' and registered again at start.
''' </summary>
Public Class HotKeyTests
    Inherits WindowTest
    ''' <summary>
    ''' This is the settings line that the settings text holds once Ctrl+Alt+L is assigned to
    ''' listening, as the first test asserts. Passing it to StartForm gives a form that already has
    ''' that key.
    ''' </summary>
    Private Const CtrlAltL As String = "hotkey.listen=3,76"

    <Fact>
    Public Sub AssignedHotKeyIsRegisteredSavedAndRegisteredAgainAtStart()
        Dim form = StartForm()
        AssignKeys(Of SettingsForm)(form.mnuHotKeySettings, "0", "ctrl+alt+l")
        Assert.Contains(CtrlAltL, SettingsText())
        Xdotool("key ctrl+alt+l")
        Assert.True(Pump(3000, Function() Equals(ListenProp(Mic, 1), True)))
        Assert.True(form.chkListen.Checked)
        Assert.Equal("[マイク (USB Audio Device)] ON（出力先：既定）", form.notifyIcon1.BalloonTipText)

        form.Close()
        ' keepFiles reuses the saved settings. The next press can only work if the key was
        ' registered again at start, and it flips listening back to off.
        StartForm(keepFiles:=True)
        Xdotool("key ctrl+alt+l")
        Assert.True(Pump(3000, Function() Equals(ListenProp(Mic, 1), False)))
    End Sub

    <Fact>
    Public Sub DuplicateKeysAreRefusedAndTheOldOnesStay()
        Dim form = StartForm(CtrlAltL)
        Dim box = OnMessageBox()
        ' The same key goes to rows 0 and 1, so the whole assignment must be refused. The earlier
        ' Ctrl+Alt+L must stay as the only saved line and keep working.
        AssignKeys(Of SettingsForm)(form.mnuHotKeySettings, "0", "ctrl+alt+k", "1", "ctrl+alt+k")
        Assert.EndsWith("このデバイスで聴く / 既定の録音デバイスをミュート", box.ToString())
        Assert.Equal(CtrlAltL, SettingsText())
        Xdotool("key ctrl+alt+l")
        Assert.True(Pump(3000, Function() Equals(ListenProp(Mic, 1), True)))
    End Sub

    <Fact>
    Public Sub KeyWithoutModifierIsRefusedInTheDialog()
        Dim form = StartForm()
        ' AssignKeys returns the messages the dialog showed. A plain letter yields exactly one,
        ' and listening stays saved without a key.
        Assert.Equal({"修飾キーが必要です"}, AssignKeys(Of SettingsForm)(form.mnuHotKeySettings, "0", "l"))
        Assert.Contains("hotkey.listen=0,0", SettingsText())
    End Sub

    <Fact>
    Public Sub ListenHotKeyWithoutRecordingDeviceSaysSo()
        StartForm().Close()
        ' Only playback endpoints are kept, so on the next start the listen key finds no recording
        ' device to act on.
        EndpointsFile.Save(EndpointsFile.Load().Where(Function(e) e.Flow = DataFlow.Render).ToList())
        Dim form = StartForm(CtrlAltL, keepFiles:=True)
        Xdotool("key ctrl+alt+l")
        Assert.True(Pump(3000, Function() form.notifyIcon1.BalloonTipText = "録音デバイスが選択されていません。"))
    End Sub

    <Fact>
    Public Sub MuteHotKeysFlipTheDefaultDevices()
        Dim form = StartForm("hotkey.mute_rec=3,77" & vbLf & "hotkey.mute_play=3,80")
        Xdotool("key ctrl+alt+m")
        Assert.True(Pump(3000, Function() Endpoint(Mic).Mute))
        Assert.Equal("[マイク (USB Audio Device)] 既定の録音デバイス: ミュート ON", form.notifyIcon1.BalloonTipText)
        Xdotool("key ctrl+alt+p")
        Assert.True(Pump(3000, Function() Endpoint(Speakers).Mute))
        Assert.Equal("[スピーカー (Realtek Audio)] 既定の再生デバイス: ミュート ON", form.notifyIcon1.BalloonTipText)
    End Sub

    <Fact>
    Public Sub ShowHotKeyBringsTheWindowBack()
        Dim form = StartForm("hotkey.show_form=3,83")
        form.WindowState = FormWindowState.Minimized
        Assert.True(Pump(2000, Function() Not form.Visible))
        Xdotool("key ctrl+alt+s")
        Assert.True(Pump(3000, Function() form.Visible AndAlso form.WindowState = FormWindowState.Normal))
    End Sub
End Class
