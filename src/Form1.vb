' Wires the device-list right-click menus, the global hotkeys and the launch-at-startup option
' into the main form. Each device menu enables its items and reads the selected endpoint's mute
' state every time it opens. Hotkeys are registered on a separate message window:
' RegisterAllHotKeys first unregisters everything, then checks for duplicates, then creates the
' window and registers the four fixed ids plus one sequential id per active profile.
' ProcessGlobalHotKey moves each hotkey id onto the UI thread and dispatches it to a listen, mute,
' restore or profile action. The general settings dialog writes the startup command under
' HKEY_CURRENT_USER and only then saves the settings.
Imports System.Runtime.InteropServices

Imports NAudio.CoreAudioApi

Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Builds two parallel menus: cmsIn for the recording list lst, whose items are DevInRef, and
    ''' cmsOut for the playback list lstOut, whose items are DevRef. The default-device items are
    ''' never disabled by the Opening handlers. Only the properties and mute items depend on the
    ''' current selection.
    ''' </summary>
    Private Sub InitDeviceContextMenus()
        ' 入力デバイスリスト用
        cmsIn = New ContextMenuStrip()
        miRecDefaultOnly = New ToolStripMenuItem("既定の録音デバイスにする")
        AddHandler miRecDefaultOnly.Click, AddressOf OnRecDefaultOnly
        miRecDefaultComm = New ToolStripMenuItem("既定の通信デバイスにする")
        AddHandler miRecDefaultComm.Click, AddressOf OnRecDefaultComm
        miRecOpenProperties = New ToolStripMenuItem("この録音デバイスのプロパティを開く")
        AddHandler miRecOpenProperties.Click, AddressOf OnRecOpenProperties
        miRecOpenPropertiesControlPanel = New ToolStripMenuItem("この録音デバイスのプロパティを開く（コントロールパネル）")
        AddHandler miRecOpenPropertiesControlPanel.Click, AddressOf OnRecOpenPropertiesControlPanel
        ' CheckOnClick is off so a click does not flip the check mark by itself. The mark is
        ' recomputed from the device's real mute state each time the menu opens.
        miRecMute = New ToolStripMenuItem("ミュート") With {.CheckOnClick = False}
        AddHandler miRecMute.Click, Sub(sender As Object, e As EventArgs)
                                        ' 選択中のデバイスのミュートをON / OFF
                                        ToggleMuteFromRecording()
                                    End Sub
        ' The mute state is read fresh in Opening rather than cached, so changes made outside the
        ' app show up the next time the menu opens.
        AddHandler cmsIn.Opening, AddressOf cmsIn_Opening
        cmsIn.Items.AddRange(New ToolStripItem() {miRecDefaultOnly, miRecDefaultComm, miRecOpenProperties, miRecOpenPropertiesControlPanel, New ToolStripSeparator(), miRecMute})

        lst.ContextMenuStrip = cmsIn

        ' 再生デバイスリスト用
        cmsOut = New ContextMenuStrip()
        miPlayDefaultOnly = New ToolStripMenuItem("既定の再生デバイスにする")
        AddHandler miPlayDefaultOnly.Click, AddressOf OnPlayDefaultOnly
        miPlayDefaultComm = New ToolStripMenuItem("既定の通信デバイスにする")
        AddHandler miPlayDefaultComm.Click, AddressOf OnPlayDefaultComm
        miPlayOpenProperties = New ToolStripMenuItem("この再生デバイスのプロパティを開く")
        AddHandler miPlayOpenProperties.Click, AddressOf OnPlayOpenProperties
        miPlayOpenPropertiesControlPanel = New ToolStripMenuItem("この再生デバイスのプロパティを開く（コントロールパネル）")
        AddHandler miPlayOpenPropertiesControlPanel.Click, AddressOf OnPlayOpenPropertiesControlPanel
        miPlayMute = New ToolStripMenuItem("ミュート") With {.CheckOnClick = False}
        AddHandler miPlayMute.Click, Sub(sender As Object, e As EventArgs)
                                         ' 選択中のデバイスのミュートをON / OFF
                                         ToggleMuteFromPlayback()
                                     End Sub
        AddHandler cmsOut.Opening, AddressOf cmsOut_Opening
        cmsOut.Items.AddRange(New ToolStripItem() {miPlayDefaultOnly, miPlayDefaultComm, miPlayOpenProperties, miPlayOpenPropertiesControlPanel, New ToolStripSeparator(), miPlayMute})

        lstOut.ContextMenuStrip = cmsOut
    End Sub

    ''' <summary>
    ''' Only a selected DevInRef enables the properties and mute items. With no selection, mute is
    ''' also unchecked so a stale mark from an earlier opening does not remain.
    ''' </summary>
    Private Sub cmsIn_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim item = TryCast(lst.SelectedItem, DevInRef)
        If item Is Nothing Then
            miRecOpenProperties.Enabled = False
            miRecOpenPropertiesControlPanel.Enabled = False
            miRecMute.Enabled = False
            miRecMute.Checked = False
        Else
            miRecOpenProperties.Enabled = True
            miRecOpenPropertiesControlPanel.Enabled = True
            miRecMute.Enabled = True
            ' DeviceId に一致する Capture デバイスの Mute を取得してチェック状態を設定
            miRecMute.Checked = GetEndpointMuteByIdSafe(item.Id)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the recording menu, an entry whose Id is empty counts as no selection here, so such a
    ''' playback entry gets no properties or mute actions.
    ''' </summary>
    Private Sub cmsOut_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim item = TryCast(lstOut.SelectedItem, DevRef)
        If item Is Nothing OrElse String.IsNullOrEmpty(item.Id) Then
            miPlayOpenProperties.Enabled = False
            miPlayOpenPropertiesControlPanel.Enabled = False
            miPlayMute.Enabled = False
            miPlayMute.Checked = False
        Else
            miPlayOpenProperties.Enabled = True
            miPlayOpenPropertiesControlPanel.Enabled = True
            miPlayMute.Enabled = True
            ' DeviceId に一致する Render デバイスの Mute を取得してチェック状態を設定
            miPlayMute.Checked = GetEndpointMuteByIdSafe(item.Id)
        End If
    End Sub

    ''' <summary>
    ''' Selecting on right mouse-down makes the context menu's Opening handler see the item under
    ''' the cursor rather than the previous selection. IndexFromPoint returns -1 over empty space,
    ''' and the selection is then left as it was.
    ''' </summary>
    Private Sub lst_MouseDown(sender As Object, e As MouseEventArgs)
        ' 右クリックされたときに、その項目を選択状態にする
        If e.Button = MouseButtons.Right Then
            ' クリックした位置にある項目を取得
            Dim index As Integer = CType(sender, ListBox).IndexFromPoint(e.Location)
            If index >= 0 Then
                ' 項目を選択
                CType(sender, ListBox).SelectedIndex = index
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same right-click selection behaviour for the playback list, so cmsOut_Opening reads the item
    ''' that was clicked.
    ''' </summary>
    Private Sub lstOut_MouseDown(sender As Object, e As MouseEventArgs)
        ' 右クリックされたときに、その項目を選択状態にする
        If e.Button = MouseButtons.Right Then
            ' クリックした位置にある項目を取得
            Dim index As Integer = CType(sender, ListBox).IndexFromPoint(e.Location)
            If index >= 0 Then
                ' 項目を選択
                CType(sender, ListBox).SelectedIndex = index
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a language code equal to "en" (case-insensitive) gets the English text. Every other
    ''' code, including an empty one, falls back to the Japanese text.
    ''' </summary>
    Friend Shared Function GetHotKeyUnassignedText() As String
        If String.Equals(CurrentUiLangCode, "en", StringComparison.OrdinalIgnoreCase) Then
            Return "(Unassigned)"
        End If
        Return "(未登録)"
    End Function


    ''' <summary>
    ''' IntPtr.Zero is the shared "no usable host" value: it is returned both when no host exists
    ''' and when reading Handle throws. Callers never touch hotKeyHost.Handle directly.
    ''' </summary>
    Private Function GetHotKeyHostHandle() As IntPtr
        If hotKeyHost Is Nothing Then Return IntPtr.Zero
        Try
            Return hotKeyHost.Handle
        Catch
            Return IntPtr.Zero
        End Try
    End Function

    ''' <summary>
    ''' Reuses the existing host whenever its handle is valid, so repeated calls do not create extra
    ''' windows. Nothing is created once the form is disposed or closing. A constructor failure
    ''' leaves hotKeyHost as Nothing, so the next call retries.
    ''' </summary>
    Private Function EnsureHotKeyHost() As Boolean
        If Me.IsDisposed OrElse isClosingApp Then Return False
        If GetHotKeyHostHandle() <> IntPtr.Zero Then Return True

        Try
            hotKeyHost = New HotKeyMessageWindow(Me)
            Return GetHotKeyHostHandle() <> IntPtr.Zero
        Catch
            hotKeyHost = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The field is cleared before CloseHost, so anything that runs while the window closes already
    ''' sees no host through GetHotKeyHostHandle.
    ''' </summary>
    Private Sub ReleaseHotKeyHost()
        Dim host = hotKeyHost
        hotKeyHost = Nothing
        If host IsNot Nothing Then
            host.CloseHost()
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-posts itself and returns, and the
    ''' post is dropped if the form has no handle yet. It registers with showError False, so any
    ''' duplicate silently clears every hotkey setting instead of showing a dialog.
    ''' </summary>
    Private Sub ApplyLoadedHotKeys()
        If Me.IsDisposed OrElse isClosingApp Then Exit Sub
        If Me.InvokeRequired Then
            Try
                If Me.IsHandleCreated Then Me.BeginInvoke(New Action(AddressOf ApplyLoadedHotKeys))
            Catch
            End Try
        Else
            RegisterAllHotKeys(False)
        End If
    End Sub

    ''' <summary>
    ''' An empty spec never matches anything, so several unassigned targets are not reported as
    ''' duplicates. For example, Ctrl+F1 against Ctrl+F1 is True, while Ctrl+F1 against Alt+F1 is
    ''' False.
    ''' </summary>
    Private Function SameHotKey(a As HotKeySpec, b As HotKeySpec) As Boolean
        If a.IsEmpty() OrElse b.IsEmpty() Then Return False
        Return a.Modifiers = b.Modifiers AndAlso a.KeyCode = b.KeyCode
    End Function

    Private Sub AddHotKeyAssignment(items As List(Of HotKeyAssignment), spec As HotKeySpec, label As String)
        If spec.IsEmpty() Then Exit Sub
        items.Add(New HotKeyAssignment(spec, label))
    End Sub

    ''' <summary>
    ''' Lists the four fixed targets first, then active profiles in their enumeration order,
    ''' skipping unassigned ones. Passing a profile file name leaves that profile out
    ''' (case-insensitive), so a profile being edited is not compared with its own current key.
    ''' </summary>
    Private Function GetHotKeyAssignments(Optional excludedProfileFileName As String = Nothing) As List(Of HotKeyAssignment)
        Dim items As New List(Of HotKeyAssignment)()
        AddHotKeyAssignment(items, hkListenSetting, T("hotkey.target.listen", "このデバイスで聴く"))
        AddHotKeyAssignment(items, hkMuteRecSetting, T("hotkey.target.mute_rec", "既定の録音デバイスをミュート"))
        AddHotKeyAssignment(items, hkMutePlaySetting, T("hotkey.target.mute_play", "既定の再生デバイスをミュート"))
        AddHotKeyAssignment(items, hkShowFormSetting, T("hotkey.target.show_form", "タスクトレイから復帰"))
        For Each entry In GetActiveProfileHotKeyEntries()
            If Not String.IsNullOrEmpty(excludedProfileFileName) AndAlso
               String.Equals(entry.FileName, excludedProfileFileName, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            AddHotKeyAssignment(items, entry.Spec, String.Format(T("hotkey.target.profile_fmt", "プロファイル: {0}"), entry.DisplayName))

        Next
        Return items
    End Function

    ''' <summary>
    ''' Compares every pair once, with j always after i, and stops at the first match in list order.
    ''' For example, if listen and profile X share Ctrl+Alt+L, the labels returned are the listen
    ''' label and "プロファイル: X". Both labels are "" when there is no duplicate.
    ''' </summary>
    Private Function TryFindHotKeyDuplicate(ByRef firstLabel As String, ByRef secondLabel As String) As Boolean
        Dim assignments = GetHotKeyAssignments()
        For i = 0 To assignments.Count - 1
            For j = i + 1 To assignments.Count - 1
                If SameHotKey(assignments(i).Spec, assignments(j).Spec) Then
                    firstLabel = assignments(i).Label
                    secondLabel = assignments(j).Label
                    Return True
                End If
            Next
        Next
        firstLabel = ""
        secondLabel = ""
        Return False
    End Function


    ''' <summary>
    ''' An empty spec is never a conflict. When several targets share the key, the label of the
    ''' first one in GetHotKeyAssignments order is returned.
    ''' </summary>
    Private Function IsHotKeyAssignedElsewhere(spec As HotKeySpec, excludedProfileFileName As String, ByRef assignedLabel As String) As Boolean
        If spec.IsEmpty() Then Return False

        For Each assignment In GetHotKeyAssignments(excludedProfileFileName)
            If SameHotKey(spec, assignment.Spec) Then
                assignedLabel = assignment.Label
                Return True
            End If
        Next

        assignedLabel = ""
        Return False
    End Function

    ''' <summary>
    ''' Both paths return False on a duplicate, but they differ in side effects. With showError the
    ''' settings are kept and the user is warned. Without it, all four fixed specs and
    ''' profileHotKeys are wiped, so a conflicting stored configuration loads as having no hotkeys
    ''' at all.
    ''' </summary>
    Private Function ValidateHotKeysDistinct(showError As Boolean) As Boolean
        Dim firstLabel As String = ""
        Dim secondLabel As String = ""
        If TryFindHotKeyDuplicate(firstLabel, secondLabel) Then
            If showError Then
                MessageBox.Show(
                    T("error.hotkey_duplicate", "同じホットキーが複数に割り当てられています。") & vbCrLf &
                    T("error.hotkey_duplicate_detail", "重複しないように設定してください。") & vbCrLf &
                    firstLabel & " / " & secondLabel,
                    T("notify.settings_title", "設定"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            Else
                ' Every fixed hotkey is cleared, not just the two that collided.
                hkListenSetting = HotKeySpec.Empty
                hkMuteRecSetting = HotKeySpec.Empty
                hkMutePlaySetting = HotKeySpec.Empty
                hkShowFormSetting = HotKeySpec.Empty
                profileHotKeys.Clear()
            End If
            Return False
        End If

        Return True
    End Function

    Private Function HasAnyHotKeySetting() As Boolean
        If Not hkListenSetting.IsEmpty() Then Return True
        If Not hkMuteRecSetting.IsEmpty() Then Return True
        If Not hkMutePlaySetting.IsEmpty() Then Return True
        If Not hkShowFormSetting.IsEmpty() Then Return True
        If GetActiveProfileHotKeyEntries().Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Unregistering must come first, while the old host handle still exists, because both failure
    ''' exits below release the host. Creating the host is deferred until at least one valid,
    ''' non-conflicting key exists, so no message window is kept alive when there is nothing to
    ''' listen for.
    ''' </summary>
    Private Sub RegisterAllHotKeys(showError As Boolean)
        UnregisterAllHotKeys()

        If Not ValidateHotKeysDistinct(showError) Then
            ReleaseHotKeyHost()
            Exit Sub
        End If

        If Not HasAnyHotKeySetting() Then
            ReleaseHotKeyHost()
            Exit Sub
        End If

        If Not EnsureHotKeyHost() Then
            If showError Then
                MessageBox.Show(
                    T("error.hotkey_register", "ホットキー登録に失敗しました。"),
                    T("notify.settings_title", "設定"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            End If
            Exit Sub
        End If

        RegisterHotKeySafe(HKID_LISTEN_THIS_DEVICE, hkListenSetting, T("hotkey.target.listen", "このデバイスで聴く"), showError)
        RegisterHotKeySafe(HKID_MUTE_DEFAULT_RECORDING, hkMuteRecSetting, T("hotkey.target.mute_rec", "既定の録音デバイスをミュート"), showError)
        RegisterHotKeySafe(HKID_MUTE_DEFAULT_PLAYBACK, hkMutePlaySetting, T("hotkey.target.mute_play", "既定の再生デバイスをミュート"), showError)
        RegisterHotKeySafe(HKID_SHOW_FORM, hkShowFormSetting, T("hotkey.target.show_form", "タスクトレイから復帰"), showError)

        ' Profile ids are renumbered from HKID_PROFILE_BASE on every call in entry order. With
        ' three active profiles they get base, base+1 and base+2. The id-to-path map is filled
        ' even when a registration fails.
        profileHotKeyIds.Clear()
        Dim nextId As Integer = HKID_PROFILE_BASE
        For Each entry In GetActiveProfileHotKeyEntries()
            Dim id = nextId
            nextId += 1
            profileHotKeyIds(id) = entry.FullPath
            RegisterHotKeySafe(id, entry.Spec, String.Format(T("hotkey.target.profile_fmt", "プロファイル: {0}"), entry.DisplayName), showError)
        Next
    End Sub

    ''' <summary>
    ''' MOD_NOREPEAT is OR-ed into every registration so holding the keys down does not fire the
    ''' hotkey repeatedly. A failure shows a dialog only when showError is set, and it never stops
    ''' the caller from registering the remaining keys.
    ''' </summary>
    Private Sub RegisterHotKeySafe(id As Integer, spec As HotKeySpec, label As String, showError As Boolean)
        If spec.IsEmpty() Then Exit Sub
        If Not EnsureHotKeyHost() Then Exit Sub

        Dim hwnd = GetHotKeyHostHandle()
        If hwnd = IntPtr.Zero Then Exit Sub


        Dim ok As Boolean = False
        Try
            ok = RegisterHotKey(hwnd, id, spec.Modifiers Or MOD_NOREPEAT, spec.KeyCode)
        Catch
            ok = False
        End Try

        If Not ok Then
            ' The error code is read right after the failed call, before MessageBox.Show can make
            ' other Win32 calls.
            Dim err As Integer = 0
            Try
                err = Marshal.GetLastWin32Error()
            Catch
                err = 0
            End Try

            If showError Then
                MessageBox.Show(
                    T("error.hotkey_register", "ホットキー登録に失敗しました。") & vbCrLf &
                    T("error.target", "対象") & ": " & label & vbCrLf &
                    T("error.key", "キー") & ": " & spec.ToDisplayString() & vbCrLf &
                    "Win32Error: " & err.ToString(),
                    T("notify.settings_title", "設定"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no host there is no window the keys could be registered to, so only the profile map is
    ''' reset. The fixed ids are unregistered whether or not they were ever assigned, and failures
    ''' are ignored.
    ''' </summary>
    Private Sub UnregisterAllHotKeys()
        Dim hwnd As IntPtr = GetHotKeyHostHandle()
        If hwnd = IntPtr.Zero Then
            profileHotKeyIds.Clear()
            Exit Sub
        End If

        Try
            UnregisterHotKey(hwnd, HKID_LISTEN_THIS_DEVICE)
        Catch
        End Try
        Try
            UnregisterHotKey(hwnd, HKID_MUTE_DEFAULT_RECORDING)
        Catch
        End Try
        Try
            UnregisterHotKey(hwnd, HKID_MUTE_DEFAULT_PLAYBACK)
        Catch
        End Try
        Try
            UnregisterHotKey(hwnd, HKID_SHOW_FORM)
        Catch
        End Try

        ' Iterates a copy of the keys, which keeps the loop independent of the map that is cleared
        ' just after it.
        For Each id In New List(Of Integer)(profileHotKeyIds.Keys)
            Try
                UnregisterHotKey(hwnd, id)
            Catch
            End Try
        Next

        profileHotKeyIds.Clear()
    End Sub

    ''' <summary>
    ''' Can be called from the message window on a non-UI thread. In that case it re-posts itself
    ''' with the same id and returns, so every action below runs on the UI thread. Hotkeys that
    ''' arrive while the app is closing are dropped.
    ''' </summary>
    Private Sub ProcessGlobalHotKey(id As Integer)
        If isClosingApp OrElse Me.IsDisposed Then Exit Sub

        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Sub() ProcessGlobalHotKey(id)))
            Catch
            End Try
            Exit Sub
        End If

        Select Case id
            ' Any other id is treated as a profile id and looked up in profileHotKeyIds.
            Case HKID_LISTEN_THIS_DEVICE
                ToggleListenByHotKey()
            Case HKID_MUTE_DEFAULT_RECORDING
                ToggleMuteRecByHotKey()
            Case HKID_MUTE_DEFAULT_PLAYBACK
                ToggleMutePlayByHotKey()
            Case HKID_SHOW_FORM
                ShowFormByHotKey()
            Case Else
                TryApplyProfileHotKey(id)
        End Select
    End Sub

    ''' <summary>
    ''' Brings the form back from the notification area.
    ''' </summary>
    Private Sub ShowFormByHotKey()
        ShowFromTray()
    End Sub

    ''' <summary>
    ''' Returns False only for an id not in profileHotKeyIds. If the mapped file has since been
    ''' deleted, a notice is shown and the profiles menu is rebuilt instead of loading. Either way
    ''' the id counts as handled.
    ''' </summary>
    Private Function TryApplyProfileHotKey(id As Integer) As Boolean
        Dim profilePath As String = Nothing
        If Not profileHotKeyIds.TryGetValue(id, profilePath) Then
            Return False
        End If

        If String.IsNullOrEmpty(profilePath) OrElse Not IO.File.Exists(profilePath) Then
            ShowHotKeyNotice(String.Format(T("notify.profile_hotkey_missing_fmt", "プロファイルが見つかりません: {0}"), IO.Path.GetFileNameWithoutExtension(If(profilePath, ""))), HotKeyNoticeKind.Profile)
            RefreshProfilesMenu()
        Else
            LoadProfile(profilePath)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Each notice kind is controlled by its own notification setting, so for example mute notices
    ''' can be turned off while profile notices stay on.
    ''' </summary>
    Private Sub ShowHotKeyNotice(message As String, kind As HotKeyNoticeKind)
        Select Case kind
            Case HotKeyNoticeKind.Listen
                If ShouldNotifyHotKeyListen() Then ShowTrayTip("HotKey", message)
            Case HotKeyNoticeKind.Mute
                If ShouldNotifyHotKeyMute() Then ShowTrayTip("HotKey", message)
            Case HotKeyNoticeKind.Profile
                If ShouldNotifyProfileApply() Then ShowTrayTip("HotKey", message)
        End Select
    End Sub

    ''' <summary>
    ''' The device shown in the form (currentId) takes priority over the list selection. An empty
    ''' string means neither is available.
    ''' </summary>
    Private Function GetListenTargetIdForHotKey() As String
        If Not String.IsNullOrWhiteSpace(currentId) Then
            Return currentId
        End If
        Dim sel = TryCast(lst.SelectedItem, DevInRef)
        If sel Is Nothing Then
            Return ""
        End If
        Return sel.Id
    End Function

    ''' <summary>
    ''' Flips only the on/off state. The device's current listen output id is read and written back
    ''' unchanged, so the output routing is kept.
    ''' </summary>
    Private Sub ToggleListenByHotKey()
        Dim targetId = GetListenTargetIdForHotKey()
        If String.IsNullOrEmpty(targetId) Then
            ' 現在の対象（currentId or UIで選択されている）が見つからない場合は通知して終了
            ShowHotKeyNotice(T("notify.hotkey.no_recording_selected", "録音デバイスが選択されていません。"), HotKeyNoticeKind.Listen)
            Exit Sub
        End If

        Try
            '現在のリッスン状態を取得
            Dim isListening = QueryListenById(targetId)
            Dim currentOutId = QueryListenOutIdById(targetId)

            ' 反転
            Dim newState = Not isListening

            ApplyListenSettings(targetId, newState, currentOutId)
            ' Updates the cached state and the list mark directly rather than reloading all
            ' devices.
            listenOnMap(targetId) = newState
            UpdateListenMarkForInput(targetId, newState)

            If String.Equals(targetId, currentId, StringComparison.OrdinalIgnoreCase) Then
                ' The previous value of loading is saved and restored in Finally rather than reset
                ' to False, so an outer loading section stays intact even if setting the checkbox
                ' throws.
                Dim prevLoading = loading
                loading = True
                Try
                    chkListen.Checked = newState
                Finally
                    loading = prevLoading
                End Try

                UpdateStatusForCurrent()
            End If

            ' A friendly name is resolved only for the device shown in the form. Any other target
            ' appears by its raw device id. An empty output id is reported as the default output,
            ' any other as an individual one.
            Dim targetName = If(String.Equals(targetId, currentId, StringComparison.OrdinalIgnoreCase), CurrentDeviceName(), targetId)
            ShowHotKeyNotice(String.Format(
                T("status.changed_listen_fmt", "[{0}] {1}（出力先：{2}）"),
                targetName,
                If(newState, "ON", "OFF"),
                If(String.IsNullOrEmpty(currentOutId), T("label.default", "既定"), T("label.individual", "個別"))),
                HotKeyNoticeKind.Listen)
            UpdateTrayText()
            UpdateToggleMenuText(chkListen.Checked)
        Catch ex As Exception
            ' After a failed write, devices and the listen UI are reloaded so the form shows the
            ' real state rather than the intended one.
            MessageBox.Show(T("error.write_settings_failed", "設定の書き込みに失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            SafeReloadDevices("ホットキーからのListen切替に失敗")
            RefreshListenUIForCurrent()
        End Try
    End Sub


    Private Sub ToggleMuteRecByHotKey()
        ToggleDefaultEndpointMuteByHotKey(DataFlow.Capture, T("notify.hotkey.no_default_recording", "既定の録音デバイスが取得できません。"), T("notify.hotkey.mute_rec_changed_fmt", "[{0}] 既定の録音デバイス: ミュート {1}"))
    End Sub

    Private Sub ToggleMutePlayByHotKey()
        ToggleDefaultEndpointMuteByHotKey(DataFlow.Render, T("notify.hotkey.no_default_playback", "既定の再生デバイスが取得できません。"), T("notify.hotkey.mute_play_changed_fmt", "[{0}] 既定の再生デバイス: ミュート {1}"))
    End Sub

    ''' <summary>
    ''' Works on the default endpoint for the Console role only. It reads the mute state, writes the
    ''' inverse, then reads it back. The success notice appears only when the read-back matches, so
    ''' a write that did not take effect shows no notice.
    ''' </summary>
    Private Sub ToggleDefaultEndpointMuteByHotKey(flow As DataFlow, unavailableMessage As String, changedMessageFormat As String)
        Dim deviceId = GetDefaultEndpointId(flow, ERole.Console)
        If String.IsNullOrEmpty(deviceId) Then
            ShowHotKeyNotice(unavailableMessage, HotKeyNoticeKind.Mute)
            Exit Sub
        End If

        Dim isMuted As Boolean = False
        If Not TryGetEndpointMuteById(deviceId, isMuted) Then
            ShowHotKeyNotice(unavailableMessage, HotKeyNoticeKind.Mute)
            Exit Sub
        End If

        Dim newMuted = Not isMuted
        Dim deviceName = GetEndpointFriendlyNameById(deviceId)
        ' If the friendly name cannot be read, the device id is used in the notice.
        If String.IsNullOrEmpty(deviceName) Then deviceName = deviceId

        SetEndpointMuteById(deviceId, newMuted)

        Dim verified As Boolean = False
        If TryGetEndpointMuteById(deviceId, verified) AndAlso verified = newMuted Then
            ShowHotKeyNotice(
                String.Format(changedMessageFormat, deviceName, If(newMuted, "ON", "OFF")),
                HotKeyNoticeKind.Mute)
        End If
    End Sub

    ''' <summary>
    ''' Returns "" when there is no enumerator, the id is blank, or the lookup throws. The name is
    ''' taken before Finally disposes the device, and errors during disposal are ignored.
    ''' </summary>
    Private Function GetEndpointFriendlyNameById(deviceId As String) As String
        If String.IsNullOrWhiteSpace(deviceId) OrElse enumr Is Nothing Then Return ""

        Dim device As MMDevice = Nothing
        Try
            device = enumr.GetDevice(deviceId)
            If device Is Nothing Then Return ""
            Return device.FriendlyName
        Catch
            Return ""
        Finally
            If device IsNot Nothing Then
                Try : device.Dispose() : Catch : End Try
            End If
        End Try
    End Function


    ''' <summary>
    ''' Starts at index 1 because element 0 is the program path. Each argument is trimmed and
    ''' compared case-insensitively against three accepted spellings, and a null argument counts as
    ''' empty.
    ''' </summary>
    Private Function HasStartMinimizedCommandLineOption() As Boolean
        Dim args As String() = Environment.GetCommandLineArgs()
        For i = 1 To args.Length - 1
            Dim value = If(args(i), "").Trim()
            If String.Equals(value, StartMinimizedArgument, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "/minimized", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "--start-minimized", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Starts minimized if either the saved setting or the command line asks for it.
    ''' </summary>
    Private Function ShouldStartMinimizedOnLaunch() As Boolean
        Return startMinimized OrElse HasStartMinimizedCommandLineOption()
    End Function

    ''' <summary>
    ''' Wraps the path in double quotes and doubles any quote inside it. For example, C:\A B\x.exe
    ''' becomes "C:\A B\x.exe", and a null path becomes "".
    ''' </summary>
    Private Function QuoteStartupPath(path As String) As String
        Return """" & If(path, "").Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Only StartMinimizedArgument is written, never the other two accepted spellings. For example,
    ''' the result is "C:\App\x.exe" followed by a space and that argument when startMinimized is
    ''' set.
    ''' </summary>
    Private Function BuildStartupCommand() As String
        Dim command = QuoteStartupPath(Application.ExecutablePath)
        If startMinimized Then command &= " " & StartMinimizedArgument
        Return command
    End Function

    ''' <summary>
    ''' The key is opened read-only. A missing key, a missing value or any exception all give "", so
    ''' callers cannot tell a read error from not being registered.
    ''' </summary>
    Private Function ReadStartupCommand() As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(StartupRegistryKeyPath, False)
                If key Is Nothing Then Return ""
                Return Convert.ToString(key.GetValue(StartupRegistryValueName, ""))
            End Using
        Catch
            Return ""
        End Try
    End Function


    Private Function IsStartupRegistrationPresent() As Boolean
        Return Not String.IsNullOrWhiteSpace(ReadStartupCommand())
    End Function


    ''' <summary>
    ''' Looks for any of the three minimize markers anywhere in the stored command text,
    ''' case-insensitively.
    ''' </summary>
    Private Function IsStartupCommandMinimized() As Boolean
        Dim command = ReadStartupCommand()
        Return command.IndexOf(StartMinimizedArgument, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           command.IndexOf("/minimized", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           command.IndexOf("--start-minimized", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key for writing, creating it if needed. Disabling deletes the value,
    ''' and passing False means deleting an absent value does not throw. Any other registry
    ''' exception goes to the caller.
    ''' </summary>
    Private Sub ApplyStartupRegistration()
        Using key = Registry.CurrentUser.CreateSubKey(StartupRegistryKeyPath)
            If key Is Nothing Then
                Throw New InvalidOperationException(T("error.startup_registry_open_failed", "スタートアップ設定を開けませんでした。"))
            End If

            If launchAtStartup Then
                key.SetValue(StartupRegistryValueName, BuildStartupCommand(), RegistryValueKind.String)
            Else
                key.DeleteValue(StartupRegistryValueName, False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The dialog starts from the current values. Cancelling changes nothing. On OK the new values
    ''' are applied to the fields first, because ApplyStartupRegistration reads them from there.
    ''' </summary>
    Private Sub OnOpenGeneralSettings(sender As Object, e As EventArgs)
        Try
            Using dlg As New AppSettingsForm(launchAtStartup, startMinimized, uiLang)
                ' 通常はフォームが表示されているためオーナーを指定し、起動直後などで非表示の場合のみ単独表示にする
                Dim result As DialogResult = If(Me.Visible, dlg.ShowDialog(Me), dlg.ShowDialog())
                If result <> DialogResult.OK Then Exit Sub

                Dim oldStartup = launchAtStartup
                Dim oldMinimized = startMinimized

                launchAtStartup = dlg.LaunchAtStartup
                startMinimized = dlg.StartMinimized

                Try
                    ApplyStartupRegistration()
                Catch ex As Exception
                    ' On failure the old values are restored and written again on a best-effort
                    ' basis, and the save is skipped. This keeps the saved settings from
                    ' disagreeing with the registry.
                    launchAtStartup = oldStartup
                    startMinimized = oldMinimized
                    Try : ApplyStartupRegistration() : Catch : End Try
                    MessageBox.Show(T("error.startup_settings_failed", "スタートアップ設定の更新に失敗しました。") & vbCrLf & ex.Message,
                                    T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                ' Saved only after the registry update succeeded.
                SaveSettingsImmediate()

                If ShouldNotifyOther() Then
                    ShowTrayTip(T("notify.settings_title", "設定"), T("notify.general_settings_saved", "設定を保存しました。"))
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(T("error.open_general_settings_failed", "設定画面の表示に失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


End Class
