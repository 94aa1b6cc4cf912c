' Holds a single modifier key down through SendKey and releases it on KeyUp, when a different key
' is pressed, or when a DispatcherTimer fires, which by default is after 30 seconds. The timer
' doubles as the held state: IsKeyDown is true only while it runs. targetKey remembers which key
' to release. GetVirtualKey maps names to the four modifier keys.
Imports System.Windows.Input
Imports System.Windows
Imports Net.Talnotra.Tools.Win32.Api
Imports System.Windows.Threading

Namespace ScreenKeyController

Public Class KeyboardModifiredKeyPress
    ''' <summary>
    ''' auto control key up timer
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents KeyboardAutoKeyUpTimer As New DispatcherTimer
    ''' <summary>
    ''' Not cleared after a release, so it still names the last key pressed.
    ''' </summary>
    Private targetKey As SendKey.VirtualKeys = CType(0, SendKey.VirtualKeys)

    Public ReadOnly Property IsKeyDown() As Boolean
        Get
            Return KeyboardAutoKeyUpTimer.IsEnabled
        End Get
    End Property

    ''' <summary>
    ''' キーを押下する
    ''' 指定時間押下時のAutoKeyUp機能つき
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub KeyDown(ByVal key As SendKey.VirtualKeys)
        KeyDown(key, TimeSpan.FromSeconds(30))
    End Sub
    Public Sub KeyDown(ByVal key As SendKey.VirtualKeys, ByVal autoKeyUpTimeMilliseconds As Integer)
        KeyDown(key, TimeSpan.FromMilliseconds(autoKeyUpTimeMilliseconds))
    End Sub
    Private Sub KeyDown(ByVal key As SendKey.VirtualKeys, ByVal autoKeyUpTimeSpan As TimeSpan)
        With KeyboardAutoKeyUpTimer
            ' Stopping first keeps a pending tick from releasing the key while it is being
            ' switched.
            .Stop()

            '違うキーを押しっぱなし中だったら先に離す
            If targetKey <> CType(0, SendKey.VirtualKeys) AndAlso targetKey <> key Then SendKey.SendKeyUp(targetKey)

            '押すキーがない場合はここまで
            If key = CType(0, SendKey.VirtualKeys) Then Exit Sub

            targetKey = key
            SendKey.SendKeyDown(targetKey)

            .Interval = autoKeyUpTimeSpan
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' KeyDown中のkeyを離す
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub KeyUp()
        ' Key 0 releases the held key and exits before the timer restarts, so IsKeyDown becomes
        ' false.
        KeyDown(CType(0, SendKey.VirtualKeys))
    End Sub

    Private Sub KeyboardAutoKeyUpTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles KeyboardAutoKeyUpTimer.Tick
        With KeyboardAutoKeyUpTimer
            ' The timer fires once: it releases the key and then stops.
            SendKey.SendKeyUp(targetKey)
            .Stop()
        End With
    End Sub


    Public Shared Function GetVirtualKey(ByVal keyName As String) As SendKey.VirtualKeys
        Dim ret As SendKey.VirtualKeys = CType(0, SendKey.VirtualKeys)

        ' keyName must not be Nothing, because ToLower would throw. Names that match nothing
        ' return 0.
        Select Case keyName.ToLower
            Case "shift", "シフト"
                ret = SendKey.VirtualKeys.VK_SHIFT
            Case "ctrl", "controll", "コントロール"
                ret = SendKey.VirtualKeys.VK_CONTROL
            Case "alt", "menu", "オルト", "メニュー"
                ret = SendKey.VirtualKeys.VK_MENU
            Case "win", "windows", "ウインドウズ", "ウィンドウズ", "ウィン"
                ret = SendKey.VirtualKeys.VK_LWIN
        End Select

        Return ret
    End Function


End Class
End Namespace
