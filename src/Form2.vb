''' <summary>
''' Shows the shared log1 text in a resizable text box and lets the user copy it to the clipboard. A
''' timer redraws the box only when log1 has changed. On load, the window's saved position and size
''' are read from window2_status.txt and reapplied. On closing, the window is set back to normal
''' state and its rectangle is written to the same file, but only when start_ok is 1 and the window
''' is not far off-screen.
''' </summary>
Public Class Form2
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call F_window_location_set()
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' log1_dummy holds the last text shown, so the box is rebuilt only on change rather than
        ' on every tick.
        If log1 <> log1_dummy Then
            log1_dummy = log1
            TextBoxLog.SuspendLayout()
            TextBoxLog.Text = ""
            ' AppendText leaves the caret at the end, so the box scrolls to the newest entries.
            TextBoxLog.AppendText(log1)
            TextBoxLog.ResumeLayout()
        End If

    End Sub

    Private Sub Form2_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        TextBoxLog.Top = 0
        TextBoxLog.Left = 0
        TextBoxLog.Width = Me.Width - 16
        TextBoxLog.Height = Me.Height - 38

        ButtonCopy2Clip.Top = TextBoxLog.Top + TextBoxLog.Height - ButtonCopy2Clip.Height
        ' Shifting left by the scroll bar width keeps the button off the vertical scroll bar.
        ButtonCopy2Clip.Left = TextBoxLog.Left + TextBoxLog.Width - ButtonCopy2Clip.Width - SystemInformation.VerticalScrollBarWidth


    End Sub

    Private Sub F_window_location_write()

        If start_ok = 1 Then

            Dim window_hidden As Integer = 0
            Dim window_location As String = ""


            Dim hwnd As IntPtr = FindWindow(vbNullString, "ログ ImageInClip")
            Dim r As RECT
            If hwnd <> 0 Then
                If GetWindowRect(hwnd, r) = 1 Then

                    ' A top below -10000 counts as hidden, and nothing is written, so the earlier
                    ' saved position survives.
                    If r.top < -10000 Then window_hidden = 1
                    ' Stored as left,top,width,height; a rect 100,50,740,450 becomes
                    ' "window_location = 100,50,640,400".
                    window_location = "window_location = " & r.left & "," & r.top & "," & (r.right - r.left) & "," & (r.bottom - r.top) & vbCrLf

                End If
            End If

            If window_hidden = 0 Then
                Call str2file("window2_status.txt", window_location, "shift_jis", 1)
            End If
        End If

    End Sub

    Private Sub F_window_location_set()


        Dim line() As String
        line = file2line("window2_status.txt", "shift_jis")


        If line IsNot Nothing Then

            For i As Integer = 0 To line.Length - 1
                Dim Str = line(i).Split("="c)
                ' Lines without exactly one "=" are skipped.
                If Str.Length = 2 Then
                    Select Case trim8(Str(0))
                        Case "window_location"
                            Dim Str_item = trim8(Str(1)).Split(","c)
                            If Str_item.Length = 4 Then
                                Dim hwnd As IntPtr = FindWindow(vbNullString, "ログ ImageInClip")
                                If hwnd <> 0 Then
                                    ' The same -10000 threshold keeps an off-screen position from
                                    ' being restored.
                                    If Val(trim8(Str_item(1))) > -10000 Then
                                        Try
                                            ' Val turns non-numeric fields into 0, and any
                                            ' exception is swallowed, so a bad file cannot stop
                                            ' the form from loading.
                                            MoveWindow(hwnd, CInt(Val(trim8(Str_item(0)))), CInt(Val(trim8(Str_item(1)))), CInt(Val(trim8(Str_item(2)))), CInt(Val(trim8(Str_item(3)))), 1)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If

                    End Select
                End If
            Next
        End If

    End Sub


    Private Sub Form2_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Restoring normal state first means the saved rectangle is the normal size, not a
        ' minimised or maximised one.
        Me.WindowState = FormWindowState.Normal
        Call F_window_location_write()
    End Sub

    Private Sub ButtonCopy2Clip_Click(sender As Object, e As EventArgs) Handles ButtonCopy2Clip.Click
        Try
            Clipboard.SetText(log1)
            Call log1write("ログをクリップボードへコピーしました。")
        Catch ex As Exception
            Call log1write("ログのクリップボードへのコピーに失敗しました。" & ex.Message)
        End Try

    End Sub
End Class
