''' <summary>
''' Lets the user pick one of four actions and record a modifier-plus-key hotkey for it, keeping
''' results in four HotKeySpec properties that start from the constructor values. Selecting a row or
''' rebuilding the list resets the editor; clicking or entering the shortcut box, or double-clicking
''' a row, starts capture, where the form-level KeyDown handler turns the next key with a modifier
''' into a pending hotkey. Assign writes the pending value into the selected action's property and
''' Clear empties it, both rebuilding the list. captureMode, currentTarget and pendingHotKey are
''' shared by all handlers, and StopCapture restores the dialog buttons BeginCapture removes.
''' </summary>
Friend Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' None has no row in the list and GetHotKey returns an empty spec for it; the other four each
    ''' map to one property and one list row.
    ''' </summary>
    Private Enum CaptureTarget
        None
        Listen
        MuteRec
        MutePlay
        ShowForm
    End Enum

    Private captureMode As Boolean = False
    Private currentTarget As CaptureTarget = CaptureTarget.Listen
    ''' <summary>
    ''' Key captured but not yet assigned; empty means nothing is waiting, which disables Assign and
    ''' makes the editor show the stored hotkey.
    ''' </summary>
    Private pendingHotKey As Form1.HotKeySpec = Form1.HotKeySpec.Empty
    Private uiLang As String = "ja"

    Private lvActions As ListView
    Private tbShortcut As TextBox
    Private infoLabel As Label
    Private btnAssign As Button
    Private btnClear As Button
    Private btnOk As Button
    Private btnCancel As Button

    Friend Property HotKeyListen As Form1.HotKeySpec
    Friend Property HotKeyMuteRec As Form1.HotKeySpec
    Friend Property HotKeyMutePlay As Form1.HotKeySpec
    Friend Property HotKeyShowForm As Form1.HotKeySpec

    ''' <summary>
    ''' Dialog buttons saved by BeginCapture and restored by StopCapture; Nothing means none are
    ''' saved.
    ''' </summary>
    Private prevAcceptButton As IButtonControl = Nothing
    Private prevCancelButton As IButtonControl = Nothing

    Friend Sub New(curListen As Form1.HotKeySpec, curMuteRec As Form1.HotKeySpec, curMutePlay As Form1.HotKeySpec, curShowForm As Form1.HotKeySpec, Optional uiLangCode As String = "ja")
        uiLang = If(String.Equals(uiLangCode, "en", StringComparison.OrdinalIgnoreCase), "en", "ja")
        Me.HotKeyListen = curListen
        Me.HotKeyMuteRec = curMuteRec
        Me.HotKeyMutePlay = curMutePlay
        Me.HotKeyShowForm = curShowForm

        Me.Text = S("ホットキー設定", "Hotkey Settings")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        ' KeyPreview lets the form's KeyDown handler see keys typed while the read-only shortcut
        ' box has focus.
        Me.KeyPreview = True
        Me.ClientSize = New Size(680, 360)

        Dim root As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(14, 12, 14, 8)
        }

        lvActions = New ListView With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .HideSelection = False,
            .MultiSelect = False,
            .GridLines = False
        }
        lvActions.Columns.Add(S("項目", "Action"), 390, HorizontalAlignment.Left)
        lvActions.Columns.Add(S("ショートカット", "Shortcut"), 210, HorizontalAlignment.Left)
        AddHandler lvActions.SelectedIndexChanged, AddressOf OnActionSelectionChanged
        AddHandler lvActions.DoubleClick, Sub() BeginCapture()

        Dim bottom As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 96,
            .Padding = New Padding(0, 10, 0, 0)
        }

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 4,
            .RowCount = 2,
            .Height = 62
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))

        Dim lblNew As New Label With {
            .Text = S("新しいショートカット", "New shortcut"),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft
        }

        tbShortcut = New TextBox With {
            .ReadOnly = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .TextAlign = HorizontalAlignment.Center,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 4, 8, 2)
        }
        ' Click and Enter can both fire for one mouse click, so BeginCapture may run twice; its
        ' saved-button guards keep the first saved buttons.
        AddHandler tbShortcut.Click, Sub() BeginCapture()
        AddHandler tbShortcut.Enter, Sub() BeginCapture()

        btnAssign = New Button With {
            .Text = S("割り当て", "Assign"),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 6, 2)
        }
        AddHandler btnAssign.Click, AddressOf OnAssignClick

        btnClear = New Button With {
            .Text = S("クリア", "Clear"),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 2)
        }
        AddHandler btnClear.Click, AddressOf OnClearClick

        infoLabel = New Label With {
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = SystemColors.GrayText
        }

        layout.Controls.Add(lblNew, 0, 0)
        layout.Controls.Add(tbShortcut, 1, 0)
        layout.Controls.Add(btnAssign, 2, 0)
        layout.Controls.Add(btnClear, 3, 0)
        layout.Controls.Add(infoLabel, 0, 1)
        layout.SetColumnSpan(infoLabel, 4)

        bottom.Controls.Add(layout)

        Dim buttonPanel As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .Padding = New Padding(12, 4, 12, 10)
        }
        btnOk = New Button With {
            .Text = "OK",
            .Width = 90,
            .Height = 28,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        btnCancel = New Button With {
            .Text = S("キャンセル", "Cancel"),
            .Width = 90,
            .Height = 28,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        ' Buttons are placed by hand on each resize, 12 pixels from the right edge, 8 pixels apart
        ' and at top 4; with the panel 680 wide, Cancel.Left is 680 - 90 - 12 = 578 and OK.Left is
        ' 578 - 90 - 8 = 480.
        AddHandler buttonPanel.Resize, Sub()
                                           btnCancel.Left = buttonPanel.ClientSize.Width - btnCancel.Width - 12
                                           btnOk.Left = btnCancel.Left - btnOk.Width - 8
                                           btnOk.Top = 4
                                           btnCancel.Top = 4
                                       End Sub
        buttonPanel.Controls.Add(btnOk)
        buttonPanel.Controls.Add(btnCancel)

        ' Each fill control is added before its bottom-docked sibling, here and in root below, so
        ' the bottom panels are laid out first and the fill controls get the remaining space.
        Me.Controls.Add(root)
        Me.Controls.Add(buttonPanel)
        root.Controls.Add(lvActions)
        root.Controls.Add(bottom)

        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel

        ' The properties already hold every Assign or Clear made so far even when Cancel is
        ' pressed, so DialogResult tells the caller whether to use them; a pending key never
        ' assigned is dropped.
        AddHandler btnOk.Click, Sub(sender, e)
                                    DialogResult = DialogResult.OK
                                    Close()
                                End Sub
        AddHandler btnCancel.Click, Sub(sender, e)
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub
        AddHandler Me.KeyDown, AddressOf SettingsForm_KeyDown

        RefreshActionList(CaptureTarget.Listen)
    End Sub

    Private Function S(ja As String, en As String) As String
        Return If(String.Equals(uiLang, "en", StringComparison.OrdinalIgnoreCase), en, ja)
    End Function

    ''' <summary>
    ''' Keeps the HotKeySpec display text, but in English replaces the Japanese unassigned
    ''' placeholder with "(Unassigned)", and shows a localized "(None)" for a blank or
    ''' whitespace-only result.
    ''' </summary>
    Private Function DisplayHotKey(spec As Form1.HotKeySpec) As String
        Dim display As String = spec.ToDisplayString()
        If String.Equals(uiLang, "en", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(display, "(未登録)", StringComparison.Ordinal) Then
            Return "(Unassigned)"
        End If
        Return If(String.IsNullOrWhiteSpace(display), S("(なし)", "(None)"), display)
    End Function

    Private Function CurrentHotKeyLabel(spec As Form1.HotKeySpec) As String
        ' An empty spec yields the bare unassigned word; otherwise the text goes through
        ' DisplayHotKey, so the same placeholders apply.
        If spec.IsEmpty() Then Return S("未登録", "Unassigned")
        Return String.Format(S("現在のホットキー: {0}", "Current shortcut: {0}"), DisplayHotKey(spec))
    End Function

    Private Function GetHotKey(target As CaptureTarget) As Form1.HotKeySpec
        Select Case target
            Case CaptureTarget.Listen
                Return HotKeyListen
            Case CaptureTarget.MuteRec
                Return HotKeyMuteRec
            Case CaptureTarget.MutePlay
                Return HotKeyMutePlay
            Case CaptureTarget.ShowForm
                Return HotKeyShowForm
            Case Else
                ' Reached only for None, which no list row carries.
                Return Form1.HotKeySpec.Empty
        End Select
    End Function

    Private Sub SetHotKey(target As CaptureTarget, spec As Form1.HotKeySpec)
        Select Case target
            Case CaptureTarget.Listen
                HotKeyListen = spec
            Case CaptureTarget.MuteRec
                HotKeyMuteRec = spec
            Case CaptureTarget.MutePlay
                HotKeyMutePlay = spec
            Case CaptureTarget.ShowForm
                HotKeyShowForm = spec
        End Select
    End Sub

    ''' <summary>
    ''' Set while RefreshActionList rebuilds the rows so the selection events raised by clearing and
    ''' reselecting are ignored.
    ''' </summary>
    Private refreshingList As Boolean = False

    Private Sub RefreshActionList(selectTarget As CaptureTarget)
        refreshingList = True
        Try
            lvActions.BeginUpdate()
            lvActions.Items.Clear()
            AddActionItem(CaptureTarget.Listen, S("このデバイスで聴く", "Listen to this device"))
            AddActionItem(CaptureTarget.MuteRec, S("既定の録音デバイスをミュート", "Mute default recording device"))
            AddActionItem(CaptureTarget.MutePlay, S("既定の再生デバイスをミュート", "Mute default playback device"))
            AddActionItem(CaptureTarget.ShowForm, S("タスクトレイから復帰", "Restore from tray"))

            For Each item As ListViewItem In lvActions.Items
                ' Tags hold the CaptureTarget each row was built with, so the row matching
                ' selectTarget is selected and focused; for None no row matches and nothing is
                ' selected.
                If CType(item.Tag, CaptureTarget) = selectTarget Then
                    item.Selected = True
                    item.Focused = True
                    Exit For
                End If
            Next
        Finally
            ' Runs even if building a row throws, so the list is not left suspended and the
            ' selection handler is not left muted.
            lvActions.EndUpdate()
            refreshingList = False
        End Try

        ' Set here rather than through the muted selection handler; any pending key and any
        ' capture in progress are discarded before the editor is redrawn.
        currentTarget = selectTarget
        pendingHotKey = Form1.HotKeySpec.Empty
        StopCapture()
        UpdateEditor()
    End Sub

    Private Sub AddActionItem(target As CaptureTarget, label As String)
        Dim item As New ListViewItem(label) With {.Tag = target}
        item.SubItems.Add(DisplayHotKey(GetHotKey(target)))
        lvActions.Items.Add(item)
    End Sub

    Private Sub OnActionSelectionChanged(sender As Object, e As EventArgs)
        ' Also skips the moment when the old row has been deselected and no row is selected yet.
        If refreshingList OrElse lvActions.SelectedItems.Count = 0 Then Return
        currentTarget = CType(lvActions.SelectedItems(0).Tag, CaptureTarget)
        pendingHotKey = Form1.HotKeySpec.Empty
        StopCapture()
        UpdateEditor()
    End Sub

    Private Sub UpdateEditor()
        ' With a pending key the box shows it, otherwise the stored hotkey; Assign needs a pending
        ' key and Clear needs a stored one.
        Dim current As Form1.HotKeySpec = GetHotKey(currentTarget)
        tbShortcut.BackColor = Color.White
        tbShortcut.Text = If(pendingHotKey.IsEmpty(), DisplayHotKey(current), DisplayHotKey(pendingHotKey))
        btnAssign.Enabled = Not pendingHotKey.IsEmpty()
        btnClear.Enabled = Not current.IsEmpty()
        infoLabel.ForeColor = SystemColors.GrayText
        infoLabel.Text = CurrentHotKeyLabel(current)
    End Sub

    Private Sub BeginCapture()
        captureMode = True
        ' Only the first call in a capture saves the buttons; a second call would otherwise save
        ' Nothing and lose them.
        If prevAcceptButton Is Nothing Then prevAcceptButton = Me.AcceptButton
        If prevCancelButton Is Nothing Then prevCancelButton = Me.CancelButton
        ' Removing the dialog buttons keeps Enter and Escape from closing the form while a key is
        ' being recorded, so they reach SettingsForm_KeyDown instead.
        Me.AcceptButton = Nothing
        Me.CancelButton = Nothing
        tbShortcut.BackColor = Color.LightYellow
        tbShortcut.Text = S("入力待ち...", "Waiting...")
        infoLabel.ForeColor = Color.Blue
        infoLabel.Text = S("入力中", "Recording")
        ' When focus was elsewhere this raises tbShortcut.Enter, which calls BeginCapture again
        ' with the saved buttons kept by the guards above.
        tbShortcut.Focus()
    End Sub

    Private Sub StopCapture()
        captureMode = False
        ' Restores only if BeginCapture saved something, so StopCapture can be called with no
        ' capture running, as RefreshActionList does.
        If prevAcceptButton IsNot Nothing Then
            Me.AcceptButton = prevAcceptButton
            prevAcceptButton = Nothing
        End If
        If prevCancelButton IsNot Nothing Then
            Me.CancelButton = prevCancelButton
            prevCancelButton = Nothing
        End If
    End Sub

    Private Sub OnAssignClick(sender As Object, e As EventArgs)
        ' An empty spec is never written as an assignment; removing a hotkey goes through
        ' OnClearClick instead.
        If pendingHotKey.IsEmpty() Then
            infoLabel.ForeColor = Color.DarkRed
            infoLabel.Text = S("ショートカット未入力", "No shortcut entered")
            Return
        End If
        SetHotKey(currentTarget, pendingHotKey)
        ' Rebuilding shows the new shortcut in its row, keeps the same action selected and empties
        ' pendingHotKey.
        RefreshActionList(currentTarget)
    End Sub

    Private Sub OnClearClick(sender As Object, e As EventArgs)
        SetHotKey(currentTarget, Form1.HotKeySpec.Empty)
        pendingHotKey = Form1.HotKeySpec.Empty
        RefreshActionList(currentTarget)
    End Sub

    Private Sub SettingsForm_KeyDown(sender As Object, e As KeyEventArgs)
        ' Outside capture mode keys are left alone, so the dialog's Enter and Escape work
        ' normally.
        If Not captureMode Then Return
        e.SuppressKeyPress = True
        ' Escape leaves capture and drops any pending key, returning the editor to the stored
        ' hotkey.
        If e.KeyCode = Keys.Escape Then
            StopCapture()
            pendingHotKey = Form1.HotKeySpec.Empty
            UpdateEditor()
            Return
        End If
        ' A lone Ctrl, Shift or Alt press is ignored so capture keeps waiting while the user holds
        ' modifiers before the main key.
        If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.Menu Then
            Return
        End If
        ' Modifier bits are Alt = 1, Ctrl = 2, Shift = 4; Ctrl+Shift+K gives mods 6 with key code
        ' CInt(Keys.K) = 75.
        Dim mods As Integer = 0
        If e.Control Then mods = mods Or 2
        If e.Alt Then mods = mods Or 1
        If e.Shift Then mods = mods Or 4
        ' A key without any modifier is rejected and capture stays on for another try.
        If mods = 0 Then
            infoLabel.ForeColor = Color.DarkRed
            infoLabel.Text = S("修飾キーが必要です", "Modifier key required")
            Return
        End If
        pendingHotKey = New Form1.HotKeySpec(mods, CInt(e.KeyCode))
        ' Capture ends after one valid combination; the box shows it and Assign is enabled, but
        ' the action's property changes only when Assign is clicked.
        StopCapture()
        tbShortcut.BackColor = Color.White
        tbShortcut.Text = DisplayHotKey(pendingHotKey)
        btnAssign.Enabled = True
        infoLabel.ForeColor = SystemColors.GrayText
        infoLabel.Text = S("割り当て待ち", "Ready to assign")
    End Sub
End Class
