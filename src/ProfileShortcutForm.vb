''' <summary>
''' Runs a modal dialog for giving each profile a keyboard shortcut, working on the
''' ProfileShortcutItem list passed in and exposed again through ProfileItems. The user picks a
''' profile in the list, starts capture by double-clicking the list or clicking the text box, and
''' presses a key combination. The form-level KeyDown handler turns that combination into a pending
''' HotKeySpec. Assign checks it against every other profile and writes it to the profile, and Clear
''' empties the profile's shortcut; both then rebuild the list. The form keeps no undo copy, so the
''' caller uses DialogResult to decide whether to keep the changed items.
''' </summary>
Friend Class ProfileShortcutForm
    Inherits Form

    Private uiLang As String = "ja"
    ''' <summary>
    ''' Holds the profiles shown in the list; Assign and Clear set HotKey on these items, and
    ''' ProfileItems returns this same list object.
    ''' </summary>
    Private ReadOnly profiles As New List(Of ProfileShortcutItem)

    Private captureMode As Boolean = False
    ''' <summary>
    ''' The combination captured but not yet assigned; Empty means the text box shows the profile's
    ''' saved shortcut.
    ''' </summary>
    Private pendingHotKey As Form1.HotKeySpec = Form1.HotKeySpec.Empty
    ''' <summary>
    ''' The last profile worked on, kept so that a click on empty list space, which clears the
    ''' selection, does not lose the editing target.
    ''' </summary>
    Private currentProfile As ProfileShortcutItem = Nothing

    Private lvProfiles As ListView
    Private tbShortcut As TextBox
    Private infoLabel As Label

    Private btnAssign As Button
    Private btnClear As Button
    Private btnOk As Button
    Private btnCancel As Button

    ''' <summary>
    ''' While capture is running, the form's Accept and Cancel buttons are parked here so that Enter
    ''' and Escape reach the KeyDown handler instead of closing the dialog.
    ''' </summary>
    Private prevAcceptButton As IButtonControl = Nothing
    Private prevCancelButton As IButtonControl = Nothing

    ''' <summary>
    ''' Set while the list is rebuilt so that the selection events raised by Clear and re-selecting
    ''' do not reset the pending key or stop capture.
    ''' </summary>
    Private refreshingList As Boolean = False

    Friend ReadOnly Property ProfileItems As List(Of ProfileShortcutItem)
        Get
            Return profiles
        End Get
    End Property

    Friend Sub New(profileItems As IEnumerable(Of ProfileShortcutItem), Optional uiLangCode As String = "ja")
        ' Any code other than "en" (ignoring case), including Nothing, falls back to Japanese.
        uiLang = If(String.Equals(uiLangCode, "en", StringComparison.OrdinalIgnoreCase), "en", "ja")
        If profileItems IsNot Nothing Then
            profiles.AddRange(profileItems)
        End If

        Me.Text = S("プロファイルショートカット", "Profile Shortcuts")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        ' Lets the form's KeyDown handler see keys before the focused text box does, which capture
        ' depends on.
        Me.KeyPreview = True
        Me.ClientSize = New Size(680, 360)

        Dim content = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(14, 12, 14, 8)
        }

        lvProfiles = New ListView With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .HideSelection = False,
            .MultiSelect = False,
            .GridLines = False
        }
        lvProfiles.Columns.Add(S("プロファイル", "Profile"), 410, HorizontalAlignment.Left)
        lvProfiles.Columns.Add(S("ショートカット", "Shortcut"), 210, HorizontalAlignment.Left)
        AddHandler lvProfiles.SelectedIndexChanged, AddressOf OnProfileSelectionChanged
        ' Double-clicking a row starts capture for the profile it selects.
        AddHandler lvProfiles.DoubleClick, Sub() BeginCapture()

        Dim editorHost = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 96,
            .Padding = New Padding(0, 10, 0, 0)
        }

        Dim editorGrid = New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 4,
            .RowCount = 2,
            .Height = 62
        }
        editorGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        editorGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        editorGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        editorGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        editorGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        editorGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))

        Dim lblShortcut = New Label With {
            .Text = S("新しいショートカット", "New shortcut"),
            .Dock = DockStyle.Fill,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        }

        tbShortcut = New TextBox With {
            .ReadOnly = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .TextAlign = HorizontalAlignment.Center,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 4, 8, 2)
        }
        AddHandler tbShortcut.Click, Sub() BeginCapture()
        ' Click and Enter can both fire for the same mouse click, so BeginCapture must tolerate
        ' running twice in a row.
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
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .ForeColor = SystemColors.GrayText
        }

        editorGrid.Controls.Add(lblShortcut, 0, 0)
        editorGrid.Controls.Add(tbShortcut, 1, 0)
        editorGrid.Controls.Add(btnAssign, 2, 0)
        editorGrid.Controls.Add(btnClear, 3, 0)
        editorGrid.Controls.Add(infoLabel, 0, 1)
        editorGrid.SetColumnSpan(infoLabel, 4)
        editorHost.Controls.Add(editorGrid)

        Dim buttonsPanel = New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .Padding = New Padding(12, 4, 12, 10),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
        }

        btnOk = New Button With {
            .Text = "OK",
            .Width = 90,
            .Height = 28,
            .Margin = New Padding(8, 0, 0, 0)
        }

        btnCancel = New Button With {
            .Text = S("キャンセル", "Cancel"),
            .Width = 90,
            .Height = 28,
            .Margin = New Padding(0)
        }

        ' With right-to-left flow, the first control added sits rightmost, so Cancel ends up to
        ' the right of OK.
        buttonsPanel.Controls.Add(btnCancel)
        buttonsPanel.Controls.Add(btnOk)

        ' Docked controls are laid out starting from the last one added, so the bottom button
        ' panel takes its space first and the Fill panel, added first, gets what remains; the same
        ' holds for the list and editorHost below.
        Me.Controls.Add(content)
        Me.Controls.Add(buttonsPanel)

        content.Controls.Add(lvProfiles)
        content.Controls.Add(editorHost)

        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel

        AddHandler btnOk.Click, Sub(sender, e)
                                     Me.DialogResult = DialogResult.OK
                                     Me.Close()
                                 End Sub
        AddHandler btnCancel.Click, Sub(sender, e)
                                         Me.DialogResult = DialogResult.Cancel
                                         Me.Close()
                                     End Sub

        AddHandler Me.KeyDown, AddressOf ProfileShortcutForm_KeyDown

        ' Nothing selects the first profile; UpdateEditor then fills the editor row from that
        ' selection.
        RefreshProfileList(Nothing)
        UpdateEditor()
    End Sub

    Private Function S(ja As String, en As String) As String
        Return If(String.Equals(uiLang, "en", StringComparison.OrdinalIgnoreCase), en, ja)
    End Function

    Private Function DisplayHotKey(spec As Form1.HotKeySpec) As String
        Dim text = spec.ToDisplayString()
        ' Only in English mode, an exact match on this Japanese text is replaced; a blank display
        ' string becomes "(None)" in either language.
        If String.Equals(uiLang, "en", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(text, "(未登録)", StringComparison.Ordinal) Then
            Return "(Unassigned)"
        End If
        Return If(String.IsNullOrWhiteSpace(text), S("(なし)", "(None)"), text)
    End Function

    Private Function CurrentHotKeyLabel(spec As Form1.HotKeySpec) As String
        If spec.IsEmpty() Then
            Return S("未登録", "Unassigned")
        End If
        Return String.Format(S("現在のホットキー: {0}", "Current shortcut: {0}"), DisplayHotKey(spec))
    End Function

    Private Function SameHotKey(a As Form1.HotKeySpec, b As Form1.HotKeySpec) As Boolean
        ' An empty spec never matches anything, so profiles without a shortcut never conflict with
        ' each other.
        If a.IsEmpty() OrElse b.IsEmpty() Then Return False
        Return a.Modifiers = b.Modifiers AndAlso a.KeyCode = b.KeyCode
    End Function

    Private Function GetSelectedProfile() As ProfileShortcutItem
        If lvProfiles.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(lvProfiles.SelectedItems(0).Tag, ProfileShortcutItem)
    End Function

    ''' <summary>
    ''' Prefers the live list selection and records it, otherwise returns the remembered profile,
    ''' which can be Nothing when the list is empty.
    ''' </summary>
    Private Function GetCurrentProfile() As ProfileShortcutItem
        Dim selected = GetSelectedProfile()
        If selected IsNot Nothing Then currentProfile = selected
        Return currentProfile
    End Function

    ''' <summary>
    ''' Skips the profile being edited, matched by file name ignoring case, so a profile can be
    ''' given its own current key again. For example, if A holds Ctrl+F1 and B is edited with
    ''' Ctrl+F1 pending, A is returned.
    ''' </summary>
    Private Function FindDuplicateProfile(spec As Form1.HotKeySpec, excludedFileName As String) As ProfileShortcutItem
        If spec.IsEmpty() Then Return Nothing
        For Each item In profiles
            If String.Equals(item.FileName, excludedFileName, StringComparison.OrdinalIgnoreCase) Then Continue For
            If SameHotKey(spec, item.HotKey) Then Return item
        Next
        Return Nothing
    End Function

    Private Sub RefreshProfileList(selectFileName As String)
        refreshingList = True
        lvProfiles.BeginUpdate()
        Try
            lvProfiles.Items.Clear()
            Dim selectedLvi As ListViewItem = Nothing

            For Each profile In profiles
                Dim lvi = New ListViewItem(profile.DisplayName) With {
                    .Tag = profile
                }
                lvi.SubItems.Add(DisplayHotKey(profile.HotKey))
                lvProfiles.Items.Add(lvi)

                ' Takes the first profile whose file name matches, or the first profile of all
                ' when selectFileName is empty.
                If selectedLvi Is Nothing Then
                    If String.IsNullOrEmpty(selectFileName) OrElse String.Equals(profile.FileName, selectFileName, StringComparison.OrdinalIgnoreCase) Then
                        selectedLvi = lvi
                    End If
                End If
            Next

            ' When no name matched, for example after a rename, the selection falls back to the
            ' first row.
            If selectedLvi Is Nothing AndAlso lvProfiles.Items.Count > 0 Then
                selectedLvi = lvProfiles.Items(0)
            End If

            If selectedLvi IsNot Nothing Then
                selectedLvi.Selected = True
                selectedLvi.Focused = True
                selectedLvi.EnsureVisible()
                ' Syncs currentProfile directly, because the selection handler is muted while
                ' refreshingList is set.
                currentProfile = TryCast(selectedLvi.Tag, ProfileShortcutItem)
            Else
                currentProfile = Nothing
            End If
        Finally
            lvProfiles.EndUpdate()
            refreshingList = False
        End Try
    End Sub

    Private Sub OnProfileSelectionChanged(sender As Object, e As EventArgs)
        ' Clicking empty space clears the selection. That case is ignored, so the remembered
        ' profile stays current.
        If refreshingList OrElse lvProfiles.SelectedItems.Count = 0 Then Return
        currentProfile = GetSelectedProfile()
        pendingHotKey = Form1.HotKeySpec.Empty
        StopCapture()
        UpdateEditor()
    End Sub

    ''' <summary>
    ''' Resets the capture colours and shows the pending key if there is one, otherwise the saved
    ''' one. Assign is enabled only when a key is pending, and Clear only when the profile already
    ''' has a shortcut.
    ''' </summary>
    Private Sub UpdateEditor()
        tbShortcut.BackColor = Color.White
        infoLabel.ForeColor = SystemColors.GrayText

        Dim profile = GetCurrentProfile()
        If profile Is Nothing Then
            tbShortcut.Text = ""
            tbShortcut.Enabled = False
            btnAssign.Enabled = False
            btnClear.Enabled = False
            infoLabel.Text = S("プロファイルがありません", "No profiles")
            Return
        End If

        tbShortcut.Enabled = True
        tbShortcut.Text = If(pendingHotKey.IsEmpty(), DisplayHotKey(profile.HotKey), DisplayHotKey(pendingHotKey))
        btnAssign.Enabled = Not pendingHotKey.IsEmpty()
        btnClear.Enabled = Not profile.HotKey.IsEmpty()
        infoLabel.Text = CurrentHotKeyLabel(profile.HotKey)
    End Sub

    Private Sub BeginCapture()
        If GetCurrentProfile() Is Nothing Then Return
        captureMode = True
        ' Saves only when nothing is saved yet, so a second BeginCapture call does not overwrite
        ' the real buttons with the Nothing set by the first.
        If prevAcceptButton Is Nothing Then prevAcceptButton = Me.AcceptButton
        If prevCancelButton Is Nothing Then prevCancelButton = Me.CancelButton
        Me.AcceptButton = Nothing
        Me.CancelButton = Nothing
        tbShortcut.BackColor = Color.LightYellow
        tbShortcut.Text = S("入力待ち...", "Waiting...")
        infoLabel.ForeColor = Color.Blue
        infoLabel.Text = S("入力中", "Recording")
        ' Focus on the text box can raise its Enter event and call BeginCapture again, which the
        ' guards above make harmless.
        tbShortcut.Focus()
    End Sub

    ''' <summary>
    ''' Restores the parked buttons only if some were parked, so calling it when capture is not
    ''' running changes nothing.
    ''' </summary>
    Private Sub StopCapture()
        captureMode = False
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
        Dim profile = GetCurrentProfile()
        If profile Is Nothing Then Return

        If pendingHotKey.IsEmpty() Then
            infoLabel.ForeColor = Color.DarkRed
            infoLabel.Text = S("ショートカット未入力", "No shortcut entered")
            Return
        End If

        ' On a clash, nothing changes and the pending key stays, so the user can capture another
        ' combination.
        Dim duplicate = FindDuplicateProfile(pendingHotKey, profile.FileName)
        If duplicate IsNot Nothing Then
            infoLabel.ForeColor = Color.DarkRed
            infoLabel.Text = String.Format(S("既に「{0}」に割り当て済みです", "Already assigned to ""{0}"""), duplicate.DisplayName)
            Return
        End If

        profile.HotKey = pendingHotKey
        pendingHotKey = Form1.HotKeySpec.Empty
        StopCapture()
        ' Rebuilding rewrites the shortcut column and keeps the edited profile selected by its
        ' file name.
        RefreshProfileList(profile.FileName)
        UpdateEditor()
    End Sub

    Private Sub OnClearClick(sender As Object, e As EventArgs)
        Dim profile = GetCurrentProfile()
        If profile Is Nothing Then Return
        profile.HotKey = Form1.HotKeySpec.Empty
        pendingHotKey = Form1.HotKeySpec.Empty
        StopCapture()
        RefreshProfileList(profile.FileName)
        UpdateEditor()
    End Sub

    Private Sub ProfileShortcutForm_KeyDown(sender As Object, e As KeyEventArgs)
        If Not captureMode Then Return
        ' Every key is swallowed while capturing so the read-only text box gets no input.
        e.SuppressKeyPress = True

        ' Escape ends capture and drops any pending key; it only gets here because CancelButton
        ' was removed in BeginCapture.
        If e.KeyCode = Keys.Escape Then
            StopCapture()
            pendingHotKey = Form1.HotKeySpec.Empty
            UpdateEditor()
            Return
        End If

        ' A bare Ctrl, Shift or Alt press is ignored and capture goes on, so the user can hold
        ' modifiers before pressing the main key.
        If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.Menu Then
            Return
        End If

        ' Control adds 2, Alt adds 1 and Shift adds 4; for example, Ctrl+Shift+F5 gives mods 6
        ' with F5's key code.
        Dim mods As Integer = 0
        If e.Control Then mods = mods Or 2
        If e.Alt Then mods = mods Or 1
        If e.Shift Then mods = mods Or 4
        ' A key without modifiers is rejected, but capture stays on so the user can try again.
        If mods = 0 Then
            infoLabel.ForeColor = Color.DarkRed
            infoLabel.Text = S("修飾キーが必要です", "Modifier key required")
            Return
        End If

        pendingHotKey = New Form1.HotKeySpec(mods, CInt(e.KeyCode))
        ' Updates the editor directly instead of calling UpdateEditor, so the "Ready to assign"
        ' text is not replaced by the current-shortcut label.
        StopCapture()
        tbShortcut.BackColor = Color.White
        tbShortcut.Text = DisplayHotKey(pendingHotKey)
        btnAssign.Enabled = True
        infoLabel.ForeColor = SystemColors.GrayText
        infoLabel.Text = S("割り当て待ち", "Ready to assign")
    End Sub

End Class
