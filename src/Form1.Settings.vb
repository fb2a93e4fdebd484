Imports NAudio.CoreAudioApi

Partial Public Class Form1

    ''' <summary>
    ''' These ids come back as WParam of WM_HOTKEY, which HotKeyMessageWindow passes to
    ''' ProcessGlobalHotKey.
    ''' </summary>
    Private Const HKID_LISTEN_THIS_DEVICE As Integer = 101
    Private Const HKID_MUTE_DEFAULT_RECORDING As Integer = 102
    Private Const HKID_MUTE_DEFAULT_PLAYBACK As Integer = 103
    Private Const HKID_SHOW_FORM As Integer = 104
    Private Const HKID_PROFILE_BASE As Integer = 1000
    ''' <summary>
    ''' The RegisterHotKey flag that stops a held key from firing again and again.
    ''' </summary>
    Private Const MOD_NOREPEAT As Integer = &H4000

    Private Const StartupRegistryKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const StartupRegistryValueName As String = "ToggleMicListen"
    Private Const StartMinimizedArgument As String = "--minimized"

    ''' <summary>
    ''' Receives WM_HOTKEY and hands the id to ProcessGlobalHotKey.
    ''' </summary>
    Private hotKeyHost As HotKeyMessageWindow
    ''' <summary>
    ''' Set when closing starts, so the Resize handler does not hide the form while it shuts down.
    ''' </summary>
    Private isClosingApp As Boolean = False

    Private hkListenSetting As HotKeySpec = HotKeySpec.Empty
    Private hkMuteRecSetting As HotKeySpec = HotKeySpec.Empty
    Private hkMutePlaySetting As HotKeySpec = HotKeySpec.Empty
    Private hkShowFormSetting As HotKeySpec = HotKeySpec.Empty
    ' Profile file name -> key.
    Private ReadOnly profileHotKeys As New Dictionary(Of String, HotKeySpec)(StringComparer.OrdinalIgnoreCase)
    ' Registered hotkey id -> profile full path.
    Private ReadOnly profileHotKeyIds As New Dictionary(Of Integer, String)()

    ''' <summary>
    ''' Id of the selected recording device; "" means none, and the listen checkbox is then
    ''' disabled.
    ''' </summary>
    Private currentId As String = ""
    ''' <summary>
    ''' Last known listen state per recording device, refilled on each reload and updated after each
    ''' write.
    ''' </summary>
    Private ReadOnly listenOnMap As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' While True, the list and checkbox handlers return at once; code that sets controls itself
    ''' raises it and then restores the old value.
    ''' </summary>
    Private loading As Boolean = False
    ''' <summary>
    ''' Nothing when the enumerator could not be created; the device methods then throw or return
    ''' their empty results.
    ''' </summary>
    Private enumr As MMDeviceEnumerator

    Private launchAtStartup As Boolean = False
    Private startMinimized As Boolean = False
    Private notifyHotKeyListen As Boolean = True
    Private notifyHotKeyMute As Boolean = True
    Private notifyProfileApply As Boolean = True
    Private notifyOther As Boolean = True

    ''' <summary>
    ''' Shared so the Shared T function can read it; LoadSettings sets it from the settings file.
    ''' </summary>
    Friend Shared CurrentUiLangCode As String = "ja"
    ''' <summary>
    ''' Filled on the first English lookup and kept for the rest of the run.
    ''' </summary>
    Private Shared englishTexts As Dictionary(Of String, String)

    Private cmsIn As ContextMenuStrip
    Private miRecDefaultOnly As ToolStripMenuItem
    Private miRecDefaultComm As ToolStripMenuItem
    Private miRecOpenProperties As ToolStripMenuItem
    Private miRecOpenPropertiesControlPanel As ToolStripMenuItem
    Private miRecMute As ToolStripMenuItem
    Private cmsOut As ContextMenuStrip
    Private miPlayDefaultOnly As ToolStripMenuItem
    Private miPlayDefaultComm As ToolStripMenuItem
    Private miPlayOpenProperties As ToolStripMenuItem
    Private miPlayOpenPropertiesControlPanel As ToolStripMenuItem
    Private miPlayMute As ToolStripMenuItem

    Private ReadOnly Property uiLang As String
        Get
            Return CurrentUiLangCode
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ToggleMicListen")
        End Get
    End Property

    Private Shared ReadOnly Property SettingsFilePath As String
        Get
            Return Path.Combine(SettingsFolder, "settings.ini")
        End Get
    End Property

    ''' <summary>
    ''' jaText, or for "en" the English text of key from Lang.en.txt beside the program.
    ''' </summary>
    Private Shared Function T(key As String, jaText As String) As String
        ' Any language other than en returns the built-in Japanese text without touching the file.
        If Not String.Equals(CurrentUiLangCode, "en", StringComparison.OrdinalIgnoreCase) Then Return jaText
        If englishTexts Is Nothing Then
            Dim texts As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' The file is looked for in the folder of the program's assembly; a missing file
            ' leaves the table empty, so every lookup falls back to the Japanese text.
            Dim file = Path.Combine(Path.GetDirectoryName(GetType(Form1).Assembly.Location), "Lang.en.txt")
            If IO.File.Exists(file) Then
                For Each line In IO.File.ReadAllLines(file)
                    Dim eq = line.IndexOf("="c)
                    ' The line splits at its first =, so values may contain = themselves; only the
                    ' key is trimmed, lines without a key are skipped, and a later duplicate key
                    ' wins. error.title=Error makes T("error.title", ...) return Error.
                    If eq > 0 Then texts(line.Substring(0, eq).Trim()) = line.Substring(eq + 1)
                Next
            End If
            englishTexts = texts
        End If
        Dim text As String = Nothing
        Return If(englishTexts.TryGetValue(key, text), text, jaText)
    End Function

    Private Function ShouldNotifyHotKeyListen() As Boolean
        Return notifyHotKeyListen
    End Function

    Private Function ShouldNotifyHotKeyMute() As Boolean
        Return notifyHotKeyMute
    End Function

    Private Function ShouldNotifyProfileApply() As Boolean
        Return notifyProfileApply
    End Function

    Private Function ShouldNotifyOther() As Boolean
        Return notifyOther
    End Function

    Private Shared Function FormatHotKey(spec As HotKeySpec) As String
        ' Ctrl and Shift (2 + 4) with key code 77 are stored as "6,77"; ParseHotKey reads this
        ' form back.
        Return spec.Modifiers & "," & spec.KeyCode
    End Function

    Private Shared Function ParseHotKey(text As String) As HotKeySpec
        ' Null, a wrong number of parts or any non-integer gives Empty, so "6" or "a,b" both mean
        ' unassigned.
        Dim parts = If(text, "").Split(","c)
        Dim mods, key As Integer
        If parts.Length = 2 AndAlso Integer.TryParse(parts(0), mods) AndAlso Integer.TryParse(parts(1), key) Then
            Return New HotKeySpec(mods, key)
        End If
        Return HotKeySpec.Empty
    End Function

    ''' <summary>
    ''' Reads the settings file; a missing file or key keeps the defaults. The start options are then
    ''' brought in line with the Run entry.
    ''' </summary>
    Private Sub LoadSettings()
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If IO.File.Exists(SettingsFilePath) Then
                For Each line In IO.File.ReadAllLines(SettingsFilePath)
                    Dim eq = line.IndexOf("="c)
                    ' Unlike T, keys are not trimmed here; the read is in a Try that ignores
                    ' errors, so an unreadable file leaves all defaults in place.
                    If eq > 0 Then values(line.Substring(0, eq)) = line.Substring(eq + 1)
                Next
            End If
        Catch
        End Try

        ' A missing or unparsable value, such as yes, gives the default.
        Dim flag = Function(name As String, defaultValue As Boolean) As Boolean
                       Dim value As Boolean
                       Return If(values.ContainsKey(name) AndAlso Boolean.TryParse(values(name), value), value, defaultValue)
                   End Function
        Dim text As String = Nothing
        ' A missing key passes "" and the key stays unassigned.
        hkListenSetting = ParseHotKey(If(values.TryGetValue("hotkey.listen", text), text, ""))
        hkMuteRecSetting = ParseHotKey(If(values.TryGetValue("hotkey.mute_rec", text), text, ""))
        hkMutePlaySetting = ParseHotKey(If(values.TryGetValue("hotkey.mute_play", text), text, ""))
        hkShowFormSetting = ParseHotKey(If(values.TryGetValue("hotkey.show_form", text), text, ""))
        ' Cleared first so profile keys removed from the file do not linger; the part after the
        ' prefix is the profile's file name with its extension, and empty keys are not stored.
        profileHotKeys.Clear()
        For Each pair In values
            If pair.Key.StartsWith("profile_hotkey.", StringComparison.OrdinalIgnoreCase) Then
                Dim spec = ParseHotKey(pair.Value)
                If Not spec.IsEmpty() Then profileHotKeys(pair.Key.Substring("profile_hotkey.".Length)) = spec
            End If
        Next
        startMinimized = flag("startMinimized", False)
        notifyHotKeyListen = flag("notify.hotkey_listen", True)
        notifyHotKeyMute = flag("notify.hotkey_mute", True)
        notifyProfileApply = flag("notify.profile_apply", True)
        notifyOther = flag("notify.other", True)
        CurrentUiLangCode = If(values.TryGetValue("language", text) AndAlso Not String.IsNullOrWhiteSpace(text), text.Trim(), "ja")

        ' launchAtStartup comes only from the Run entry; the value written to the settings file is
        ' not read back.
        launchAtStartup = IsStartupRegistrationPresent()
        ' When the program is registered, the registered command decides startMinimized over the
        ' saved value.
        If launchAtStartup Then startMinimized = IsStartupCommandMinimized()
    End Sub

    Private Sub SaveSettingsImmediate()
        ' The whole file is rewritten each time, with the same key names LoadSettings reads;
        ' booleans are written as True or False.
        Dim lines As New List(Of String) From {
            "hotkey.listen=" & FormatHotKey(hkListenSetting),
            "hotkey.mute_rec=" & FormatHotKey(hkMuteRecSetting),
            "hotkey.mute_play=" & FormatHotKey(hkMutePlaySetting),
            "hotkey.show_form=" & FormatHotKey(hkShowFormSetting),
            "startMinimized=" & startMinimized,
            "launchAtStartup=" & launchAtStartup,
            "language=" & uiLang,
            "notify.hotkey_listen=" & notifyHotKeyListen,
            "notify.hotkey_mute=" & notifyHotKeyMute,
            "notify.profile_apply=" & notifyProfileApply,
            "notify.other=" & notifyOther
        }
        For Each pair In profileHotKeys
            lines.Add("profile_hotkey." & pair.Key & "=" & FormatHotKey(pair.Value))
        Next
        Try
            Directory.CreateDirectory(SettingsFolder)
            IO.File.WriteAllLines(SettingsFilePath, lines)
        Catch ex As Exception
            ' A failed save is only shown in the status label; the settings in memory stay as they
            ' are.
            lblStatus.Text = T("error.save_settings_failed", "設定の保存に失敗しました。") & " " & ex.Message
        End Try
    End Sub
End Class
