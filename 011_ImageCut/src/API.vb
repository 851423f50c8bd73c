' The user32 wrapper the window code calls as API (missing from the part): tells whether another program's window
' is minimised and restores it, so that the CutScript window comes to the front.
Imports System.Runtime.InteropServices

Module API

    Private Const SW_RESTORE As Integer = 9

    <DllImport("user32.dll")>
    Private Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Function ShowWindowNative(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    Public Function IsMinimized(ByVal hWnd As IntPtr) As Boolean
        Return IsIconic(hWnd)
    End Function

    Public Sub ShowWindow(ByVal hWnd As IntPtr)
        ShowWindowNative(hWnd, SW_RESTORE)
    End Sub

End Module
