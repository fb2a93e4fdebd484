' Stand-in for NAudio.CoreAudioApi (Windows Core Audio) off Windows: the members this program calls,
' over a text file of endpoints whose path AUDIO_ENDPOINTS_FILE gives. Every change is written back.
Imports System.Runtime.InteropServices

Namespace Global.NAudio.CoreAudioApi

    Public Enum DataFlow
        Render
        Capture
        All
    End Enum

    <Flags>
    Public Enum DeviceState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
        All = 15
    End Enum

    Public Enum Role
        Console
        Multimedia
        Communications
    End Enum

    Public Structure PropertyKey
        Public formatId As Guid
        Public propertyId As Integer

        Public Sub New(formatId As Guid, propertyId As Integer)
            Me.formatId = formatId
            Me.propertyId = propertyId
        End Sub
    End Structure

    Public Class MMDeviceEnumerator
        Implements IDisposable

        ''' <summary>
        ''' Throws COMException 0x80040154 whenever AUDIO_ENDPOINTS_FILE names no existing file,
        ''' whereas NAudio's constructor fails only when the COM enumerator cannot be created.
        ''' </summary>
        Public Sub New()
            ' Like CoCreateInstance failing on a machine without audio: no file, no enumerator.
            If Not File.Exists(EndpointsFile.FilePath) Then
                Throw New COMException("AUDIO_ENDPOINTS_FILE does not name an endpoints file.", &H80040154)
            End If
        End Sub

        ''' <summary>
        ''' Returns a plain List reread from the file on every call, where NAudio returns an
        ''' MMDeviceCollection.
        ''' </summary>
        Public Function EnumerateAudioEndPoints(dataFlow As DataFlow, dwStateMask As DeviceState) As List(Of MMDevice)
            Return EndpointsFile.Load().
                Where(Function(e) (dataFlow = DataFlow.All OrElse e.Flow = dataFlow) AndAlso (e.State And dwStateMask) <> 0).
                Select(Function(e) New MMDevice(e)).ToList()
        End Function

        Public Function GetDefaultAudioEndpoint(dataFlow As DataFlow, role As Role) As MMDevice
            Dim found = EndpointsFile.Load().FirstOrDefault(Function(e) e.Flow = dataFlow AndAlso e.State = DeviceState.Active AndAlso e.Roles.Contains(role))
            If found Is Nothing Then Throw EndpointsFile.NotFound()
            Return New MMDevice(found)
        End Function

        Public Function GetDevice(id As String) As MMDevice
            Return New MMDevice(EndpointsFile.Find(EndpointsFile.Load(), id))
        End Function

        ''' <summary>
        ''' Empty, whereas NAudio's Dispose releases the COM enumerator.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MMDevice
        Implements IDisposable

        Private ReadOnly endpoint As EndpointsFile.Endpoint

        Friend Sub New(endpoint As EndpointsFile.Endpoint)
            Me.endpoint = endpoint
        End Sub

        Public ReadOnly Property ID As String
            Get
                Return endpoint.Id
            End Get
        End Property

        Public ReadOnly Property FriendlyName As String
            Get
                Return endpoint.Name
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyStore
            Get
                Return New PropertyStore(endpoint.Properties)
            End Get
        End Property

        Public ReadOnly Property AudioEndpointVolume As AudioEndpointVolume
            Get
                Return New AudioEndpointVolume(endpoint.Id)
            End Get
        End Property

        ''' <summary>
        ''' Empty, whereas NAudio releases the device's COM objects here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PropertyStore
        Private ReadOnly values As Dictionary(Of String, Object)

        Friend Sub New(values As Dictionary(Of String, Object))
            Me.values = values
        End Sub

        Public Function Contains(key As PropertyKey) As Boolean
            Return values.ContainsKey(EndpointsFile.KeyName(key))
        End Function

        Default Public ReadOnly Property Item(key As PropertyKey) As PropertyStoreProperty
            Get
                Return New PropertyStoreProperty(values(EndpointsFile.KeyName(key)))
            End Get
        End Property
    End Class

    Public Class PropertyStoreProperty
        Public ReadOnly Property Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class AudioEndpointVolume
        Private ReadOnly deviceId As String

        Friend Sub New(deviceId As String)
            Me.deviceId = deviceId
        End Sub

        Public Property Mute As Boolean
            Get
                Return EndpointsFile.Find(EndpointsFile.Load(), deviceId).Mute
            End Get
            Set(value As Boolean)
                EndpointsFile.Update(deviceId, Sub(e) e.Mute = value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The endpoints file: a [id] line starts each endpoint, then key=value lines: flow, name,
    ''' state, mute, default (the roles it is default for, comma separated) and property values
    ''' written as {format-guid},pid=bool:True or str:text.
    ''' </summary>
    Friend NotInheritable Class EndpointsFile

        Friend NotInheritable Class Endpoint
            Friend Id As String
            Friend Flow As DataFlow
            Friend Name As String = ""
            Friend State As DeviceState = DeviceState.Active
            Friend Mute As Boolean
            Friend ReadOnly Roles As New List(Of Role)()
            Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Class

        Private Shared ReadOnly gate As New Object()

        Friend Shared ReadOnly Property FilePath As String
            Get
                Return If(Environment.GetEnvironmentVariable("AUDIO_ENDPOINTS_FILE"), "")
            End Get
        End Property

        Friend Shared Function KeyName(key As PropertyKey) As String
            Return key.formatId.ToString("B").ToUpperInvariant() & "," & key.propertyId
        End Function

        ''' <summary>
        ''' Element not found, as Windows answers for an unknown endpoint.
        ''' </summary>
        Friend Shared Function NotFound() As COMException
            Return New COMException("Element not found.", &H80070490)
        End Function

        Friend Shared Function Find(endpoints As List(Of Endpoint), id As String) As Endpoint
            Dim found = endpoints.FirstOrDefault(Function(e) String.Equals(e.Id, id, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw NotFound()
            Return found
        End Function

        Friend Shared Function Load() As List(Of Endpoint)
            Dim endpoints As New List(Of Endpoint)()
            SyncLock gate
                For Each raw In File.ReadAllLines(FilePath)
                    Dim line = raw.Trim()
                    If line = "" OrElse line.StartsWith("#") Then Continue For
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        endpoints.Add(New Endpoint With {.Id = line.Substring(1, line.Length - 2)})
                        Continue For
                    End If
                    Dim eq = line.IndexOf("="c)
                    If eq < 0 OrElse endpoints.Count = 0 Then Continue For
                    Dim e = endpoints(endpoints.Count - 1)
                    Dim key = line.Substring(0, eq).Trim()
                    Dim value = line.Substring(eq + 1).Trim()
                    Select Case key.ToLowerInvariant()
                        Case "flow" : e.Flow = CType([Enum].Parse(GetType(DataFlow), value, True), DataFlow)
                        Case "name" : e.Name = value
                        Case "state" : e.State = CType([Enum].Parse(GetType(DeviceState), value, True), DeviceState)
                        Case "mute" : e.Mute = Boolean.Parse(value)
                        Case "default"
                            For Each r In value.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                e.Roles.Add(CType([Enum].Parse(GetType(Role), r.Trim(), True), Role))
                            Next
                        Case Else
                            If value.StartsWith("bool:") Then
                                e.Properties(key) = Boolean.Parse(value.Substring(5))
                            ElseIf value.StartsWith("str:") Then
                                e.Properties(key) = value.Substring(4)
                            End If
                    End Select
                Next
            End SyncLock
            Return endpoints
        End Function

        Friend Shared Sub Save(endpoints As List(Of Endpoint))
            Dim lines As New List(Of String)()
            For Each e In endpoints
                lines.Add("[" & e.Id & "]")
                lines.Add("flow=" & e.Flow.ToString())
                lines.Add("name=" & e.Name)
                lines.Add("state=" & e.State.ToString())
                lines.Add("mute=" & e.Mute.ToString())
                lines.Add("default=" & String.Join(",", e.Roles))
                For Each p In e.Properties
                    lines.Add(p.Key & "=" & If(TypeOf p.Value Is Boolean, "bool:", "str:") & p.Value.ToString())
                Next
                lines.Add("")
            Next
            SyncLock gate
                File.WriteAllLines(FilePath, lines)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Loads the file, changes one endpoint (an unknown id throws) and writes it back.
        ''' </summary>
        Friend Shared Sub Update(id As String, change As Action(Of Endpoint))
            Dim endpoints = Load()
            change(Find(endpoints, id))
            Save(endpoints)
        End Sub
    End Class
End Namespace
