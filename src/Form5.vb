Public Class Form5

    Private Sub Form5_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        WebBrowser1.Navigate(movie_URL)
    End Sub

    ''' <summary>
    ''' movie_URL is cleared, or Form1's timer would open the window again at once.
    ''' </summary>
    Private Sub Form5_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        movie_URL = ""
    End Sub

End Class
