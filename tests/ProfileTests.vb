''' <summary>
''' Covers saving, applying and key binding for listening profiles. Profiles are tab-separated text
''' files in the settings folder's Profiles subfolder, and each one shows up as an item in the
''' profiles menu. SaveListeningProfile puts the form into a known listening state, saves it and
''' then resets the controls, so that applying the profile later has something to change back. The
''' shortcut tests assign keys through ProfileShortcutForm and check the profile_hotkey lines, which
''' are keyed by the profile's file name.
''' </summary>
Public Class ProfileTests
    Inherits WindowTest

    ''' <summary>
    ''' Listens to the microphone through the headphones and saves that as a profile.
    ''' </summary>
    Private Shared Function SaveListeningProfile(form As Form1, name As String) As String
        ' Index 2 of the output list is Headphones, because StartTests shows the list as blank,
        ' Speakers, Headphones in that order.
        form.lstOut.SelectedIndex = 2
        form.chkListen.Checked = True
        ' The handler is set up before the menu click, so it can type the name and confirm as the
        ' save dialog opens.
        OnDialog(Of Form)(Sub(d)
                              Find(Of TextBox)(d).Text = name
                              Click(d, "OK")
                          End Sub)
        form.mnuSaveProfile.PerformClick()
        ' Resetting the controls lets the applying test see the profile restore listening and
        ' output index 2.
        form.chkListen.Checked = False
        form.lstOut.SelectedIndex = 0
        Return Path.Combine(SettingsFolder, "Profiles", name & ".txt")
    End Function

    Private Shared Function MenuItem(form As Form1, name As String) As ToolStripItem
        Return form.mnuProfiles.DropDownItems.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.Text = name)
    End Function

    <Fact>
    Public Sub SaveWritesEveryRecordingDeviceAndListsTheProfile()
        Dim form = StartForm()
        Dim file = SaveListeningProfile(form, "work")
        ' There is one line per recording device: id, listen flag and output id. LineIn was not
        ' listened to, so its output field is empty.
        Assert.Equal({Mic & vbTab & "True" & vbTab & Headphones, LineIn & vbTab & "False" & vbTab}, IO.File.ReadAllLines(file))
        Assert.NotNull(MenuItem(form, "work"))
    End Sub

    <Fact>
    Public Sub ApplyWritesTheSavedSettingsBackAndSkipsMissingDevices()
        Dim form = StartForm()
        ' This adds a line for a device id that does not exist, and applying must skip it without
        ' failing.
        IO.File.AppendAllText(SaveListeningProfile(form, "work"), "{gone}" & vbTab & "True" & vbTab & vbCrLf)
        MenuItem(form, "work").PerformClick()
        ' Index 1 of the listen properties holds the on/off flag and index 0 holds the output
        ' device id.
        Assert.Equal(True, ListenProp(Mic, 1))
        Assert.Equal(Headphones, ListenProp(Mic, 0))
        Assert.True(form.chkListen.Checked)
        Assert.Equal(2, form.lstOut.SelectedIndex)
        Assert.Equal("プロファイルを適用しました: work", form.notifyIcon1.BalloonTipText)
    End Sub

    <Fact>
    Public Sub ShortcutAppliesTheProfile()
        Dim form = StartForm()
        SaveListeningProfile(form, "work")
        AssignKeys(Of ProfileShortcutForm)(form.mnuProfileShortcuts, "0", "ctrl+alt+1")
        Assert.Contains("profile_hotkey.work.txt=3,49", SettingsText())
        Xdotool("key ctrl+alt+1")
        Assert.True(Pump(3000, Function() Equals(ListenProp(Mic, 1), True)))
    End Sub

    <Fact>
    Public Sub ClearingTheListSelectionKeepsTheProfileBeingEdited()
        Dim form = StartForm()
        SaveListeningProfile(form, "work")
        ' -1 clears the list selection before the key is typed, yet the key must still land on the
        ' profile that was selected.
        AssignKeys(Of ProfileShortcutForm)(form.mnuProfileShortcuts, "-1", "ctrl+alt+1")
        Assert.Contains("profile_hotkey.work.txt=3,49", SettingsText())
    End Sub

    <Fact>
    Public Sub KeysHeldElsewhereAreRefused()
        Dim form = StartForm("hotkey.listen=3,76" & vbLf & "profile_hotkey.b.txt=3,50")
        SaveListeningProfile(form, "a")
        SaveListeningProfile(form, "b")
        ' Both rows get Ctrl+Alt+1, so the second message must name a, which already holds it.
        Dim messages = AssignKeys(Of ProfileShortcutForm)(form.mnuProfileShortcuts, "0", "ctrl+alt+1", "1", "ctrl+alt+1")
        Assert.Equal("既に「a」に割り当て済みです", messages(1))

        ' A registered key never reaches the dialog, so b is given the action's key as the dialog holds it.
        Dim box = OnMessageBox()
        OnDialog(Of ProfileShortcutForm)(Sub(d)
                                             d.ProfileItems(1).HotKey = New Form1.HotKeySpec(3, 76)
                                             Click(d, "OK")
                                         End Sub)
        form.mnuProfileShortcuts.PerformClick()
        ' The clash with the listen key is refused with a message naming b and the action, and
        ' both earlier profile keys remain saved unchanged.
        Assert.Equal("b: Ctrl + Alt + L は「このデバイスで聴く」に割り当て済みです。", box.ToString())
        Assert.Contains("profile_hotkey.a.txt=3,49", SettingsText())
        Assert.Contains("profile_hotkey.b.txt=3,50", SettingsText())
    End Sub

    <Fact>
    Public Sub ShortcutOfADeletedProfileSaysItIsMissing()
        Dim form = StartForm()
        Dim file = SaveListeningProfile(form, "work")
        AssignKeys(Of ProfileShortcutForm)(form.mnuProfileShortcuts, "0", "ctrl+alt+1")
        IO.File.Delete(file)
        Xdotool("key ctrl+alt+1")
        ' When the file is gone the key reports the missing profile, and the menu drops its item.
        Assert.True(Pump(3000, Function() form.notifyIcon1.BalloonTipText = "プロファイルが見つかりません: work"))
        Assert.Null(MenuItem(form, "work"))
    End Sub
End Class
