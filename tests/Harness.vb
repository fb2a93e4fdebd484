Imports Microsoft.Win32

''' <summary>
''' After each test its windows are closed as a user closes them, releasing their hotkeys and icons.
''' </summary>
Public MustInherit Class WindowTest
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        pendingDialogs.ForEach(Sub(t) t.Dispose())
        pendingDialogs.Clear()
        For Each window In Application.OpenForms.Cast(Of Form)().Reverse().Union(startedForms).ToList()
            window.Close()
            window.Dispose()
        Next
        startedForms.Clear()
    End Sub
End Class

''' <summary>
''' Starts Form1 as the program does, over a fresh copy of the sample endpoints file, and drives
''' its dialogs as a user would.
''' </summary>
Friend Module Harness
    Friend Const Mic As String = "{0.0.1.00000000}.{8a3d0c52-1f6e-4b7a-9c11-2d5e6f708101}"
    Friend Const LineIn As String = "{0.0.1.00000000}.{8a3d0c52-1f6e-4b7a-9c11-2d5e6f708102}"
    Friend Const Speakers As String = "{0.0.0.00000000}.{8a3d0c52-1f6e-4b7a-9c11-2d5e6f708201}"
    Friend Const Headphones As String = "{0.0.0.00000000}.{8a3d0c52-1f6e-4b7a-9c11-2d5e6f708202}"
    Friend ReadOnly SettingsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ToggleMicListen")
    Friend ReadOnly RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' A new Form1, shown, with the given settings file (none by default) and no profiles.
    ''' </summary>
    Friend Function StartForm(Optional settings As String = Nothing, Optional keepFiles As Boolean = False) As Form1
        If Not keepFiles Then
            Dim endpoints = Path.Combine(Path.GetTempPath(), "tml-endpoints.txt")
            File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Harness).Assembly.Location), "endpoints.sample.txt"), endpoints, True)
            Environment.SetEnvironmentVariable("AUDIO_ENDPOINTS_FILE", endpoints)
            If Directory.Exists(SettingsFolder) Then Directory.Delete(SettingsFolder, True)
            Using key = Registry.CurrentUser.CreateSubKey(RunKey)
                key.DeleteValue("ToggleMicListen", False)
            End Using
        End If
        If settings IsNot Nothing Then
            Directory.CreateDirectory(SettingsFolder)
            File.WriteAllText(Path.Combine(SettingsFolder, "settings.ini"), settings)
        End If
        Dim form As New Form1()
        startedForms.Add(form)
        form.Show()
        Pump(200)
        Return form
    End Function

    Friend Function Endpoint(id As String) As EndpointsFile.Endpoint
        Return EndpointsFile.Find(EndpointsFile.Load(), id)
    End Function

    Friend Function ListenProp(id As String, pid As Integer) As Object
        Dim value As Object = Nothing
        Endpoint(id).Properties.TryGetValue("{24DBB0FC-9311-4B3D-9CF0-18FF155639D4}," & pid, value)
        Return value
    End Function

    Friend Function SettingsText() As String
        Return File.ReadAllText(Path.Combine(SettingsFolder, "settings.ini"))
    End Function

    Friend Function RunValue() As Object
        Using key = Registry.CurrentUser.OpenSubKey(RunKey)
            Return key?.GetValue("ToggleMicListen")
        End Using
    End Function

    ''' <summary>
    ''' Runs the message loop until done() holds or the time runs out; returns done().
    ''' </summary>
    Friend Function Pump(milliseconds As Integer, Optional done As Func(Of Boolean) = Nothing) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            If done IsNot Nothing AndAlso done() Then Return True
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < until
        Return done IsNot Nothing AndAlso done()
    End Function

    Friend ReadOnly pendingDialogs As New List(Of Timer)()
    Friend ReadOnly startedForms As New List(Of Form1)()

    ''' <summary>
    ''' Acts on the next dialog of type T (or whose type is named typeName) once it shows; used
    ''' before the click that opens it, since the dialog runs a loop of its own.
    ''' </summary>
    Friend Sub OnDialog(Of T As Form)(act As Action(Of T), Optional typeName As String = Nothing)
        Dim timer As New Timer With {.Interval = 50}
        pendingDialogs.Add(timer)
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso Not TypeOf f Is Form1 AndAlso (typeName Is Nothing OrElse f.GetType().Name = typeName))
                                   If dialog Is Nothing Then Return
                                   timer.Dispose()
                                   act(dialog)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Closes the next message box and hands back its text through the returned holder.
    ''' </summary>
    Friend Function OnMessageBox() As Text.StringBuilder
        Dim text As New Text.StringBuilder()
        OnDialog(Of Form)(Sub(box)
                              text.Append(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                              box.Close()
                          End Sub, "MessageBoxForm")
        Return text
    End Function

    ''' <summary>
    ''' Clicks the menu item that opens a shortcut dialog, records keys (xdotool names) for the
    ''' given rows (-1: a click beside them, clearing the selection) and assigns each, then presses
    ''' OK; returns the dialog's message after each.
    ''' </summary>
    Friend Function AssignKeys(Of T As Form)(menu As ToolStripItem, ParamArray rowKeys As String()) As List(Of String)
        Dim messages As New List(Of String)()
        OnDialog(Of T)(Sub(d)
                           Dim list = Find(Of ListView)(d)
                           For i = 0 To rowKeys.Length - 1 Step 2
                               Dim row = CInt(rowKeys(i))
                               If row < 0 Then list.SelectedItems.Clear() Else list.Items(row).Selected = True
                               list.Focus()
                               Find(Of TextBox)(d).Focus()
                               Xdotool("key " & rowKeys(i + 1))
                               Pump(300)
                               Click(d, "割り当て")
                               messages.Add(Find(Of TableLayoutPanel)(d).GetControlFromPosition(0, 1).Text)
                           Next
                           Click(d, "OK")
                       End Sub)
        menu.PerformClick()
        Return messages
    End Function

    Friend Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        For Each child As Control In root.Controls
            If TypeOf child Is T AndAlso (text Is Nothing OrElse child.Text = text) Then Return CType(child, T)
            Dim found = Find(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Friend Sub Click(root As Control, text As String)
        Find(Of Button)(root, text).PerformClick()
    End Sub

    ''' <summary>
    ''' Presses keys on the X display, as xdotool key does.
    ''' </summary>
    Friend Sub Xdotool(arguments As String)
        Using p = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Right-clicks an item of a list (-1: the empty space below them) on the X display and waits
    ''' for its menu.
    ''' </summary>
    Friend Sub RightClick(list As ListBox, index As Integer)
        Dim r = If(index < 0, New Rectangle(0, list.ClientSize.Height - 10, 10, 10), list.GetItemRectangle(index))
        Dim p = list.PointToScreen(New Point(r.X + 5, r.Y + r.Height \ 2))
        Xdotool($"mousemove {p.X} {p.Y} click 3")
        Pump(3000, Function() list.ContextMenuStrip.Visible)
    End Sub
End Module
