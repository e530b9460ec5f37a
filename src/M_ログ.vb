Module M_ログ

    Public log1 As String = "" 'ログ全文
    Public log1_dummy As String = "" 'Form2に最後に表示したログ
    Private log1_lock As New Object

    ''' <summary>
    ''' Appends one time-stamped line to log1. The download and HTTP threads call this too, so the
    ''' append is locked.
    ''' </summary>
    Public Sub log1write(ByVal s As String)
        SyncLock log1_lock
            log1 &= Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & s & vbCrLf
        End SyncLock
    End Sub

End Module
