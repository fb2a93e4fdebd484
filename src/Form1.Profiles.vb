Partial Public Class Form1

    ''' <summary>
    ''' Both listing and saving use this extension, so only files ending in it count as profiles.
    ''' </summary>
    Private Const ProfileExtension As String = ".txt"

    Private Shared ReadOnly Property ProfilesFolder As String
        Get
            Return Path.Combine(SettingsFolder, "Profiles")
        End Get
    End Property

    ''' <summary>
    ''' The profile files on disk, in file-name order.
    ''' </summary>
    Private Shared Function GetProfileFiles() As List(Of String)
        Dim files As New List(Of String)()
        ' A missing folder yields an empty list instead of an exception.
        If Directory.Exists(ProfilesFolder) Then files.AddRange(Directory.GetFiles(ProfilesFolder, "*" & ProfileExtension))
        ' Sorting ignores case and the folder part, so A.txt comes before b.txt; the menu and the
        ' shortcut dialog both use this order.
        files.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(Path.GetFileName(a), Path.GetFileName(b)))
        Return files
    End Function

    Private Function GetActiveProfileHotKeyEntries() As List(Of ProfileHotKeyEntry)
        Dim entries As New List(Of ProfileHotKeyEntry)()
        For Each file In GetProfileFiles()
            Dim spec As HotKeySpec
            ' The dictionary key is the file name with its extension, so a saved key whose file no
            ' longer exists is left out.
            If profileHotKeys.TryGetValue(Path.GetFileName(file), spec) Then entries.Add(New ProfileHotKeyEntry(file, spec))
        Next
        Return entries
    End Function

    Private Sub RefreshProfilesMenu()
        ' Everything after the separator is one item per profile file.
        Dim first = mnuProfiles.DropDownItems.IndexOf(mnuProfilesSeparator) + 1
        While mnuProfiles.DropDownItems.Count > first
            mnuProfiles.DropDownItems.RemoveAt(first)
        End While
        For Each file In GetProfileFiles()
            ' Each handler holds its own copy of the path of the file it loads.
            Dim profilePath = file
            Dim item As New ToolStripMenuItem(Path.GetFileNameWithoutExtension(file)) With {.Tag = file}
            AddHandler item.Click, Sub() LoadProfile(profilePath)
            mnuProfiles.DropDownItems.Add(item)
        Next
        ' The separator is hidden when no profile item follows it.
        mnuProfilesSeparator.Visible = mnuProfiles.DropDownItems.Count > first
    End Sub

    ''' <summary>
    ''' Saves the listen settings of every recording device under a name the user gives: one line
    ''' per device, id, listening and output id, separated by tabs.
    ''' </summary>
    Private Sub mnuSaveProfile_Click(sender As Object, e As EventArgs) Handles mnuSaveProfile.Click
        ' Cancelling the box returns "", which like a blank name saves nothing.
        Dim name = InputBox(T("profile.save_prompt", "プロファイル名を入力してください。"), T("profile.save_title", "プロファイルの保存"), "").Trim()
        If name = "" Then Exit Sub
        Try
            Dim lines As New List(Of String)()
            ' Every item in lst is a DevInRef, since SafeReloadDevices adds only that type.
            For Each item As DevInRef In lst.Items
                ' The state is read from each device, not from listenOnMap; a Boolean joined to
                ' text gives True or False, which Boolean.Parse reads back. An id with listening
                ' on and the default output saves as id, True and an empty third field.
                lines.Add(item.Id & vbTab & QueryListenById(item.Id) & vbTab & QueryListenOutIdById(item.Id))
            Next
            Directory.CreateDirectory(ProfilesFolder)
            ' WriteAllLines replaces an existing file of the same name.
            IO.File.WriteAllLines(Path.Combine(ProfilesFolder, name & ProfileExtension), lines)
            lblStatus.Text = String.Format(T("status.profile_saved_fmt", "プロファイルを保存しました: {0}"), name)
        Catch ex As Exception
            MessageBox.Show(T("error.save_profile_failed", "プロファイルの保存に失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Runs after a failed save too, so the menu always matches the files on disk.
        RefreshProfilesMenu()
    End Sub

    ''' <summary>
    ''' Applies each line of a profile whose device still exists, then shows the result.
    ''' </summary>
    Private Sub LoadProfile(profilePath As String)
        Dim name = Path.GetFileNameWithoutExtension(profilePath)
        Try
            For Each line In IO.File.ReadAllLines(profilePath)
                Dim parts = line.Split(ControlChars.Tab)
                ' Lines with fewer than three fields or for a device not in the list are skipped
                ' rather than treated as errors.
                If parts.Length < 3 OrElse IndexOfDevice(lst, parts(0)) < 0 Then Continue For
                ' A value other than True or False throws; lines already applied stay applied, and
                ' the Catch reloads the lists to show the real state.
                Dim isOn = Boolean.Parse(parts(1))
                ApplyListenSettings(parts(0), isOn, parts(2))
                listenOnMap(parts(0)) = isOn
                UpdateListenMarkForInput(parts(0), isOn)
            Next
        Catch ex As Exception
            MessageBox.Show(T("error.apply_profile_failed", "プロファイルの適用に失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeReloadDevices(T("error.apply_profile_failed", "プロファイルの適用に失敗しました。"))
            Exit Sub
        End Try
        ' The loop writes without touching chkListen, so the controls are read back for the
        ' selected device.
        RefreshListenUIForCurrent()
        ShowHotKeyNotice(String.Format(T("notify.profile_applied_fmt", "プロファイルを適用しました: {0}"), name), HotKeyNoticeKind.Profile)
    End Sub

    Private Sub mnuProfileShortcuts_Click(sender As Object, e As EventArgs) Handles mnuProfileShortcuts.Click
        Dim items As New List(Of ProfileShortcutItem)()
        For Each file In GetProfileFiles()
            Dim spec = HotKeySpec.Empty
            profileHotKeys.TryGetValue(Path.GetFileName(file), spec)
            items.Add(New ProfileShortcutItem(Path.GetFileName(file), Path.GetFileNameWithoutExtension(file), spec))
        Next

        Using dlg As New ProfileShortcutForm(items, uiLang)
            ' The dialog gets the form as owner only while the form is visible, so it still opens
            ' while the program sits in the tray.
            Dim result As DialogResult = If(Me.Visible, dlg.ShowDialog(Me), dlg.ShowDialog())
            If result <> DialogResult.OK Then Exit Sub

            ' All new keys are taken first, so profiles may trade keys; a key that an action holds
            ' is then put back to the profile's old one.
            Dim oldKeys As New Dictionary(Of String, HotKeySpec)(profileHotKeys, StringComparer.OrdinalIgnoreCase)
            For Each item In dlg.ProfileItems
                profileHotKeys.Remove(item.FileName)
                ' An empty key removes the profile's assignment rather than storing Empty.
                If Not item.HotKey.IsEmpty() Then profileHotKeys(item.FileName) = item.HotKey
            Next
            Dim refused As New List(Of String)()
            For Each item In dlg.ProfileItems
                Dim label As String = ""
                ' Profiles for which IsHotKeyAssignedElsewhere reports a conflict go back to their
                ' old key, or to none if they had none, and are listed in the warning.
                If Not IsHotKeyAssignedElsewhere(item.HotKey, item.FileName, label) Then Continue For
                Dim oldKey As HotKeySpec
                profileHotKeys.Remove(item.FileName)
                If oldKeys.TryGetValue(item.FileName, oldKey) Then profileHotKeys(item.FileName) = oldKey
                refused.Add(String.Format(T("error.profile_hotkey_taken_fmt", "{0}: {1} は「{2}」に割り当て済みです。"), item.DisplayName, item.HotKey.ToDisplayString(), label))
            Next
            If refused.Count > 0 Then
                MessageBox.Show(String.Join(vbCrLf, refused), T("notify.settings_title", "設定"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' The keys are registered again and then saved, also when some were refused.
            RegisterAllHotKeys(True)
            SaveSettingsImmediate()
        End Using
    End Sub
End Class
