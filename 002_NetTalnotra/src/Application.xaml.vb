' Defines the WPF application object, whose one added member builds assembly metadata for the
' running assembly on request.
Option Strict Off
Option Explicit On

Namespace ScreenKeyController

Partial Friend Class Application
    Inherits System.Windows.Application

    Public Sub New()
        MyBase.New()
    End Sub

    <System.Diagnostics.DebuggerHidden()> _
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new instance is built on every read; nothing is cached.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class

End Namespace
