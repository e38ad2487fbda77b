''' <summary>
''' Wraps native calls to release a GDI object and to check desktop composition. The check returns
''' False below OS major version 6 without calling dwmapi, and PreserveSig:=False turns failing
''' HRESULTs into exceptions.
''' </summary>
Friend Module WindowsApi
    <System.Runtime.InteropServices.DllImport("dwmapi.dll", PreserveSig:=False)> _
    Private Function DwmIsCompositionEnabled() As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    Public Function IsDesktopCompositionEnabled() As Boolean
        If Environment.OSVersion.Version.Major < 6 Then Return False
        Return DwmIsCompositionEnabled()
    End Function
End Module
