' Stand-in for the user32 window calls (FindWindow, GetWindowRect, MoveWindow, ScrollWindowEx).
' Mono has no Windows DLLs, so these work on the program's own open forms through WinForms.
Module M_ウィンドウ関連

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' The open form whose Text is lpWindowName, else 0. The class name is not used.
    ''' </summary>
    Public Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        For Each f As Form In Application.OpenForms
            If f.Text = lpWindowName Then
                Return f.Handle
            End If
        Next
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' The window's screen bounds. 1 on success, else 0.
    ''' </summary>
    Public Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Integer
        Dim c As Control = Control.FromHandle(hWnd)
        If c Is Nothing Then
            Return 0
        End If
        lpRect.Left = c.Left
        lpRect.Top = c.Top
        lpRect.Right = c.Right
        lpRect.Bottom = c.Bottom
        Return 1
    End Function

    Public Function MoveWindow(ByVal hWnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer
        Dim c As Control = Control.FromHandle(hWnd)
        If c Is Nothing Then
            Return 0
        End If
        c.Bounds = New Rectangle(x, y, nWidth, nHeight)
        If bRepaint <> 0 Then
            c.Refresh()
        End If
        Return 1
    End Function

    ''' <summary>
    ''' With flag 1 (SW_SCROLLCHILDREN) the child controls move by dx, dy. The rectangles and the
    ''' region are not used.
    ''' </summary>
    Public Function ScrollWindowEx(ByVal hWnd As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal prcScroll As IntPtr, ByVal prcClip As IntPtr, ByVal hrgnUpdate As IntPtr, ByVal prcUpdate As IntPtr, ByVal flags As Integer) As Integer
        Dim c As Control = Control.FromHandle(hWnd)
        If c Is Nothing Then
            Return 0
        End If
        If (flags And 1) = 1 Then
            For Each child As Control In c.Controls
                child.Location = New Point(child.Left + dx, child.Top + dy)
            Next
        End If
        c.Invalidate()
        Return 1
    End Function

End Module
