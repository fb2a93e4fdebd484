''' <summary>
''' Checks what the main window shows at start and how the general settings dialog writes the
''' startup Run value and the settings text. StartOptionTests launches the built program as a
''' separate process and looks for its window by title with xdotool, so it tests the command line
''' rather than an in-process form. The other tests drive the form that StartForm returns.
''' </summary>
Public Class StartTests
    Inherits WindowTest

    <Fact>
    Public Sub StartListsRecordingAndPlaybackDevices()
        Dim form = StartForm()
        ' The recording list holds only capture devices. The playback list begins with an entry
        ' whose id is empty, ahead of the speakers and headphones.
        Assert.Equal({Mic, LineIn}, form.lst.Items.Cast(Of Form1.DevRef)().Select(Function(d) d.Id))
        Assert.Equal({"", Speakers, Headphones}, form.lstOut.Items.Cast(Of Form1.DevRef)().Select(Function(d) d.Id))
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub GeneralSettingsWriteAndRemoveTheRunValue()
        Dim form = StartForm()
        ' Sets both checkboxes to the same value and leaves through the named button, so one
        ' helper covers both cancel and confirm.
        Dim setBoth = Sub(value As Boolean, button As String)
                          OnDialog(Of AppSettingsForm)(Sub(d)
                                                           Find(Of CheckBox)(d, "Windows起動時に起動").Checked = value
                                                           Find(Of CheckBox)(d, "起動時に最小化して起動").Checked = value
                                                           Click(d, button)
                                                       End Sub)
                          form.mnuGeneralSettings.PerformClick()
                      End Sub
        ' Cancel must write nothing, so the Run value stays absent.
        setBoth(True, "キャンセル")
        Assert.Null(RunValue())
        setBoth(True, "OK")
        ' The Run value quotes the executable path and adds --minimized, because start minimized
        ' was checked as well.
        Assert.Equal("""" & Application.ExecutablePath & """ --minimized", RunValue())
        Assert.Contains("startMinimized=True", SettingsText())
        setBoth(False, "OK")
        Assert.Null(RunValue())
        Assert.Contains("launchAtStartup=False", SettingsText())
    End Sub
End Class

Public Class StartOptionTests
    Inherits WindowTest

    ''' <summary>
    ''' Starts the program itself and tells whether its window shows within the time.
    ''' </summary>
    Private Shared Function WindowShows(arguments As String, seconds As Integer) As Boolean
        Using program = Process.Start(New ProcessStartInfo(GetType(Form1).Assembly.Location, arguments) With {.UseShellExecute = False})
            Try
                ' The program is killed in Finally only after asserting it had not already exited,
                ' so a crash fails the test instead of passing as a hidden window.
                Return Pump(seconds * 1000, Function()
                                                ' --onlyvisible with an anchored title matches only
                                                ' a shown window named exactly ToggleMicListen. Any
                                                ' output at all means such a window was found.
                                                Using search = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ^ToggleMicListen$") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                                    Return search.StandardOutput.ReadToEnd().Trim() <> ""
                                                End Using
                                            End Function)
            Finally
                Assert.False(program.HasExited)
                program.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub MinimizedArgumentStartsInTheTray()
        StartForm().Close()
        Assert.True(WindowShows("", 20))
        ' With --minimized the window must stay hidden for all 6 seconds, while the plain start
        ' gets 20 seconds to appear.
        Assert.False(WindowShows("--minimized", 6))
    End Sub

    <Fact>
    Public Sub SettingsLastIntoTheNextStart()
        ' language=en switches the dialog texts, so the checkbox is found by its English label.
        Dim form = StartForm("language=en")
        OnDialog(Of AppSettingsForm)(Sub(d)
                                         Find(Of CheckBox)(d, "Start minimized").Checked = True
                                         Click(d, "OK")
                                     End Sub)
        form.mnuGeneralSettings.PerformClick()
        form.Close()
        ' The second start reads what was saved, so a hidden window and English texts show that
        ' both settings outlived the close.
        Dim again = StartForm(keepFiles:=True)
        Assert.False(again.Visible)
        Assert.Equal("Listen to this device", again.chkListen.Text)
    End Sub

    <Fact>
    Public Sub EnglishTextsComeFromTheLanguageFile()
        Dim form = StartForm("language=en")
        Assert.Equal("Settings", form.mnuSettings.Text)
        Assert.Equal("Recording devices", form.lblIn.Text)
        Assert.Equal("(Unassigned)", Form1.HotKeySpec.Empty.ToDisplayString())
    End Sub
End Class
