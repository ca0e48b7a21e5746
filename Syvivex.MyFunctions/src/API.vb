' Window helpers for the Syvivex controls and programs. HideCaret goes to user32 on Windows; under
' Mono, whose Windows Forms has no user32, it goes to the same caret call of Mono's own windowing
' layer. SuspendDrawing and ResumeDrawing stop and restart layout and painting in managed code.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public NotInheritable Class API

    <DllImport("user32.dll", EntryPoint:="HideCaret")> _
    Private Shared Function HideCaretUser32(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Mono's XplatUI, or Nothing with the .NET Framework's Windows Forms.
    ''' </summary>
    Private Shared ReadOnly _XplatUI As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")

    Public Shared Sub HideCaret(ByVal Handle As IntPtr)
        If _XplatUI Is Nothing Then
            HideCaretUser32(Handle)
        Else
            _XplatUI.GetMethod("CaretVisible", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {Handle, False})
        End If
    End Sub

    Public Shared Sub SuspendDrawing(ByVal Control As Control)
        Control.SuspendLayout()
    End Sub

    Public Shared Sub ResumeDrawing(ByVal Control As Control)
        Control.ResumeLayout()
        Control.Refresh()
    End Sub

End Class
