''' <summary>
''' Builds a modal dialog for two startup options and returns the user's choices through properties,
''' plus a small record pairing a file name and display name with a hotkey. The constructor seeds
''' LaunchAtStartup and StartMinimized and copies them into the check boxes. Only the OK handler
''' copies the check box states back, so after Cancel or closing the window the properties still
''' hold the constructor values. Every caption goes through S, which picks Japanese or English text
''' from the language fixed in the constructor.
''' </summary>
Friend Class AppSettingsForm
    Inherits Form

    Private uiLang As String = "ja"
    Private chkLaunchAtStartup As CheckBox
    Private chkStartMinimized As CheckBox
    Private btnOk As Button
    Private btnCancel As Button

    Friend Property LaunchAtStartup As Boolean
    Friend Property StartMinimized As Boolean

    Friend Sub New(curLaunchAtStartup As Boolean, curStartMinimized As Boolean, Optional uiLangCode As String = "ja")
        ' Any code other than "en" in any letter case, including Nothing, falls back to "ja"; for
        ' example "EN" gives "en" and "fr" gives "ja".
        uiLang = If(String.Equals(uiLangCode, "en", StringComparison.OrdinalIgnoreCase), "en", "ja")
        LaunchAtStartup = curLaunchAtStartup
        StartMinimized = curStartMinimized

        Me.Text = S("設定", "Settings")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(430, 190)

        Dim root As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(14, 12, 14, 8)
        }

        Dim grpStartup As New GroupBox With {
            .Text = S("起動", "Startup"),
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12, 16, 12, 10)
        }

        Dim chkLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        ' Two fixed 34-pixel rows, one per check box, matching the row indexes used when the boxes
        ' are added below.
        chkLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        chkLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))

        chkLaunchAtStartup = New CheckBox With {
            .Text = S("Windows起動時に起動", "Start with Windows"),
            .Checked = LaunchAtStartup,
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        chkStartMinimized = New CheckBox With {
            .Text = S("起動時に最小化して起動", "Start minimized"),
            .Checked = StartMinimized,
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        chkLayout.Controls.Add(chkLaunchAtStartup, 0, 0)
        chkLayout.Controls.Add(chkStartMinimized, 0, 1)
        grpStartup.Controls.Add(chkLayout)

        Dim buttonPanel As New FlowLayoutPanel With {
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
        ' With right-to-left flow the first control added sits at the far right, so Cancel ends up
        ' rightmost with OK to its left.
        buttonPanel.Controls.Add(btnCancel)
        buttonPanel.Controls.Add(btnOk)

        root.Controls.Add(grpStartup)
        ' The fill panel is added before the bottom-docked button row; WinForms docks later-added
        ' controls first, so the button row claims the bottom 46 pixels and the fill panel takes
        ' what remains.
        Me.Controls.Add(root)
        Me.Controls.Add(buttonPanel)

        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel

        AddHandler btnOk.Click,
            Sub(sender, e)
                LaunchAtStartup = chkLaunchAtStartup.Checked
                StartMinimized = chkStartMinimized.Checked
                DialogResult = DialogResult.OK
                Close()
            End Sub

        AddHandler btnCancel.Click,
            Sub(sender, e)
                DialogResult = DialogResult.Cancel
                Close()
            End Sub
    End Sub

    Private Function S(ja As String, en As String) As String
        Return If(String.Equals(uiLang, "en", StringComparison.OrdinalIgnoreCase), en, ja)
    End Function
End Class

Friend NotInheritable Class ProfileShortcutItem
    Friend ReadOnly FileName As String
    Friend ReadOnly DisplayName As String

    Friend Property HotKey As Form1.HotKeySpec

    Friend Sub New(fileNameArg As String, displayNameArg As String, hotKeyArg As Form1.HotKeySpec)
        ' Nothing arguments are stored as empty strings, so readers of FileName and DisplayName
        ' never see Nothing; HotKey stays settable after construction while the names are
        ' read-only.
        FileName = If(fileNameArg, "")
        DisplayName = If(displayNameArg, "")
        HotKey = hotKeyArg
    End Sub
End Class
