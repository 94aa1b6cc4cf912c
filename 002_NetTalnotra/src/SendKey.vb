Imports System.Runtime.InteropServices

Namespace Tools.Win32.Api

''' <summary>
''' Sends keystrokes to the application in front through user32.dll's keybd_event.
''' </summary>
Public Class SendKey

    Public Enum VirtualKeys As Byte
        VK_BACK = &H8
        VK_TAB = &H9
        VK_RETURN = &HD
        VK_SHIFT = &H10
        VK_CONTROL = &H11
        VK_MENU = &H12
        VK_ESCAPE = &H1B
        VK_SPACE = &H20
        VK_PRIOR = &H21
        VK_NEXT = &H22
        VK_END = &H23
        VK_HOME = &H24
        VK_LEFT = &H25
        VK_UP = &H26
        VK_RIGHT = &H27
        VK_DOWN = &H28
        VK_A = &H41
        VK_C = &H43
        VK_V = &H56
        VK_LWIN = &H5B
        VK_F11 = &H7A
    End Enum

    Private Const KEYEVENTF_KEYUP As Integer = 2

    <DllImport("user32.dll")> _
    Private Shared Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
    End Sub

    Public Shared Sub SendKeyDown(ByVal key As VirtualKeys)
        keybd_event(key, 0, 0, IntPtr.Zero)
    End Sub

    Public Shared Sub SendKeyUp(ByVal key As VirtualKeys)
        keybd_event(key, 0, KEYEVENTF_KEYUP, IntPtr.Zero)
    End Sub

    Public Shared Sub SendKeyPress(ByVal key As VirtualKeys)
        SendKeyDown(key)
        SendKeyUp(key)
    End Sub

End Class

End Namespace
