Module M_ライブラリ

    ''' <summary>
    ''' 1 when the file exists, else 0.
    ''' </summary>
    Public Function file_exist(ByVal path As String) As Integer
        If IO.File.Exists(path) Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' 1 when the folder exists, else 0.
    ''' </summary>
    Public Function folder_exist(ByVal path As String) As Integer
        If IO.Directory.Exists(path) Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The text between the first start_str found at or after from (and not after limit) and the
    ''' next end_str. "" when either is missing.
    ''' </summary>
    Public Function Instr_pickup(ByVal s As String, ByVal start_str As String, ByVal end_str As String, ByVal from As Integer, ByVal limit As Integer) As String
        If String.IsNullOrEmpty(s) OrElse from < 0 OrElse from > s.Length Then
            Return ""
        End If
        Dim p1 As Integer = s.IndexOf(start_str, from, StringComparison.Ordinal)
        If p1 < 0 OrElse p1 > limit Then
            Return ""
        End If
        p1 += start_str.Length
        Dim p2 As Integer = s.IndexOf(end_str, p1, StringComparison.Ordinal)
        If p2 < 0 Then
            Return ""
        End If
        Return s.Substring(p1, p2 - p1)
    End Function

    Public Function instr_pickup_para(ByVal s As String, ByVal start_str As String, ByVal end_str As String, ByVal from As Integer) As String
        Return Instr_pickup(s, start_str, end_str, from, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' Unix seconds (UTC).
    ''' </summary>
    Public Function time2unix(ByVal t As Date) As Integer
        Return CInt(Math.Floor((t.ToUniversalTime() - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
    End Function

    ''' <summary>
    ''' Trim of spaces, full-width spaces, tabs, CR and LF.
    ''' </summary>
    Public Function trim8(ByVal s As String) As String
        Return s.Trim(" "c, ChrW(&H3000), ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' A relative path made absolute against the exe's folder. An absolute path stays.
    ''' </summary>
    Public Function path_s2z(ByVal rel As String) As String
        If IO.Path.IsPathRooted(rel) Then
            Return rel
        End If
        Return IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), rel)
    End Function

    ''' <summary>
    ''' The current directory becomes the exe's folder, which the relative file names rely on.
    ''' </summary>
    Public Sub F_set_ppath4program()
        IO.Directory.SetCurrentDirectory(path_s2z(""))
    End Sub

    Public Sub deletefile(ByVal path As String)
        Try
            IO.File.Delete(path)
        Catch ex As Exception
            log1write("【エラー】" & path & "の削除に失敗しました。" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GET decoded with encoding. The User-Agent header is sent only when user_agent is not empty.
    ''' "" on any failure, logged unless quiet = 1.
    ''' </summary>
    Public Function get_html_by_webclient(ByVal url As String, ByVal encoding As String, ByVal user_agent As String, ByVal quiet As Integer) As String
        Try
            Using wc As New Net.WebClient
                wc.Encoding = System.Text.Encoding.GetEncoding(encoding)
                If user_agent.Length > 0 Then
                    wc.Headers.Add("User-Agent", user_agent)
                End If
                Return wc.DownloadString(url)
            End Using
        Catch ex As Exception
            If quiet <> 1 Then
                log1write("【エラー】" & url & "の取得に失敗しました。" & ex.Message)
            End If
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' mode 1 overwrites, any other mode appends.
    ''' </summary>
    Public Sub str2file(ByVal file_name As String, ByVal text As String, ByVal encoding As String, ByVal mode As Integer)
        Try
            If mode = 1 Then
                IO.File.WriteAllText(file_name, text, System.Text.Encoding.GetEncoding(encoding))
            Else
                IO.File.AppendAllText(file_name, text, System.Text.Encoding.GetEncoding(encoding))
            End If
        Catch ex As Exception
            log1write("【エラー】" & file_name & "の書き込みに失敗しました。" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The lines of the file, Nothing when it is missing.
    ''' </summary>
    Public Function file2line(ByVal file_name As String, ByVal encoding As String) As String()
        If file_exist(file_name) = 1 Then
            Return IO.File.ReadAllLines(file_name, System.Text.Encoding.GetEncoding(encoding))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The text of the file, "" when it is missing.
    ''' </summary>
    Public Function file2str(ByVal file_name As String, ByVal encoding As String) As String
        If file_exist(file_name) = 1 Then
            Return ReadAllTexts(file_name, encoding)
        End If
        Return ""
    End Function

    Public Function ReadAllTexts(ByVal path As String, ByVal encoding As String) As String
        Return IO.File.ReadAllText(path, System.Text.Encoding.GetEncoding(encoding))
    End Function

    Public Function ReadAllBytes(ByVal path As String) As Byte()
        Return IO.File.ReadAllBytes(path)
    End Function

    ''' <summary>
    ''' 1 on success, else 0.
    ''' </summary>
    Public Function WriteAllBytes(ByVal path As String, ByVal bytes As Byte()) As Integer
        Try
            IO.File.WriteAllBytes(path, bytes)
            Return 1
        Catch ex As Exception
            log1write("【エラー】" & path & "の書き込みに失敗しました。" & ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' How often part occurs in s.
    ''' </summary>
    Public Function count_str(ByVal s As String, ByVal part As String) As Integer
        Return (s.Length - s.Replace(part, "").Length) \ part.Length
    End Function

    ''' <summary>
    ''' Split on delimiter with each item trimmed.
    ''' </summary>
    Public Function set_string_array(ByVal s As String, ByVal delimiter As String) As String()
        Dim items() As String = Split(s, delimiter)
        For i As Integer = 0 To items.Length - 1
            items(i) = items(i).Trim
        Next
        Return items
    End Function

    ''' <summary>
    ''' GET on a background thread. The answer is not used, a failure is logged.
    ''' </summary>
    Public Sub SendWEBRequestTextAsync3(ByVal url As String)
        Dim t As New Threading.Thread(Sub() get_html_by_webclient(url, "UTF-8", "", 0))
        t.IsBackground = True
        t.Start()
    End Sub

End Module
