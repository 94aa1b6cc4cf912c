' Simulates keyboard auto-repeat for a non-modifier key. KeyDown sends one press, then a
' DispatcherTimer sends more, the first after 500 ms and the rest every 50 ms. Repeating ends on
' KeyUp, another KeyDown or KeyPress, or once a deadline passes, which by default is 30 seconds.
' The deadline is a clock time fixed at KeyDown and checked on every tick. GetVirtualKey maps
' names to navigation and editing keys.
Imports System.Windows.Input
Imports System.Windows
Imports Net.Talnotra.Tools.Win32.Api
Imports System.Windows.Threading

Namespace ScreenKeyController

Public Class KeyboardNormalKeyPress
    ''' <summary>
    ''' auto control key up timer
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents KeyboardRepeatPressTimer As New DispatcherTimer
    Private targetKey As SendKey.VirtualKeys = CType(0, SendKey.VirtualKeys)
    ''' <summary>
    ''' True only until the first repeat tick, which then switches the timer to the faster interval.
    ''' </summary>
    Private firstRepeatPress As Boolean
    ''' <summary>
    ''' Absolute end time. For example, KeyDown with 1000 ms at t=0 gives presses at 0, 500, 550 and
    ''' so on until the first tick at or after 1000 ms.
    ''' </summary>
    Private autoEndTime As Date

    ''' <summary>
    ''' キーを一度だけ押下する
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub KeyPress(ByVal key As SendKey.VirtualKeys)
        '既存のKeyDownの自動KeyUp機能が残っている場合は止める
        KeyboardRepeatPressTimer.Stop()
        ' Key 0 only cancels a running repeat.
        If key <> CType(0, SendKey.VirtualKeys) Then SendKey.SendKeyPress(key)
    End Sub
    ''' <summary>
    ''' キーを押下する
    ''' 指定時間押下時のAutoKeyUp機能つき
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub KeyDown(ByVal key As SendKey.VirtualKeys)
        KeyDown(key, Now.AddSeconds(30))
    End Sub
    Public Sub KeyDown(ByVal key As SendKey.VirtualKeys, ByVal autoKeyUpTimeMilliseconds As Integer)
        KeyDown(key, Now.AddMilliseconds(autoKeyUpTimeMilliseconds))
    End Sub
    Private Sub KeyDown(ByVal key As SendKey.VirtualKeys, ByVal autoKeyUpDateTime As Date)
        With KeyboardRepeatPressTimer
            .Stop()

            '押すキーがない場合はここまで
            If key = CType(0, SendKey.VirtualKeys) Then Exit Sub

            targetKey = key
            SendKey.SendKeyPress(targetKey)

            autoEndTime = autoKeyUpDateTime
            firstRepeatPress = True
            ' The first repeat waits 500 ms; the Tick handler shortens later repeats to 50 ms.
            .Interval = TimeSpan.FromMilliseconds(500)
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' keyRepeatPress中のkeyを離す
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub KeyUp()
        KeyDown(CType(0, SendKey.VirtualKeys))
    End Sub

    Private Sub KeyboardRepeatPressTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles KeyboardRepeatPressTimer.Tick
        With KeyboardRepeatPressTimer
            '規定時間を過ぎていたらAutoKeyUp
            If Now >= autoEndTime Then
                .Stop()
                Exit Sub
            End If

            SendKey.SendKeyPress(targetKey)

            'KeyDown直後の初回キーリピートだったら、通常のKeyDown後のリピート時間で次からのキーリピートを行う
            If firstRepeatPress Then
                firstRepeatPress = False
                ' Restarts the timer so the new 50 ms interval takes effect from this tick.
                .Stop()
                .Interval = TimeSpan.FromMilliseconds(50)
                .Start()
            End If
        End With
    End Sub

    Public Shared Function GetVirtualKey(ByVal keyName As String) As SendKey.VirtualKeys
        Dim ret As SendKey.VirtualKeys = CType(0, SendKey.VirtualKeys)

        Select Case keyName.ToLower
            Case "up", "上", "↑"
                ret = SendKey.VirtualKeys.VK_UP
            Case "left", "左", "←", "<", "＜"
                ret = SendKey.VirtualKeys.VK_LEFT
            Case "right", "右", "→", ">", "＞"
                ret = SendKey.VirtualKeys.VK_RIGHT
            Case "down", "下", "↓"
                ret = SendKey.VirtualKeys.VK_DOWN
            Case "home", "ホーム", "行頭"
                ret = SendKey.VirtualKeys.VK_HOME
            Case "end", "エンド", "行末"
                ret = SendKey.VirtualKeys.VK_END
            Case "pageup", "pgup", "前ページ", "前頁"
                ret = SendKey.VirtualKeys.VK_PRIOR
            Case "pagedown", "pgdown", "pagedw", "pagedn", "pgdw", "pgdn", "次ページ", "次頁"
                ret = SendKey.VirtualKeys.VK_NEXT
            Case "tab", "タブ"
                ret = SendKey.VirtualKeys.VK_TAB
            Case "enter", "return", "決定", "エンター", "リターン", "ok"
                ret = SendKey.VirtualKeys.VK_RETURN
            Case "esc", "escape", "キャンセル", "エスケープ", "cancel"
                ret = SendKey.VirtualKeys.VK_ESCAPE '27
            Case "space", "spc", "スペース", "空白", " ", "　"
                ret = SendKey.VirtualKeys.VK_SPACE
            Case "backspace", "bs", "bksp", "バックスペース", "後退"
                ret = SendKey.VirtualKeys.VK_BACK
            Case "f11", "全画面", "全画面表示"
                ret = SendKey.VirtualKeys.VK_F11
        End Select

        Return ret
    End Function

End Class
End Namespace
