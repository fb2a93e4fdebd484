''' <summary>
''' Drives a shown Form1 over a fresh copy of the sample endpoints file and checks both its controls
''' and what the endpoints file holds afterwards. Listen settings are read back through ListenProp
''' as property ids 1 and 0 of the recording endpoint. The device menus are opened with real
''' right-clicks through xdotool. The commands those menus start are expected in a temporary file
''' that the test names through STUB_COMMAND_LOG.
''' </summary>
Public Class DeviceTests
    Inherits WindowTest

    <Fact>
    Public Sub ListenFollowsTheCheckboxAndTheOutputList()
        Dim form = StartForm()
        ' Checking the box writes True to property 1 and "" to property 0 while the output list is
        ' at index 0; picking output index 2 then stores Headphones' id in property 0.
        form.chkListen.Checked = True
        Assert.Equal(True, ListenProp(Mic, 1))
        Assert.Equal("", ListenProp(Mic, 0))
        form.lstOut.SelectedIndex = 2
        Assert.Equal(Headphones, ListenProp(Mic, 0))
        Assert.Equal("● マイク (USB Audio Device)", form.lst.Items(0).ToString())
        Assert.Equal("[マイク (USB Audio Device)] ON（出力先：ヘッドホン (USB Audio Device)）", form.lblStatus.Text)
        Assert.Equal("ToggleMicListen - マイク (USB Audio Device): ON", form.notifyIcon1.Text)
        Assert.Equal("聴くをOFFにする", form.miTrayToggle.Text)

        ' Selecting LineIn shows its own unchecked box and output index 0, and going back to index
        ' 0 restores Mic's checked box and output index 2, so both are reloaded per device.
        form.lst.SelectedIndex = 1
        Assert.False(form.chkListen.Checked)
        Assert.Equal(0, form.lstOut.SelectedIndex)
        form.lst.SelectedIndex = 0
        Assert.True(form.chkListen.Checked)
        Assert.Equal(2, form.lstOut.SelectedIndex)
        form.chkListen.Checked = False
        Assert.Equal(False, ListenProp(Mic, 1))
        Assert.Equal("マイク (USB Audio Device)", form.lst.Items(0).ToString())
    End Sub

    <Fact>
    Public Sub FailedListenWriteShowsErrorAndReloads()
        Dim form = StartForm()
        ' Mic is removed from the file after the form has loaded it, so the form's next write
        ' names an unknown id and the stub throws Element not found. The message box handler is
        ' armed before the change that opens the box.
        EndpointsFile.Save(EndpointsFile.Load().Where(Function(e) e.Id <> Mic).ToList())
        Dim box = OnMessageBox()
        form.chkListen.Checked = True
        Assert.StartsWith("設定の書き込みに失敗しました。", box.ToString())
        ' After the failed write the form reloads its list, so only LineIn is left.
        Assert.Equal({LineIn}, form.lst.Items.Cast(Of Form1.DevRef)().Select(Function(d) d.Id))
    End Sub

    ''' <summary>
    ''' Right-clicks the device, then uses each item of its menu.
    ''' </summary>
    Private Shared Sub UseDeviceMenu(list As ListBox, index As Integer, id As String, panelTab As Integer)
        Dim log = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("STUB_COMMAND_LOG", log)
        RightClick(list, index)
        ' The right-click also selects the clicked item.
        Assert.Equal(index, list.SelectedIndex)
        Dim menu = list.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().ToArray()
        Assert.False(menu(4).Checked)
        menu(1).PerformClick()
        ' menu(1) leaves only Communications; menu(0) then appends Console and Multimedia in that
        ' order, giving "Communications,Console,Multimedia".
        Assert.Equal("Communications", String.Join(",", Endpoint(id).Roles))
        menu(0).PerformClick()
        Assert.Equal("Communications,Console,Multimedia", String.Join(",", Endpoint(id).Roles))
        menu(4).PerformClick()
        Assert.True(Endpoint(id).Mute)
        menu(2).PerformClick()
        menu(3).PerformClick()
        ' The two commands may finish in either order, so Pump waits up to 5 s for both lines and
        ' the next check sorts them; for LineIn, panelTab 1 gives "control.exe mmsys.cpl,,1",
        ' which sorts before the explorer line.
        Assert.True(Pump(5000, Function() File.ReadAllLines(log).Length = 2))
        Assert.Equal({"control.exe mmsys.cpl,," & panelTab, "explorer.exe ms-settings:sound-properties?endpointId=" & id}, File.ReadAllLines(log).OrderBy(Function(l) l))
        ' The menu is closed and opened again so that item 4 shows the mute state written above.
        list.ContextMenuStrip.Close()
        RightClick(list, index)
        Assert.True(menu(4).Checked)
        list.ContextMenuStrip.Close()
    End Sub

    <Fact>
    Public Sub RecordingMenuActsOnTheClickedDevice()
        Dim form = StartForm()
        UseDeviceMenu(form.lst, 1, LineIn, 1)
        ' With nothing selected and a click on empty space, items 2 and 5 are disabled.
        form.lst.SelectedIndex = -1
        RightClick(form.lst, -1)
        Assert.False(form.lst.ContextMenuStrip.Items(2).Enabled)
        Assert.False(form.lst.ContextMenuStrip.Items(5).Enabled)
    End Sub

    <Fact>
    Public Sub PlaybackMenuActsOnTheClickedDevice()
        Dim form = StartForm()
        UseDeviceMenu(form.lstOut, 2, Headphones, 0)
        ' Output index 0, the entry that left "" in property 0 in the first test, also leaves
        ' items 2 and 5 disabled.
        RightClick(form.lstOut, 0)
        Assert.False(form.lstOut.ContextMenuStrip.Items(2).Enabled)
        Assert.False(form.lstOut.ContextMenuStrip.Items(5).Enabled)
    End Sub
End Class
