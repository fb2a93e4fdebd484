Imports NAudio.CoreAudioApi

Partial Public Class Form1

    ' "Listen to this device": ,1 is on/off (VT_BOOL), ,0 the render endpoint id ("" = default).
    Private Shared ReadOnly ListenEnabledKey As New PropertyKey(New Guid("24DBB0FC-9311-4B3D-9CF0-18FF155639D4"), 1)
    Private Shared ReadOnly ListenTargetKey As New PropertyKey(New Guid("24DBB0FC-9311-4B3D-9CF0-18FF155639D4"), 0)

    ''' <summary>
    ''' Refills both lists and keeps the selections by Id. A failure shows the reason and the error
    ''' in the status label.
    ''' </summary>
    Private Sub SafeReloadDevices(reason As String)
        ' Set only inside the Catch below and shown in the status label once the selection is
        ' rebuilt, so a failed reload does not overwrite the status until the end.
        Dim failure As String = Nothing
        ' The old flag is saved and restored rather than cleared, so a caller that already holds
        ' loading = True keeps it after this method returns.
        Dim prevLoading = loading
        loading = True
        Try
            lst.Items.Clear()
            lstOut.Items.Clear()
            ' The cached listen states are rebuilt from the devices, so entries for devices that
            ' have gone are dropped.
            listenOnMap.Clear()
            ' The default entry is added before anything can throw, so lstOut keeps at least this
            ' item even when enumeration fails; its empty Id is what QueryListenOutIdById returns
            ' for "no explicit target".
            lstOut.Items.Add(New DevRef("", T("label.default", "既定")))
            ' Thrown inside the Try on purpose: it ends up in failure with the caller's reason,
            ' like any other enumeration error.
            If enumr Is Nothing Then Throw New InvalidOperationException(T("error.no_enumerator", "オーディオデバイスを列挙できません。"))
            For Each device In enumr.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                Using device
                    ' QueryListenById opens the device again by Id through ReadCaptureProperty; an
                    ' exception here aborts the rest of the reload.
                    Dim isOn = QueryListenById(device.ID)
                    listenOnMap(device.ID) = isOn
                    lst.Items.Add(New DevInRef(device.ID, device.FriendlyName, isOn))
                End Using
            Next
            For Each device In enumr.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                Using device
                    lstOut.Items.Add(New DevRef(device.ID, device.FriendlyName))
                End Using
            Next
        Catch ex As Exception
            failure = reason & ": " & ex.Message
        Finally
            loading = prevLoading
        End Try

        ' The same device stays selected; else the first one.
        Dim index = IndexOfDevice(lst, currentId)
        If index < 0 AndAlso lst.Items.Count > 0 Then index = 0
        ' Cleared first so that, when the list is empty, the form treats no recording device as
        ' selected.
        currentId = ""
        lst.SelectedIndex = index
        ' With index -1 the selection does not change and no event fires, so the listen UI is
        ' refreshed directly to show the empty state.
        If index < 0 Then RefreshListenUIForCurrent()
        If failure IsNot Nothing Then lblStatus.Text = failure
    End Sub

    ''' <summary>
    ''' Works for both lists because DevInRef inherits DevRef; the match ignores case. An empty id
    ''' matches lstOut's default entry at index 0, and -1 means not found.
    ''' </summary>
    Private Shared Function IndexOfDevice(list As ListBox, id As String) As Integer
        For i = 0 To list.Items.Count - 1
            If String.Equals(CType(list.Items(i), DevRef).Id, id, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Sub lst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst.SelectedIndexChanged
        ' Programmatic changes made while loading must not write settings back to the device.
        If loading Then Exit Sub
        Dim item = TryCast(lst.SelectedItem, DevInRef)
        currentId = If(item Is Nothing, "", item.Id)
        RefreshListenUIForCurrent()
    End Sub

    Private Sub chkListen_CheckedChanged(sender As Object, e As EventArgs) Handles chkListen.CheckedChanged
        If loading Then Exit Sub
        ApplyListenForCurrent()
    End Sub

    Private Sub lstOut_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstOut.SelectedIndexChanged
        If loading Then Exit Sub
        ApplyListenForCurrent()
    End Sub

    ''' <summary>
    ''' Writes the checkbox and output choice to the current device, then updates the cache, list
    ''' mark, status, tray text and tray menu; with no device selected nothing is written.
    ''' </summary>
    Private Sub ApplyListenForCurrent()
        If String.IsNullOrEmpty(currentId) Then Exit Sub
        Dim outItem = TryCast(lstOut.SelectedItem, DevRef)
        Dim isOn = chkListen.Checked
        Try
            ' The default entry, or no selection in lstOut, passes "" as the target.
            ApplyListenSettings(currentId, isOn, If(outItem Is Nothing, "", outItem.Id))
            listenOnMap(currentId) = isOn
            UpdateListenMarkForInput(currentId, isOn)
            UpdateStatusForCurrent()
            UpdateTrayText()
            UpdateToggleMenuText(isOn)
        Catch ex As Exception
            MessageBox.Show(T("error.write_settings_failed", "設定の書き込みに失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After a failed write the lists are reloaded so the controls show the device's real
            ' state again.
            SafeReloadDevices(T("error.write_settings_failed", "設定の書き込みに失敗しました。"))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current device's listen state and output back into chkListen and lstOut.
    ''' </summary>
    Private Sub RefreshListenUIForCurrent()
        ' loading is held while chkListen and lstOut are set, so their change handlers do not
        ' write the values just read back to the device.
        Dim prevLoading = loading
        loading = True
        Try
            ' An empty currentId disables the checkbox and leaves isOn False and outId "", which
            ' selects the default output entry.
            chkListen.Enabled = Not String.IsNullOrEmpty(currentId)
            Dim isOn = False
            Dim outId = ""
            If chkListen.Enabled Then
                isOn = QueryListenById(currentId)
                outId = QueryListenOutIdById(currentId)
                listenOnMap(currentId) = isOn
                UpdateListenMarkForInput(currentId, isOn)
            End If
            chkListen.Checked = isOn
            ' A target that is not among the listed outputs gives -1, and Math.Max turns it into
            ' 0, the default entry.
            lstOut.SelectedIndex = Math.Max(0, IndexOfDevice(lstOut, outId))
        Catch ex As Exception
            lblStatus.Text = T("error.read_settings_failed", "設定の読み取りに失敗しました。") & " " & ex.Message
            ' Finally still restores loading; the status, tray and menu updates below are skipped
            ' so the read error stays in the status label.
            Exit Sub
        Finally
            loading = prevLoading
        End Try
        UpdateStatusForCurrent()
        UpdateTrayText()
        UpdateToggleMenuText(chkListen.Checked)
    End Sub

    Private Sub UpdateStatusForCurrent()
        If String.IsNullOrEmpty(currentId) Then
            lblStatus.Text = T("notify.hotkey.no_recording_selected", "録音デバイスが選択されていません。")
            Exit Sub
        End If
        Dim outItem = TryCast(lstOut.SelectedItem, DevRef)
        ' For example, a device named Mic with listening on and the default output fills the three
        ' slots as Mic, ON and the default label.
        lblStatus.Text = String.Format(T("status.changed_listen_fmt", "[{0}] {1}（出力先：{2}）"),
                                       CurrentDeviceName(), If(chkListen.Checked, "ON", "OFF"),
                                       If(outItem Is Nothing, T("label.default", "既定"), outItem.Name))
    End Sub

    ''' <summary>
    ''' Updates the "● " mark on one recording entry; an unknown id or an unchanged state returns
    ''' without touching the list.
    ''' </summary>
    Private Sub UpdateListenMarkForInput(id As String, isOn As Boolean)
        Dim index = IndexOfDevice(lst, id)
        If index < 0 Then Exit Sub
        Dim item = CType(lst.Items(index), DevInRef)
        If item.Listening = isOn Then Exit Sub
        item.Listening = isOn
        ' Putting the item back redraws its text; the selection is kept.
        Dim prevLoading = loading
        loading = True
        Try
            Dim selected = lst.SelectedIndex
            ' Reassigning the same object makes the ListBox read its ToString again; loading stays
            ' set so the SelectedIndexChanged handler ignores the temporary change.
            lst.Items(index) = item
            lst.SelectedIndex = selected
        Finally
            loading = prevLoading
        End Try
    End Sub

    Private Function CurrentDeviceName() As String
        Dim index = IndexOfDevice(lst, currentId)
        Return If(index < 0, "", CType(lst.Items(index), DevRef).Name)
    End Function

    ''' <summary>
    ''' Returns the raw value of one property of the endpoint, or Nothing when the store lacks that
    ''' key.
    ''' </summary>
    Private Function ReadCaptureProperty(id As String, key As PropertyKey) As Object
        If enumr Is Nothing Then Throw New InvalidOperationException(T("error.no_enumerator", "オーディオデバイスを列挙できません。"))
        Using device = enumr.GetDevice(id)
            Dim store = device.Properties
            Return If(store.Contains(key), store(key).Value, Nothing)
        End Using
    End Function

    Private Function QueryListenById(id As String) As Boolean
        Dim value = ReadCaptureProperty(id, ListenEnabledKey)
        ' Anything but a Boolean True reads as off, including a missing property.
        Return TypeOf value Is Boolean AndAlso CBool(value)
    End Function

    Private Function QueryListenOutIdById(id As String) As String
        ' A missing or non-string value becomes "", the same id as lstOut's default entry.
        Return If(TryCast(ReadCaptureProperty(id, ListenTargetKey), String), "")
    End Function

    ''' <summary>
    ''' Writes both listen properties of a capture endpoint; throws on failure.
    ''' </summary>
    Private Sub ApplyListenSettings(id As String, enabled As Boolean, outId As String)
        ' The target is written before the flag; if the first write throws, the on/off state is
        ' left as it was.
        PolicyConfig.SetEndpointPropertyValue(id, ListenTargetKey, If(outId, ""))
        PolicyConfig.SetEndpointPropertyValue(id, ListenEnabledKey, enabled)
    End Sub

    ''' <summary>
    ''' Returns False with muted False for an empty id, no enumerator or any exception, so callers
    ''' can tell a failed read from an unmuted device.
    ''' </summary>
    Private Function TryGetEndpointMuteById(id As String, ByRef muted As Boolean) As Boolean
        muted = False
        If String.IsNullOrEmpty(id) OrElse enumr Is Nothing Then Return False
        Try
            Using device = enumr.GetDevice(id)
                muted = device.AudioEndpointVolume.Mute
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function GetEndpointMuteByIdSafe(id As String) As Boolean
        Dim muted As Boolean
        ' A failed read counts as unmuted, so a toggle on such a device tries to mute it.
        Return TryGetEndpointMuteById(id, muted) AndAlso muted
    End Function

    Private Sub SetEndpointMuteById(id As String, muted As Boolean)
        ' An empty id, such as lstOut's default entry, does nothing.
        If String.IsNullOrEmpty(id) OrElse enumr Is Nothing Then Exit Sub
        ' A failure is swallowed: callers read the state back.
        Try
            Using device = enumr.GetDevice(id)
                device.AudioEndpointVolume.Mute = muted
            End Using
        Catch
        End Try
    End Sub

    Private Function SelectedDeviceId(list As ListBox) As String
        Dim item = TryCast(list.SelectedItem, DevRef)
        Return If(item Is Nothing, "", item.Id)
    End Function

    Private Sub ToggleMuteFromRecording()
        Dim id = SelectedDeviceId(lst)
        ' Acts on the device selected in the recording list and flips the state read just before.
        If id <> "" Then SetEndpointMuteById(id, Not GetEndpointMuteByIdSafe(id))
    End Sub

    Private Sub ToggleMuteFromPlayback()
        Dim id = SelectedDeviceId(lstOut)
        ' With the default playback entry selected the id is "" and nothing is toggled.
        If id <> "" Then SetEndpointMuteById(id, Not GetEndpointMuteByIdSafe(id))
    End Sub

    Private Function GetDefaultEndpointId(flow As DataFlow, role As ERole) As String
        If enumr Is Nothing Then Return ""
        Try
            ' ERole uses the same numbers as NAudio's Role, so the cast keeps the meaning.
            Using device = enumr.GetDefaultAudioEndpoint(flow, CType(role, Role))
                Return If(device Is Nothing, "", device.ID)
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sets the device as default for each given role in turn; if one call throws, later roles are
    ''' skipped and only the error box is shown, not the success status.
    ''' </summary>
    Private Sub SetDefaultEndpoint(id As String, ParamArray roles As ERole())
        If String.IsNullOrEmpty(id) Then Exit Sub
        Try
            For Each role In roles
                PolicyConfig.SetDefaultEndpoint(id, role)
            Next
            lblStatus.Text = T("status.default_changed", "既定のデバイスを変更しました。")
        Catch ex As Exception
            MessageBox.Show(T("error.set_default_failed", "既定のデバイスの変更に失敗しました。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OnRecDefaultOnly(sender As Object, e As EventArgs)
        ' Console and Multimedia together, leaving the Communications default as it is.
        SetDefaultEndpoint(SelectedDeviceId(lst), ERole.Console, ERole.Multimedia)
    End Sub

    Private Sub OnRecDefaultComm(sender As Object, e As EventArgs)
        SetDefaultEndpoint(SelectedDeviceId(lst), ERole.Communications)
    End Sub

    Private Sub OnPlayDefaultOnly(sender As Object, e As EventArgs)
        SetDefaultEndpoint(SelectedDeviceId(lstOut), ERole.Console, ERole.Multimedia)
    End Sub

    Private Sub OnPlayDefaultComm(sender As Object, e As EventArgs)
        SetDefaultEndpoint(SelectedDeviceId(lstOut), ERole.Communications)
    End Sub

    Private Sub StartProcessSafe(fileName As String, arguments As String)
        Try
            ' UseShellExecute = False starts the named executable directly with the arguments as
            ' given.
            Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})
        Catch ex As Exception
            MessageBox.Show(T("error.open_properties_failed", "プロパティを開けませんでした。") & vbCrLf & ex.Message, T("error.title", "エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OpenEndpointSettings(id As String)
        ' explorer.exe is given an ms-settings URI that carries the endpoint id; the default
        ' playback entry has no id and opens nothing.
        If id <> "" Then StartProcessSafe("explorer.exe", "ms-settings:sound-properties?endpointId=" & id)
    End Sub

    Private Sub OnRecOpenProperties(sender As Object, e As EventArgs)
        OpenEndpointSettings(SelectedDeviceId(lst))
    End Sub

    Private Sub OnPlayOpenProperties(sender As Object, e As EventArgs)
        OpenEndpointSettings(SelectedDeviceId(lstOut))
    End Sub

    ' The Sound control panel opens on its Recording (1) or Playback (0) tab.
    Private Sub OnRecOpenPropertiesControlPanel(sender As Object, e As EventArgs)
        StartProcessSafe("control.exe", "mmsys.cpl,,1")
    End Sub

    Private Sub OnPlayOpenPropertiesControlPanel(sender As Object, e As EventArgs)
        StartProcessSafe("control.exe", "mmsys.cpl,,0")
    End Sub
End Class
