' Maps on-screen WPF controls to virtual keys or to named custom functions, and holds the shared
' key-press helpers those keys are sent through. Both lookup functions go through GetKeyNames,
' which reads a control's Tag and then its Content or Header. They return the match from the first
' name that hits, trying Tag before the caption. KeyN is one shared repeating-key presser, and
' KeyM holds one modifier presser per modifier key. KeyM stays empty until InitKeyM runs, so it
' must be called before any lookup into it.
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows
Imports System.Linq
Imports Net.Talnotra.Tools.Win32.Api

Namespace ScreenKeyController


''' <summary>
''' アプリケーション全体用の各種機能
''' </summary>
''' <remarks></remarks>
Public Class AppUtil
    ''' <summary>
    ''' プロセスチェックによるExit待ち
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared NotRun As Boolean = False

    Public Shared ReadOnly KeyN As New KeyboardNormalKeyPress
    ''' <summary>
    ''' Keyed by the four modifier keys listed in InitKeyM; indexing with any other key throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Shared ReadOnly KeyM As New Dictionary(Of SendKey.VirtualKeys, KeyboardModifiredKeyPress)

    Public Shared Sub InitKeyM()
        Dim modifierKeys() As SendKey.VirtualKeys = New SendKey.VirtualKeys() {SendKey.VirtualKeys.VK_SHIFT, SendKey.VirtualKeys.VK_CONTROL, SendKey.VirtualKeys.VK_MENU, SendKey.VirtualKeys.VK_LWIN}
        With KeyM
            ' Clearing first lets InitKeyM run again without Add throwing on a duplicate key.
            .Clear()
            Dim ModifireKey As SendKey.VirtualKeys
            For Each ModifireKey In modifierKeys
                KeyM.Add(ModifireKey, New KeyboardModifiredKeyPress)
            Next
        End With
    End Sub

    Public Shared Function GetVirtualKeyByObject(ByVal obj As Object) As SendKey.VirtualKeys
        ' Nothing here covers both an unsupported control type and a control whose names are all
        ' empty; either way the result is 0.
        Dim keyNames() As String = GetKeyNames(obj)
        If keyNames Is Nothing Then Return CType(0, SendKey.VirtualKeys)

        Dim oneKey As String
        Dim VirtualKey As SendKey.VirtualKeys
        ' For each name, normal keys are tried before modifier keys. For example, an empty Tag and
        ' the Content "Shift" reach only "Shift", which gives VK_SHIFT.
        For Each oneKey In keyNames
            VirtualKey = KeyboardNormalKeyPress.GetVirtualKey(oneKey)
            If VirtualKey <> CType(0, SendKey.VirtualKeys) Then Return VirtualKey
            VirtualKey = KeyboardModifiredKeyPress.GetVirtualKey(oneKey)
            If VirtualKey <> CType(0, SendKey.VirtualKeys) Then Return VirtualKey
        Next

        Return CType(0, SendKey.VirtualKeys)
    End Function

    Private Shared Function GetKeyNames(ByVal obj As Object) As String()
        Dim ret() As String = Nothing
        If TypeOf (obj) Is Grid Then
            ' A Grid has no caption, so only its Tag is used.
            ret = New String() {CStrSafe(obj.Tag)}
        ElseIf TypeOf (obj) Is Button OrElse TypeOf (obj) Is Primitives.RepeatButton Then
            ret = New String() {CStrSafe(obj.Tag), CStrSafe(obj.Content)}
        ElseIf TypeOf (obj) Is MenuItem Then
            ret = New String() {CStrSafe(obj.Tag), CStrSafe(obj.Header)}
        Else
            Return Nothing
        End If

        ' Drops empty names so a missing Tag does not hide the caption text.
        ret = ret.Where(Function(oneKey) Not String.IsNullOrEmpty(oneKey)).ToArray()
        If ret.Length = 0 Then Return Nothing
        Return ret
    End Function

    Private Shared Function CStrSafe(ByVal strObj As Object) As String
        If Not strObj Is Nothing Then Return strObj.ToString
        Return ""
    End Function

    Public Shared Function GetCustomFunctionName(ByVal obj As Object) As String
        Dim keyNames() As String = GetKeyNames(obj)
        If keyNames Is Nothing Then Return ""
        Dim oneKey As String
        For Each oneKey In keyNames
            ' ToLower makes Latin names case-insensitive. For example, a Tag of "Ctrl+C" gives
            ' "Copy", and a name that fits no case falls through to the next name.
            Select Case oneKey.ToLower
                Case "ctrl+a", "selectall", "すべて選択", "全て選択", "全選択"
                    Return "SelectAll"
                Case "ctrl+c", "copy", "コピー"
                    Return "Copy"
                Case "ctrl+v", "paste", "貼り付け", "貼付け", "ペースト"
                    Return "Paste"
                Case "minimize", "hide", "最小化"
                    Return "Minimize"
            End Select
        Next
        Return ""
    End Function

End Class

End Namespace
