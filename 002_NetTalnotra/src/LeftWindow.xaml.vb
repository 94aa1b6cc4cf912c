' Runs a full-width on-screen key controller that refuses mouse activation and sends key input to
' whichever other application is in the foreground. A window hook pins the window's horizontal
' placement while it is dragged and redoes the layout on display changes. A 100 ms timer hands
' focus back to the last other window and attaches this thread's input to the foreground window's
' thread. Button and cross-pad handlers press keys through KeyN and KeyM. Each press cancels
' standby and each release restarts the idle timer, which fades opacity in steps down to 0.6.
' Touch manipulation also flings the window vertically, and a spread gesture hides the panels
' until four seconds after it ends.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Net.Talnotra.Tools.Win32.Api
Imports Net.Talnotra.Tools.Win32.Api.SendKey

Namespace ScreenKeyController
Class LeftWindow

    Const WM_MOUSEACTIVATE As Integer = &H21 ' マウスでウィンドウがアクティブにされようとする時に送られるメッセージ
    Const MA_NOACTIVATE As Integer = 3 ' ウィンドウをアクティブにしないことを表す値

    ''' <summary>
    ''' Sequential layout with four Integer fields in this order matches the Win32 RECT, so
    ''' PtrToStructure can read the rectangle that lparam points to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SimpleRECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll")> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function AttachThreadInput(ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Set by HookStart and read for its Handle on every foreground-timer tick.
    ''' </summary>
    Private hwndSourceObj As HwndSource
    ''' <summary>
    ''' Declared WithEvents so the Handles clause wires Tick; the initializer in
    ''' ApplicationForegroundStart enables it at once.
    ''' </summary>
    Private WithEvents timerForegroundOtherAppication As DispatcherTimer
    Private WithEvents timerToStandByMode As DispatcherTimer

    ''' <summary>
    ''' 0 is active, 101 is waiting out the 5-second idle time, 111 to 120 are fade steps, the
    ''' next tick (121) turns to standby, and 201 is standby.
    ''' </summary>
    Private standByMode As Integer = 0

    ''' <summary>
    ''' Cross pad directions; 0 means none.
    ''' </summary>
    Private Enum AxisL
        Up = 1
        Down
        Left
        Right
    End Enum

    ''' <summary>
    ''' Holds the AxisL value whose key is currently down, or 0; each manipulation delta compares
    ''' against it, so keys change only when the direction changes.
    ''' </summary>
    Private lastCrossAxisKnock As Integer = 0

    Protected Overrides Sub OnSourceInitialized(ByVal e As System.EventArgs)
        MyBase.OnSourceInitialized(e)
        HookStart()
        ApplicationForegroundStart()
        AppUtil.InitKeyM()
        LayoutCorrect()
        ' The idle timer must exist before StartTimerStandByMode, which calls Stop on it.
        timerToStandByMode = New DispatcherTimer With { _
        .Interval = TimeSpan.FromMilliseconds(5000) _
        }
        StartTimerStandByMode()
        ' In the NotRun case the window is hidden and a one-shot 500 ms timer closes it; otherwise
        ' the companion RightWindow is shown with a reference back to this window.
        If AppUtil.NotRun Then
            Hide()
            Dim tmr = New DispatcherTimer With { _
                .Interval = TimeSpan.FromMilliseconds(500) _
            }
            AddHandler tmr.Tick, Sub() Close()
            tmr.Start()
        Else
            Dim keyPanel As New RightWindow With {.leftWindow = Me}
            keyPanel.Show()
        End If
    End Sub

    Private Sub HookStart()
        hwndSourceObj = PresentationSource.FromVisual(Me)
        hwndSourceObj.AddHook(AddressOf WindowProc)
    End Sub
    Private Sub HookEnd()
        hwndSourceObj.RemoveHook(AddressOf WindowProc)
        hwndSourceObj.Dispose()
        hwndSourceObj = Nothing
    End Sub

    Private Function WindowProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr, ByRef handled As Boolean) As IntPtr
        Select Case msg
            ' Answering MA_NOACTIVATE with handled set lets clicks reach the buttons without this
            ' window taking activation, so the target application keeps keyboard focus.
            Case WM_MOUSEACTIVATE
                handled = True
                Return New IntPtr(MA_NOACTIVATE)
            ' The RECT behind lparam is rewritten with Left 0 and Right equal to its width in
            ' pixels and copied back, so the window keeps its full-width horizontal placement.
            ' Marshalling errors are swallowed so that message processing goes on.
            Case 534 ' WM_MOVING
                Try
                    Dim rc As SimpleRECT = Marshal.PtrToStructure(lparam, GetType(SimpleRECT))
                    rc.Right -= rc.Left
                    rc.Left = 0
                    Marshal.StructureToPtr(rc, lparam, True)
                Catch ex As Exception
                End Try
            ' Resets Left to 0 and the width to the new primary screen width.
            Case 126 ' WM_DISPLAYCHANGE
                LayoutCorrect()
        End Select
    End Function

    Private Sub ApplicationForegroundStart()
        timerForegroundOtherAppication = New DispatcherTimer With { _
            .Interval = TimeSpan.FromMilliseconds(100), _
            .IsEnabled = True _
        }
    End Sub
    Private Sub ApplicationForegroundEnd()
        If timerForegroundOtherAppication IsNot Nothing Then
            timerForegroundOtherAppication.Stop()
            timerForegroundOtherAppication = Nothing
        End If
    End Sub
    Private Sub timerForegroundOtherAppication_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerForegroundOtherAppication.Tick
        ' Passed ByRef, the constant is copied to a temporary, so the process id that the call
        ' writes back is discarded.
        Const UNUSED_PROCESS_ID As Integer = 0
        ' Static, so this window's thread id is read once, on the first tick. That needs
        ' hwndSourceObj, which is why HookStart runs before the timer starts.
        Static selfThreadID As Integer = GetWindowThreadProcessId(hwndSourceObj.Handle, UNUSED_PROCESS_ID)
        ' Static, so it keeps the last other foreground window across ticks; it starts as Zero, so
        ' the first tick takes the ElseIf branch and records the current window.
        Static retainForegroundAppication As IntPtr = IntPtr.Zero

        Dim newForegroundAppication = GetForegroundWindow
        ' If this window became foreground anyway, hand focus back to the last other window.
        ' Otherwise, move input from the last window's thread to the new foreground window's thread
        ' and remember that window.
        If newForegroundAppication = hwndSourceObj.Handle AndAlso retainForegroundAppication <> IntPtr.Zero Then
            SetForegroundWindow(retainForegroundAppication)
        ElseIf newForegroundAppication <> retainForegroundAppication Then
            AttachThreadInput(selfThreadID, GetWindowThreadProcessId(retainForegroundAppication, UNUSED_PROCESS_ID), False)
            AttachThreadInput(selfThreadID, GetWindowThreadProcessId(newForegroundAppication, UNUSED_PROCESS_ID), True)
            retainForegroundAppication = newForegroundAppication
        End If
    End Sub

    ''' <summary>
    ''' Restarts the idle sequence from state 101 at full opacity; the first tick comes 5 seconds
    ''' later.
    ''' </summary>
    Private Sub StartTimerStandByMode()
        timerToStandByMode.Stop()
        standByMode = 101
        Opacity = 1
        timerToStandByMode.Interval = TimeSpan.FromMilliseconds(5000)
        timerToStandByMode.Start()
    End Sub
    Private Sub TernToStandByMode()
        timerToStandByMode.Stop()
        standByMode = 201
        Opacity = 0.6
    End Sub
    Private Sub CancelStandByMode()
        timerToStandByMode.Stop()
        standByMode = 0
        Opacity = 1
    End Sub

    ''' <summary>
    ''' Trace: the 101 tick at 5 s switches to 100 ms steps; at 111 opacity is 1 - 1*0.034 = 0.966
    ''' and at 120 it is 1 - 10*0.034 = 0.66; the 121 tick enters standby at 0.6, about 6.1 s after
    ''' the start.
    ''' </summary>
    Private Sub timerToStandByMode_Tick(sender As Object, e As EventArgs) Handles timerToStandByMode.Tick
        ' Stopping first means only the branches that call Start keep the timer running; states 0
        ' and 201 leave it stopped.
        timerToStandByMode.Stop()
        Select Case standByMode
            Case 101
                timerToStandByMode.Interval = TimeSpan.FromMilliseconds(100)
                standByMode = 111
                timerToStandByMode.Start()
            Case 111 To 120
                Opacity = 1 - ((standByMode - 110) * 0.034)

                standByMode += 1
                timerToStandByMode.Start()
            Case 121
                TernToStandByMode()
        End Select
    End Sub

    Private Sub LayoutCorrect()
        Left = 0
        ' Width is the primary screen's, in DIPs.
        Width = SystemParameters.PrimaryScreenWidth
    End Sub

    ''' <summary>
    ''' Standby is cancelled for the whole drag; DragMove returns when the button is released, and
    ''' WM_MOVING handling keeps the window at the left edge.
    ''' </summary>
    Private Sub Window_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        CancelStandByMode()
        DragMove()
    End Sub

    Private Sub Window_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        StartTimerStandByMode()
    End Sub

    Private Sub KeyButton_Down(sender As Object, e As RoutedEventArgs)
        e.Handled = True

        KeyButton_DownSub(sender)

    End Sub
    ''' <summary>
    ''' A sender with no virtual key compares equal to the enum's default of 0 and is treated as a
    ''' named custom function; an unknown name sends nothing but still sets the pressed fill and
    ''' cancels standby.
    ''' </summary>
    Private Sub KeyButton_DownSub(sender As Object)
        Dim vk As VirtualKeys = GetVirtualKeyByObject(sender)
        If vk = Nothing Then
            Dim customFunction As String = GetCustomFunctionName(sender)
            ' Each shortcut holds Control around a single key press and then releases it.
            If customFunction = "SelectAll" Then
                SendKey.SendKeyDown(VirtualKeys.VK_CONTROL)
                SendKey.SendKeyPress(VirtualKeys.VK_A)
                SendKey.SendKeyUp(VirtualKeys.VK_CONTROL)
            ElseIf customFunction = "Copy" Then
                SendKey.SendKeyDown(VirtualKeys.VK_CONTROL)
                SendKey.SendKeyPress(VirtualKeys.VK_C)
                SendKey.SendKeyUp(VirtualKeys.VK_CONTROL)
            ElseIf customFunction = "Paste" Then
                SendKey.SendKeyDown(VirtualKeys.VK_CONTROL)
                SendKey.SendKeyPress(VirtualKeys.VK_V)
                SendKey.SendKeyUp(VirtualKeys.VK_CONTROL)
            ElseIf customFunction = "Minimize" Then
                WindowState = Windows.WindowState.Minimized
            End If
        Else
            ' When Tab is pressed while the left Windows key is held through KeyM, the shortcut in
            ' the user's Quick Launch folder is started if the file exists, and Tab is still sent
            ' afterwards.
            If vk = VirtualKeys.VK_TAB Then
                If KeyM(VirtualKeys.VK_LWIN).IsKeyDown Then

                    Dim switcherUrl As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Microsoft\Internet Explorer\Quick Launch\Window Switcher.lnk"
                    If IO.File.Exists(switcherUrl) Then
                        System.Diagnostics.Process.Start(switcherUrl)
                    End If

                End If
            End If
            KeyN.KeyDown(vk)
        End If
        ' The sender must be a Grid whose first child is a Shape, or these casts throw.
        DirectCast(DirectCast(sender, Grid).Children(0), Shape).Fill = RectPressed.Fill
        CancelStandByMode()
    End Sub
    Private Sub KeyButton_Up(sender As Object, e As RoutedEventArgs)
        e.Handled = True

        KeyButton_UpSub(sender)

    End Sub
    Private Sub KeyButton_UpSub(sender As Object)
        ' The release passes no key, unlike KeyN.KeyDown, which receives the pressed key.
        KeyN.KeyUp()

        DirectCast(DirectCast(sender, Grid).Children(0), Shape).Fill = RectReleased.Fill
        StartTimerStandByMode()

    End Sub


    ''' <summary>
    ''' Modifier keys go through KeyM indexed by key, each with its own down and up, so they can
    ''' stay held while ordinary keys go through KeyN.
    ''' </summary>
    Private Sub ModifiedKeyButton_Down(sender As Object, e As RoutedEventArgs)
        e.Handled = True

        Dim vk As VirtualKeys = GetVirtualKeyByObject(sender)
        KeyM(vk).KeyDown(vk)
        DirectCast(DirectCast(sender, Grid).Children(0), Shape).Fill = RectPressed.Fill

        CancelStandByMode()
    End Sub
    Private Sub ModifiedKeyButton_Up(sender As Object, e As RoutedEventArgs)
        e.Handled = True

        Dim vk As VirtualKeys = GetVirtualKeyByObject(sender)
        KeyM(vk).KeyUp()
        DirectCast(DirectCast(sender, Grid).Children(0), Shape).Fill = RectReleased.Fill
        StartTimerStandByMode()
    End Sub


    Private Sub Window_ManipulationStarting(sender As Object, e As Input.ManipulationStartingEventArgs)
        ' Using the whole window as container makes translations and scales relative to the
        ' window, not to the touched element.
        e.ManipulationContainer = Me
        e.Handled = True
    End Sub

    Private Sub Window_ManipulationDelta(sender As Object, e As Input.ManipulationDeltaEventArgs)
        ' A touch that starts on HoldSpace1 ends the manipulation at once, so it neither moves nor
        ' scales the window.
        If e.OriginalSource Is HoldSpace1 Then
            e.Complete()
            Return

        ElseIf e.OriginalSource Is CrossAxis Then
            If e.IsInertial Then
                e.Complete()
                Return
            End If
            ' The pad layer is shown at 0.6 while dragging; ManipulationCompleted sets it back to
            ' 0.01.
            LeftSideGrid_Layer1.Opacity = 0.6

            Dim crossAxisKnock As Integer = 0
            Dim translation = e.CumulativeManipulation.Translation
            Dim dragLength As Single = translation.Length

            ' Y is negated because screen Y grows downward, and radians become degrees; a drag of
            ' (0, -30) gives 90 and a drag of (-30, 0) gives 180.
            Dim degSlope As Single = Math.Atan2(-translation.Y, translation.X) / 2 / Math.PI * 360

            ' Maps negative angles into 0 to 360, so -90 becomes 270 and selects Down.
            degSlope = (degSlope + 360.0F) Mod 360.0F

            ' Beyond 13 DIPs standby is cancelled, but a direction is picked only beyond 26;
            ' angles in the gaps such as 30 to 60 leave the result 0, which releases every pad
            ' key.
            If dragLength > 13 Then
                CancelStandByMode()
                If dragLength > 26 Then
                    Select Case degSlope
                        Case 60 To 120
                            crossAxisKnock = AxisL.Up
                        Case 240 To 300
                            crossAxisKnock = AxisL.Down
                        Case 150 To 210
                            crossAxisKnock = AxisL.Left
                        Case 330 To 360, 0 To 30
                            crossAxisKnock = AxisL.Right
                    End Select
                End If
            End If

            ' On any change all four pad keys are released before the new one is pressed, so at
            ' most one direction is held; moving from Up to Left releases Up, then presses Left.
            If lastCrossAxisKnock <> crossAxisKnock Then
                KeyButton_UpSub(AxisUp)
                KeyButton_UpSub(AxisDown)
                KeyButton_UpSub(AxisLeft)
                KeyButton_UpSub(AxisRight)
                Select Case crossAxisKnock
                    Case AxisL.Up
                        KeyButton_DownSub(AxisUp)
                    Case AxisL.Down
                        KeyButton_DownSub(AxisDown)
                    Case AxisL.Left
                        KeyButton_DownSub(AxisLeft)
                    Case AxisL.Right
                        KeyButton_DownSub(AxisRight)
                End Select
                lastCrossAxisKnock = crossAxisKnock
            End If
        Else
            CancelStandByMode()
            ' A spread past 1.11 hides the side panels and narrows both boards to 60;
            ' restoreUiTimer brings them back after the manipulation completes.
            If e.CumulativeManipulation.Scale.X > 1.11 Then
                LeftSideGrid.Visibility = Visibility.Hidden
                RightSideGrid.Visibility = Visibility.Hidden
                CtrlMacroKeysPanel.Visibility = Visibility.Hidden
                BackBoardL.Width = 60
                BackBoardR.Width = 60
            End If
            ' Inertial movement is vertical only and is clamped to the primary screen; reaching
            ' either edge completes the manipulation.
            If e.IsInertial Then
                Top += e.DeltaManipulation.Translation.Y
                If Top < 0 Then
                    Top = 0
                    e.Complete()
                ElseIf Top > SystemParameters.PrimaryScreenHeight - Height Then
                    Top = SystemParameters.PrimaryScreenHeight - Height
                    e.Complete()
                End If
            Else
                ' boardScale = 3 - 2*scale, floored at 0: scale 1.2 gives 0.6 and boards 120 wide,
                ' while scale 1 gives 1, which is not below 0.98, so the window moves vertically
                ' by the cumulative translation.
                Dim boardScale As Double = e.CumulativeManipulation.Scale.X
                boardScale = 3 - boardScale * 2
                If boardScale < 0 Then
                    boardScale = 0
                End If
                If boardScale < 0.98 Then
                    If CtrlMacroKeysPanel.Visibility = Visibility.Visible Then
                        BackBoardL.Width = 200 * boardScale
                        BackBoardR.Width = 200 * boardScale
                    End If
                Else
                    Top += e.CumulativeManipulation.Translation.Y
                End If
            End If
        End If
    End Sub

    Private Sub Window_ManipulationInertiaStarting(sender As Object, e As Input.ManipulationInertiaStartingEventArgs)
        ' The negative factor reverses the release velocity and scales it to 18 percent; a
        ' vertical speed above 1 DIP per millisecond is then clamped to 1 in its own direction
        ' with X set to 0.
        e.TranslationBehavior.InitialVelocity *= -0.18
        If Math.Abs(e.TranslationBehavior.InitialVelocity.Y) > 1 Then
            e.TranslationBehavior.InitialVelocity = New Vector(0, Math.Sign(e.TranslationBehavior.InitialVelocity.Y))
        End If

        ' Deceleration is in DIPs per millisecond squared.
        e.TranslationBehavior.DesiredDeceleration = 0.00096


        e.Handled = True

    End Sub

    Private Sub Window_ManipulationCompleted(sender As Object, e As Input.ManipulationCompletedEventArgs)
        ' After a spread the panels stay hidden until restoreUiTimer fires 4 seconds later;
        ' otherwise the board widths are reset at once and the idle timer restarts.
        If CtrlMacroKeysPanel.Visibility = Visibility.Hidden Then
            restoreUiTimer.Start()
            CancelStandByMode()
        Else
            BackBoardL.Width = 200
            BackBoardR.Width = 200
            StartTimerStandByMode()
        End If

        LeftSideGrid_Layer1.Opacity = 0.01
        ' Releases any pad key still held when the touch ends, since no further delta would do it.
        If lastCrossAxisKnock > 0 Then
            KeyButton_UpSub(AxisUp)
            KeyButton_UpSub(AxisDown)
            KeyButton_UpSub(AxisLeft)
            KeyButton_UpSub(AxisRight)
            lastCrossAxisKnock = 0
        End If
    End Sub
    ''' <summary>
    ''' Built in the field initializer and not started here; ManipulationCompleted starts it and
    ''' RestoreUi stops it on its first tick, so it fires once per start.
    ''' </summary>
    Private WithEvents restoreUiTimer As DispatcherTimer = New DispatcherTimer With { _
        .Interval = TimeSpan.FromMilliseconds(4000) _
    }
    Private Sub RestoreUi(sender As Object, e As EventArgs) Handles restoreUiTimer.Tick
        restoreUiTimer.Stop()
        LeftSideGrid.Visibility = Visibility.Visible
        RightSideGrid.Visibility = Visibility.Visible
        CtrlMacroKeysPanel.Visibility = Visibility.Visible
        BackBoardL.Width = 200
        BackBoardR.Width = 200
        StartTimerStandByMode()
    End Sub

End Class

End Namespace
