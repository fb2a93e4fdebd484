Imports System.Runtime.InteropServices
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces

''' <summary>
''' Windows' undocumented IPolicyConfig, declared up to the two methods this program uses. The
''' slots before them only keep the vtable order.
''' </summary>
<ComImport, Guid("f8679f50-850a-41cf-9c72-430f290290c8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IPolicyConfig
    ''' <summary>
    ''' COM dispatches by slot position, so none of these nine may be removed or reordered; their
    ''' empty parameter lists mean they must never be called.
    ''' </summary>
    <PreserveSig> Function GetMixFormat() As Integer
    <PreserveSig> Function GetDeviceFormat() As Integer
    <PreserveSig> Function ResetDeviceFormat() As Integer
    <PreserveSig> Function SetDeviceFormat() As Integer
    <PreserveSig> Function GetProcessingPeriod() As Integer
    <PreserveSig> Function SetProcessingPeriod() As Integer
    <PreserveSig> Function GetShareMode() As Integer
    <PreserveSig> Function SetShareMode() As Integer
    <PreserveSig> Function GetPropertyValue() As Integer
    ''' <summary>
    ''' key and value go across ByRef, that is as pointers to the PROPERTYKEY and PROPVARIANT the
    ''' native method reads.
    ''' </summary>
    <PreserveSig> Function SetPropertyValue(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, <MarshalAs(UnmanagedType.Bool)> fxStore As Boolean, ByRef key As PropertyKey, ByRef value As PropVariant) As Integer
    ''' <summary>
    ''' The role goes across as the underlying value of Form1.ERole, so that enum's values must keep
    ''' Windows' role numbering.
    ''' </summary>
    <PreserveSig> Function SetDefaultEndpoint(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, role As Form1.ERole) As Integer
End Interface

''' <summary>
''' New on this ComImport class creates the COM object from this CLSID, and the cast in Use obtains
''' IPolicyConfig from it, throwing if either step fails.
''' </summary>
<ComImport, Guid("870af99c-171d-4f9e-af0d-e63df40c2bc9")>
Friend Class CPolicyConfigClient
End Class

''' <summary>
''' The calls Form1 makes through IPolicyConfig; each throws on failure.
''' </summary>
Friend Module PolicyConfig

    ''' <summary>
    ''' Writes a Boolean (VT_BOOL) or String (VT_LPWSTR) property of an endpoint.
    ''' </summary>
    Friend Sub SetEndpointPropertyValue(deviceId As String, key As PropertyKey, value As Object)
        ' A Boolean becomes VT_BOOL and any other value goes through CStr into VT_LPWSTR; Nothing
        ' gives a null string, which StringToCoTaskMemUni turns into IntPtr.Zero.
        Dim pv As New PropVariant()
        If TypeOf value Is Boolean Then
            pv.vt = CShort(VarEnum.VT_BOOL)
            ' VT_BOOL uses -1 for true (VARIANT_TRUE), not 1.
            pv.boolVal = If(CBool(value), CShort(-1), CShort(0))
        Else
            pv.vt = CShort(VarEnum.VT_LPWSTR)
            ' The string is copied into COM task memory owned by this method; the native call only
            ' reads the pointer.
            pv.pointerValue = Marshal.StringToCoTaskMemUni(CStr(value))
        End If
        Try
            ' ThrowExceptionForHR passes success HRESULTs (zero or above) and throws for failures,
            ' which is how each call in this module reports errors.
            Use(Sub(config) Marshal.ThrowExceptionForHR(config.SetPropertyValue(deviceId, False, key, pv)))
        Finally
            If pv.pointerValue <> IntPtr.Zero Then Marshal.FreeCoTaskMem(pv.pointerValue)
        End Try
    End Sub

    ''' <summary>
    ''' Changes the default for this one role only; deviceId is an endpoint id string such as
    ''' MMDevice.ID returns.
    ''' </summary>
    Friend Sub SetDefaultEndpoint(deviceId As String, role As Form1.ERole)
        Use(Sub(config) Marshal.ThrowExceptionForHR(config.SetDefaultEndpoint(deviceId, role)))
    End Sub

    ''' <summary>
    ''' Each call creates its own COM object and releases it in the Finally, so no IPolicyConfig is
    ''' kept between calls and an exception from the action still releases it before it propagates.
    ''' The cast comes before the Try, so a failed creation throws with nothing to release.
    ''' </summary>
    Private Sub Use(action As Action(Of IPolicyConfig))
        Dim config = CType(New CPolicyConfigClient(), IPolicyConfig)
        Try
            action(config)
        Finally
            ' Drops the wrapper's COM reference now instead of waiting for garbage collection.
            Marshal.ReleaseComObject(config)
        End Try
    End Sub
End Module
