Public Class Form4

    ''' <summary>
    ''' Shows the current settings as Form1 writes them to window_status.txt.
    ''' </summary>
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Form1.F_window_location_write()
        TextBoxSettings.Text = file2str("window_status.txt", "shift_jis")
    End Sub

    ''' <summary>
    ''' Writes the text back and has Form1 read it again. A changed image_count_limit waits in
    ''' image_count_limit_update for the next start, because the picture boxes are made once.
    ''' </summary>
    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        Dim running_limit As Integer = image_count_limit
        str2file("window_status.txt", TextBoxSettings.Text, "shift_jis", 1)
        Form1.F_window_location_set()
        If image_count_limit <> running_limit Then
            image_count_limit_update = image_count_limit
        Else
            image_count_limit_update = 0
        End If
        image_count_limit = running_limit
        Form1.Modify_ImageBoxs()
        Form1.show_PictureBoxs()
        F_window_location_write_ON = 1
        log1write("設定を保存しました")
    End Sub

End Class
