Partial Public Class Form1

    ''' <summary>
    ''' Windows' ERole numbering; both builds compile this file.
    ''' </summary>
    Friend Enum ERole
        Console = 0
        Multimedia = 1
        Communications = 2
    End Enum

    Friend Enum HotKeyNoticeKind
        Listen
        Mute
        Profile
    End Enum

    ''' <summary>
    ''' A key combination. Modifiers uses Alt=1, Ctrl=2, Shift=4; KeyCode 0 means unassigned.
    ''' </summary>
    Friend Structure HotKeySpec
        Public ReadOnly Modifiers As Integer
        Public ReadOnly KeyCode As Integer

        Public Shared ReadOnly Empty As New HotKeySpec(0, 0)

        Public Sub New(mods As Integer, key As Integer)
            Modifiers = mods
            KeyCode = key
        End Sub

        Public Function IsEmpty() As Boolean
            Return KeyCode = 0
        End Function

        Public Function ToDisplayString() As String
            If IsEmpty() Then Return GetHotKeyUnassignedText()
            Dim parts As New List(Of String)()
            If (Modifiers And 2) <> 0 Then parts.Add("Ctrl")
            If (Modifiers And 1) <> 0 Then parts.Add("Alt")
            If (Modifiers And 4) <> 0 Then parts.Add("Shift")
            ' Digit keys are named D0..D9 in Keys; they show as the digit.
            parts.Add(If(KeyCode >= Keys.D0 AndAlso KeyCode <= Keys.D9, ChrW(KeyCode).ToString(), CType(KeyCode, Keys).ToString()))
            Return String.Join(" + ", parts)
        End Function
    End Structure

    Friend NotInheritable Class HotKeyAssignment
        Friend ReadOnly Spec As HotKeySpec
        Friend ReadOnly Label As String

        Friend Sub New(spec As HotKeySpec, label As String)
            Me.Spec = spec
            Me.Label = label
        End Sub
    End Class

    Friend NotInheritable Class ProfileHotKeyEntry
        Friend ReadOnly FileName As String
        Friend ReadOnly DisplayName As String
        Friend ReadOnly Spec As HotKeySpec
        Friend ReadOnly FullPath As String

        Friend Sub New(fullPath As String, spec As HotKeySpec)
            Me.FullPath = fullPath
            FileName = Path.GetFileName(fullPath)
            DisplayName = Path.GetFileNameWithoutExtension(fullPath)
            Me.Spec = spec
        End Sub
    End Class

    ''' <summary>
    ''' A playback list entry. An empty Id is the default playback device.
    ''' </summary>
    Friend Class DevRef
        Friend ReadOnly Id As String
        Friend ReadOnly Name As String

        Friend Sub New(id As String, name As String)
            Me.Id = If(id, "")
            Me.Name = If(name, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' A recording list entry; it carries a mark while its device listens.
    ''' </summary>
    Friend NotInheritable Class DevInRef
        Inherits DevRef

        Friend Listening As Boolean

        Friend Sub New(id As String, name As String, listening As Boolean)
            MyBase.New(id, name)
            Me.Listening = listening
        End Sub

        Public Overrides Function ToString() As String
            Return If(Listening, "● ", "") & Name
        End Function
    End Class

    ''' <summary>
    ''' Hidden window that receives WM_HOTKEY for the registered hotkeys.
    ''' </summary>
    Private NotInheritable Class HotKeyMessageWindow
        Inherits NativeWindow

        Private Const WM_HOTKEY As Integer = &H312
        Private ReadOnly owner As Form1

        Friend Sub New(owner As Form1)
            Me.owner = owner
            ' Mono needs a caption; Windows takes the empty one as none.
            CreateHandle(New CreateParams() With {.Caption = ""})
        End Sub

        Friend Sub CloseHost()
            Try
                DestroyHandle()
            Catch ex As InvalidCastException
                ' Mono cannot destroy a window that no control owns; the handle is let go instead.
                ReleaseHandle()
            End Try
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_HOTKEY Then
                owner.ProcessGlobalHotKey(m.WParam.ToInt32())
                Return
            End If
            MyBase.WndProc(m)
        End Sub
    End Class
End Class
