' Stand-in for the local service on 127.0.0.1:40033 (TVRVLauncher) that ImageInClip asks for the
' posts anchoring a post, and tells which post to reply to. It answers from 2ch dat files given at
' start, one post a line as name<>mail<>date ID:xxx<>body<>title, named <thread number>.dat.
'   TVRVLauncher.exe <reply record file> <thread>.dat [<thread>.dat ...]
Module TVRVLauncher

    Private dat_files As New Collections.Generic.Dictionary(Of String, String)
    Private record_file As String = ""

    Sub Main(ByVal args() As String)
        record_file = args(0)
        For i As Integer = 1 To args.Length - 1
            dat_files(IO.Path.GetFileNameWithoutExtension(args(i))) = args(i)
        Next
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:40033/")
        listener.Start()
        Console.WriteLine("TVRVLauncher stand-in listening on 127.0.0.1:40033")
        While True
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Dim temp As String = context.Request.QueryString("temp") & ""
            Dim answer As String
            Select Case context.Request.Url.LocalPath
                Case "/WI_search_anchor.html"
                    answer = search_anchor(temp)
                Case "/WI_AnchorNumber.html"
                    IO.File.AppendAllText(record_file, temp & vbLf)
                    answer = "OK"
                Case Else
                    answer = "failed"
            End Select
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "text/plain; charset=UTF-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' temp is "thread,res,n,1,1[,board]". The answer is the title line, the post, a
    ''' ======================= line and each post that anchors it (>>res), then [1000+] once
    ''' the thread has 1000 posts. "failed" for an unknown thread or post.
    ''' </summary>
    Function search_anchor(ByVal temp As String) As String
        Dim para() As String = temp.Split(","c)
        If para.Length < 2 OrElse Not dat_files.ContainsKey(para(0)) Then
            Return "failed"
        End If
        Dim res As Integer = CInt(Val(para(1)))
        Dim lines() As String = IO.File.ReadAllLines(dat_files(para(0)), Text.Encoding.UTF8)
        If res < 1 OrElse res > lines.Length Then
            Return "failed"
        End If
        Dim title As String = dat_field(lines(0), 4)
        If title.Length = 0 Then
            title = "スレタイ不明"
        End If
        Dim answer As String = "■ " & title & "." & vbCrLf & format_post(lines(res - 1), res) & "=======================" & vbCrLf
        Dim anchor As New Text.RegularExpressions.Regex("&gt;&gt;" & res.ToString & "(?!\d)|>>" & res.ToString & "(?!\d)")
        For i As Integer = res To lines.Length - 1
            If anchor.IsMatch(dat_field(lines(i), 3)) Then
                answer &= format_post(lines(i), i + 1)
            End If
        Next
        If lines.Length >= 1000 Then
            answer &= "[1000+]"
        End If
        Return answer
    End Function

    Function dat_field(ByVal line As String, ByVal index As Integer) As String
        Dim fields() As String = Split(line, "<>")
        If fields.Length > index Then
            Return fields(index).Trim
        End If
        Return ""
    End Function

    ''' <summary>
    ''' "【res】　　　id" and the body, each line ending in CRLF.
    ''' </summary>
    Function format_post(ByVal line As String, ByVal res As Integer) As String
        Dim id As String = ""
        Dim p As Integer = dat_field(line, 2).IndexOf("ID:")
        If p >= 0 Then
            id = dat_field(line, 2).Substring(p + 3).Split(" "c)(0)
        End If
        Dim body As String = Text.RegularExpressions.Regex.Replace(dat_field(line, 3), "\s*<br>\s*", vbCrLf)
        body = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(body, "<[^>]+>", ""))
        Return "【" & res.ToString & "】　　　" & id & vbCrLf & body & vbCrLf
    End Function

End Module
