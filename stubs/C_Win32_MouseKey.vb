' Stand-in for the Win32 key and redraw calls (GetAsyncKeyState, WM_SETREDRAW). Mono has no
' Windows DLLs, so these use what WinForms itself knows.
Public Class C_Win32_MouseKey

    ''' <summary>
    ''' Nonzero while the key is down. Only the Ctrl key is known (Control.ModifierKeys).
    ''' </summary>
    Public Shared Function GetAsyncKeyState(ByVal vKey As Keys) As Short
        If vKey = Keys.ControlKey AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Return &H8000S
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Suspends the drawing of the control and its children until EndControlUpdate.
    ''' </summary>
    Public Shared Sub BeginControlUpdate(ByVal ctrl As Control)
        ctrl.SuspendLayout()
    End Sub

    Public Shared Sub EndControlUpdate(ByVal ctrl As Control)
        ctrl.ResumeLayout()
        ctrl.Refresh()
    End Sub

End Class
