' Sets AppUtil.NotRun at startup when another process with the same name is already running. It
' does not end the process itself.
Imports Net.Talnotra.Tools.Win32.Api
Imports System
Imports System.Windows.Controls
Imports System.Windows

Namespace ScreenKeyController

Partial Friend Class Application

    ''' <summary>
    ''' Application起動時イベント
    ''' メソッド･イベント･プロパティは先にプロセスチェック、メインウィンドウ表示してからでないと動かない
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs)
        ' The count includes this process, so only a result above one means another copy exists.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            AppUtil.NotRun = True
        End If
    End Sub

End Class

End Namespace
