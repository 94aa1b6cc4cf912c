' Runs an on-screen key panel that sends keys to whichever other application is in the foreground,
' without taking focus itself. Once the native window exists, a message hook refuses mouse
' activation and adjusts the drag rectangle. A 100 ms timer then follows the foreground window,
' attaches its input to this thread and hands focus back if the panel ever becomes foreground.
' Button handlers turn the pressed element into a virtual key for the key senders.
Imports System.Windows
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Windows.Threading

Imports Net.Talnotra.Tools
Imports SendKey = Net.Talnotra.Tools.Win32.Api.SendKey
Imports System.Windows.Input
Imports Screen = System.Windows.Forms.Screen

Namespace ScreenKeyController
    Partial Class RightWindow
        Dim rightWindowReference As RightWindow
        ''' <summary>
        ''' Set by HookStart; every timer tick reads its Handle, so it must exist before the timer
        ''' starts.
        ''' </summary>
        Dim hwndSourceObj As HwndSource
        WithEvents timerForegroundOtherAppication As DispatcherTimer

        <DllImport("user32.dll")>
        Private Shared Function GetForegroundWindow() As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetWindowThreadProcessId(hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Shared Function AttachThreadInput(idAttach As Integer, idAttachTo As Integer, fAttach As Boolean) As Boolean
        End Function


        ''' <summary>
        ''' Matches the Win32 RECT that WM_MOVING's lparam points to, so the field order must stay
        ''' Left, Top, Right, Bottom for marshalling.
        ''' </summary>
        Private Structure SimpleRECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        Sub New()
            ' この呼び出しは、デザイナで必要です。
            Me.InitializeComponent()
        End Sub

        Private leftWindowValue As Window = Nothing
        ''' <summary>
        ''' This is the window whose Top follows this one. It can be set only once, and a later
        ''' non-Nothing assignment throws.
        ''' </summary>
        WriteOnly Property leftWindow As Window
            Set(value As Window)
                If Me.leftWindowValue Is Nothing Then
                    Me.leftWindowValue = value
                Else
                    Throw New ApplicationException("ウィンドウ参照は、1度しか代入できません。")
                End If
            End Set
        End Property

        Protected Overrides Sub OnSourceInitialized(e As System.EventArgs)
            MyBase.OnSourceInitialized(e)
            ' Docks the panel flush with the primary screen's right edge, both widths in DIPs, e.g.
            ' 1920 - 300 gives Left = 1620.
            Me.Left = SystemParameters.PrimaryScreenWidth - Me.Width
            Net.Talnotra.Tools.Wpf.Api.AeroGlass.ApllyAeroGrass(Me, New Net.Talnotra.Tools.Wpf.Api.AeroGlass.Margins(-1))

            ' The hook is installed before the timer starts because the first Tick reads
            ' hwndSourceObj.Handle.
            HookStart()
            ApplicationForegroundStart()

            Net.Talnotra.Tools.Wpf.Api.AeroGlass.ApllyAeroGrass(Me, New Net.Talnotra.Tools.Wpf.Api.AeroGlass.Margins(-1))
        End Sub

        Private Sub HookStart()
            hwndSourceObj = PresentationSource.FromVisual(Me)
            hwndSourceObj.AddHook(New HwndSourceHook(AddressOf WindowProc))
        End Sub

        Private Sub HookEnd()
            hwndSourceObj.RemoveHook(New HwndSourceHook(AddressOf WindowProc))
            ' After this the Tick handler would fail on hwndSourceObj, so ApplicationForegroundEnd
            ' must run first.
            hwndSourceObj.Dispose()
            hwndSourceObj = Nothing
        End Sub

        Private Function WindowProc(hwnd As IntPtr, msg As Integer, wparam As IntPtr, lparam As IntPtr, ByRef handled As Boolean) As IntPtr
            ' Returning MA_NOACTIVATE keeps a click on the panel from activating it, so the target
            ' application keeps keyboard focus.
            If msg = 33 Then '33:WM_MOUSEACTIVATE
                handled = True
                Return New IntPtr(3) 'MA_NOACTIVATE
            End If
            If msg = 534 Then 'WM_MOVING
                Try
                    ' lparam holds the proposed drag rectangle. Right is overwritten with the
                    ' primary screen's pixel width and written back, and marshalling errors are
                    ' ignored. handled stays False, so default processing goes on with the changed
                    ' rectangle, and all messages except WM_MOUSEACTIVATE return IntPtr.Zero.
                    Dim r As SimpleRECT = CType(Marshal.PtrToStructure(lparam, GetType(SimpleRECT)), SimpleRECT)
                    r.Right = Screen.PrimaryScreen.Bounds.Width
                    Marshal.StructureToPtr(r, lparam, True)
                Catch ex As Exception
                End Try
            End If

        End Function


        Private Sub ApplicationForegroundStart()
            ' Setting IsEnabled starts the timer at once, so it ticks every 100 ms on the UI
            ' thread.
            Me.timerForegroundOtherAppication = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100), .IsEnabled = True}
        End Sub

        Private Sub ApplicationForegroundEnd()
            If Me.timerForegroundOtherAppication IsNot Nothing Then
                Me.timerForegroundOtherAppication.Stop()
                Me.timerForegroundOtherAppication = Nothing
            End If
        End Sub

        Private Sub timerForegroundOtherAppication_Tick(sender As Object, e As EventArgs) Handles timerForegroundOtherAppication.Tick
            ' Static locals are initialised on the first Tick only and keep their values between
            ' ticks.
            Static selfThreadID As Integer = GetWindowThreadProcessId(Me.hwndSourceObj.Handle, Nothing)
            Static lastForegroundWindowHandle As IntPtr = IntPtr.Zero

            Dim handleOfForegroundApplication As IntPtr = GetForegroundWindow()
            ' If the panel itself became foreground, focus goes straight back to the last other
            ' window. Until another window has been recorded, nothing is done.
            If handleOfForegroundApplication = Me.hwndSourceObj.Handle AndAlso lastForegroundWindowHandle <> IntPtr.Zero Then
                SetForegroundWindow(lastForegroundWindowHandle)
            ElseIf handleOfForegroundApplication <> lastForegroundWindowHandle Then
                ' Input is detached from the last window's thread before it is attached to the new one.
                AttachThreadInput(selfThreadID, GetWindowThreadProcessId(lastForegroundWindowHandle, Nothing), False)
                AttachThreadInput(selfThreadID, GetWindowThreadProcessId(handleOfForegroundApplication, Nothing), True)
                lastForegroundWindowHandle = handleOfForegroundApplication
            End If
        End Sub

        Private Sub Window_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
            If e.LeftButton = MouseButtonState.Pressed Then
                Me.DragMove()
            End If
        End Sub
        Private Sub Window_LocationChanged(sender As Object, e As EventArgs)
            If Me.leftWindowValue IsNot Nothing Then
                ' Only the vertical position is copied, so the companion window stays level with
                ' this panel and keeps its own Left.
                Me.leftWindowValue.Top = Me.Top
            End If
        End Sub

        Private Sub KeyButton_MouseClick(sender As Object, e As System.Windows.RoutedEventArgs)
            e.Handled = True
            ' A click sends a whole key press, while touch splits it into separate down and up
            ' calls.
            KeyN.KeyPress(GetVirtualKeyByObject(sender))
        End Sub

        Private Sub KeyButton_TouchDown(sender As Object, e As System.Windows.Input.TouchEventArgs)
            e.Handled = True
            KeyN.KeyDown(GetVirtualKeyByObject(sender))
        End Sub
        Private Sub KeyButton_TouchUp(sender As Object, e As System.Windows.Input.TouchEventArgs)
            e.Handled = True
            KeyN.KeyUp()
        End Sub
        Private Sub ModifiedKeyButton_MouseClick(sender As Object, e As System.Windows.RoutedEventArgs)
            e.Handled = True
            Dim key As SendKey.VirtualKeys = GetVirtualKeyByObject(sender)
            ' The sender is picked from KeyM by key. A click passes 600 as an extra argument,
            ' while touch-down omits it and touch-up releases the key explicitly.
            KeyM(key).KeyDown(key, 600)
        End Sub
        Private Sub ModifiedKeyButton_TouchDown(sender As Object, e As System.Windows.Input.TouchEventArgs)
            e.Handled = True
            Dim key As SendKey.VirtualKeys = GetVirtualKeyByObject(sender)
            KeyM(key).KeyDown(key)
        End Sub
        Private Sub ModifiedKeyButton_TouchUp(sender As Object, e As System.Windows.Input.TouchEventArgs)
            e.Handled = True
            Dim key As SendKey.VirtualKeys = GetVirtualKeyByObject(sender)
            KeyM(key).KeyUp()
        End Sub

    End Class
End Namespace
