' Lets derived WPF windows see raw window messages by hooking the overridable WndProc once the
' native handle exists.
Imports System.Windows
Imports System.Windows.Interop

Public Class WndProcWindow
    Inherits Window

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' The HwndSource exists only from OnSourceInitialized onward, so the hook cannot be added
        ' earlier.
        Dim src As HwndSource = PresentationSource.FromVisual(Me)
        src.AddHook(AddressOf WndProc)
    End Sub

    ''' <summary>
    ''' The default leaves handled False, so every message continues to WPF.
    ''' </summary>
    Protected Overridable Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As Object
        Return IntPtr.Zero
    End Function
End Class
