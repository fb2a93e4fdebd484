' Stand-in for src/PolicyConfig.vb (Windows' IPolicyConfig) off Windows: the same calls, over the
' endpoints file of the Core Audio stand-in (stubs/CoreAudio.vb).
Imports NAudio.CoreAudioApi

Friend Module PolicyConfig

    ''' <summary>
    ''' Writes a Boolean or String property of an endpoint; an unknown endpoint throws.
    ''' </summary>
    Friend Sub SetEndpointPropertyValue(deviceId As String, key As PropertyKey, value As Object)
        EndpointsFile.Update(deviceId, Sub(e) e.Properties(EndpointsFile.KeyName(key)) = If(TypeOf value Is Boolean, value, CStr(value)))
    End Sub

    ''' <summary>
    ''' Makes the endpoint the default of its flow for one role, taking the role from the others.
    ''' </summary>
    Friend Sub SetDefaultEndpoint(deviceId As String, role As Form1.ERole)
        Dim endpoints = EndpointsFile.Load()
        Dim target = EndpointsFile.Find(endpoints, deviceId)
        For Each e In endpoints.Where(Function(x) x.Flow = target.Flow)
            e.Roles.Remove(CType(role, Role))
        Next
        target.Roles.Add(CType(role, Role))
        EndpointsFile.Save(endpoints)
    End Sub
End Module
