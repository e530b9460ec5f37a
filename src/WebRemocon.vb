''' <summary>
''' Serves files from a local folder over HTTP with HttpListener, and builds MP4 thumbnails on
''' request. Web_Start opens the listener and queues OnRequested. For each request, OnRequested
''' queues the next one, picks a content type through get_mimetype and maps the URL path under
''' _wwwroot. It then writes an HTML page, a thumbnail, a file, a bundled placeholder image or
''' ERROR_PAGE output, and closes the response. Thumbnails go from get_mp4_thumbnail through
''' DownloadLargeFileAsync, which fetches only the head of the video, to F_make_thumbnail2, which
''' runs ffprobe and ffmpeg on a temporary copy. The MIME fields and html_publish_method are read on
''' every request, so they can be set after construction.
''' </summary>
Public Class WebRemocon
    ''' <summary>
    ''' Web_Start sets this True before opening the listener, and requestStop sets it False; it
    ''' stays True if opening fails, because the Catch does not reset it.
    ''' </summary>
    Public _isWebStart As Boolean = False
    ''' <summary>
    ''' Created in Web_Start and aborted by requestStop; it stays Nothing when Web_Start returns
    ''' early for port 0.
    ''' </summary>
    Dim _listener As Net.HttpListener = Nothing

    ''' <summary>
    ''' Request paths are appended to this folder, and is_under_wwwroot compares against it with a
    ''' trailing backslash added. Temporary MP4 files also go here when no thumbnail folder is
    ''' configured.
    ''' </summary>
    Dim _wwwroot As String = ""
    ''' <summary>
    ''' Zero makes Web_Start refuse to start.
    ''' </summary>
    Dim _wwwport As Integer = 0

    ''' <summary>
    ''' Used when get_mimetype finds nothing. When it is non-empty it takes precedence over the
    ''' built-in extension table in OnRequested, so every unmatched extension gets this one type.
    ''' </summary>
    Public _MIME_TYPE_DEFAULT As String = ""
    ''' <summary>
    ''' Entries take the form "ext:type" with no dot, e.g. "mp4:video/mp4". An entry that splits on
    ''' ':' into anything other than two parts is skipped, so a type containing a colon never
    ''' matches.
    ''' </summary>
    Public _MIME_TYPE() As String
    ''' <summary>
    ''' 1 writes HTML through a StreamWriter; any other value writes raw UTF-8 bytes with one retry.
    ''' </summary>
    Public html_publish_method As Integer = 1
    Sub New(wwwroot As String, wwwport As Integer)
        _wwwroot = wwwroot
        _wwwport = wwwport
    End Sub

    ''' <summary>
    ''' Looks up the text after the last dot in _MIME_TYPE, compares it case-sensitively, and
    ''' returns the first match or "". For "/v/a.mp4" with entry "mp4:video/mp4", ext is ".mp4",
    ''' then "mp4", and the result is "video/mp4". A dot in a folder name also counts: "/v.d/a"
    ''' yields "d/a", which matches nothing.
    ''' </summary>
    Private Function get_mimetype(url As String) As String
        Dim rtn As String = ""

        Dim p As Integer = url.LastIndexOf(".")
        If p >= 0 Then
            Dim ext As String = url.Substring(p)
            ' Substring(p) always runs to the end, so the first test holds whenever a dot was
            ' found. The length test rejects a trailing dot, as in "/v/a.".
            If url.Length - p = ext.Length And ext.Length > 1 Then
                ext = ext.Substring(1)
                If _MIME_TYPE IsNot Nothing Then
                    Dim line As String()
                    For i As Integer = 0 To _MIME_TYPE.Length - 1
                        line = _MIME_TYPE(i).Split(":")
                        If line IsNot Nothing AndAlso line.Length = 2 AndAlso ext = line(0) Then
                            rtn = line(1)
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' GetFullPath resolves both paths, so "..\" segments are collapsed before the prefix check.
    ''' The appended backslash keeps a sibling such as "C:\www2\a" from passing for root "C:\www".
    ''' Any exception from GetFullPath, such as one for illegal characters, gives False.
    ''' </summary>
    Private Function is_under_wwwroot(path As String) As Boolean
        Try
            Dim root As String = System.IO.Path.GetFullPath(_wwwroot.TrimEnd("\"c) & "\")
            Dim full As String = System.IO.Path.GetFullPath(path)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns ERROR.html from _wwwroot with %ERRORTITLE% and %ERRORMESSAGE% replaced by the
    ''' arguments and %ERRORRELOAD% removed. When that template is absent it returns a minimal UTF-8
    ''' HTML page. title and body are inserted as given, so they may carry markup.
    ''' </summary>
    Function ERROR_PAGE(title As String, body As String, Optional a As Integer = 0) As String
        Dim html As String = ""

        If file_exist(_wwwroot & "\ERROR.html") = 1 Then
            html = ReadAllTexts(_wwwroot & "\ERROR.html", "UTF-8")
            html = html.Replace("%ERRORTITLE%", title)
            html = html.Replace("%ERRORMESSAGE%", body)
            Dim errorreload As String = ""
            html = html.Replace("%ERRORRELOAD%", errorreload)
        Else
            html &= "<!doctype html>" & vbCrLf
            html &= "<html>" & vbCrLf
            html &= "<head>" & vbCrLf
            html &= "<title>" & title & "</title>" & vbCrLf
            html &= "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf
            html &= "</head>" & vbCrLf
            html &= "<body>" & vbCrLf
            html &= body & vbCrLf
            html &= "<br><br>" & vbCrLf
            html &= "</body>" & vbCrLf
            html &= "</html>" & vbCrLf
        End If
        Return html
    End Function

    ''' <summary>
    ''' Abort closes the listener and drops any queued requests. If Web_Start never created the
    ''' listener, the resulting NullReferenceException is caught and logged here.
    ''' </summary>
    Public Sub requestStop()
        _isWebStart = False
        Try
            _listener.Abort()
        Catch ex As Exception
            log1write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the listener on every host name for the configured port and queues the first
    ''' OnRequested callback. A failure to start is logged and shown in a message box that asks for
    ''' web.bat to be run as administrator; it is not rethrown.
    ''' </summary>
    Public Sub Web_Start()

        If _wwwport = 0 Then
            log1write("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
            MsgBox("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
            Exit Sub
        End If

        Try
            _isWebStart = True
            Dim path As String = _wwwroot

            Dim url As String = "http://+:" & _wwwport & "/"
            _listener = New Net.HttpListener
            _listener.Prefixes.Add(url)
            _listener.Start()

            ' The listener is passed as state so that OnRequested can recover it from AsyncState.
            _listener.BeginGetContext(AddressOf OnRequested, _listener)

        Catch ex As Exception
            log1write("【エラー】HTTPサーバの開始に失敗しました。web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
            MsgBox("【エラー】HTTPサーバの開始に失敗しました。" & vbCrLf & "web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles one accepted request. It queues the next BeginGetContext first, so another request
    ''' can be accepted while this one is processed, and then ends this one. Branches are tried in
    ''' order: HTML pages and WI_ commands, getmp4thumb thumbnails, then files, placeholder images
    ''' or the error page. Every branch ends by closing the response.
    ''' </summary>
    Public Sub OnRequested(result As IAsyncResult)
        Try

            Dim listener As Net.HttpListener = CType(result.AsyncState, Net.HttpListener)

            ' 次のリクエストを処理するための非同期処理を登録
            listener.BeginGetContext(AddressOf OnRequested, listener)

            ' When the listener has stopped, the request is left without EndGetContext and the
            ' method returns.
            If Not listener.IsListening Then
                log1write("listening finished.")
                Exit Sub
            End If

            Dim encoding As String = ""

            ' リクエストオブジェクトを取得
            Dim context As Net.HttpListenerContext = listener.EndGetContext(result)

            ' RawUrl is the undecoded path and query, so the thumbnail parameters taken from it
            ' are URL-decoded later.
            Dim url As String = context.Request.RawUrl

            Dim requestfile As String = System.IO.Path.GetExtension(url)

            Dim objReq As Net.HttpListenerRequest = Nothing
            Dim objRes As Net.HttpListenerResponse = Nothing
            Dim objSR As System.IO.StreamReader = Nothing
            Dim staticWriter As System.IO.StreamWriter = Nothing
            Dim postData As String = ""

            Dim t As String = time2unix(Now)


            Try

                objReq = context.Request
                objRes = context.Response
                ' Lets a page from any origin read these responses.
                objRes.AppendHeader("Access-Control-Allow-Origin", "*")


                ' Types are resolved in this order: _MIME_TYPE, then _MIME_TYPE_DEFAULT, then the
                ' fixed table below. For example, "/s.css" with no table entry and an empty
                ' default becomes "text/css".
                Dim mtp As String = get_mimetype(objReq.Url.LocalPath)

                Dim extension As String = System.IO.Path.GetExtension(objReq.Url.LocalPath).ToLower()
                If mtp.Length <= 0 AndAlso _MIME_TYPE_DEFAULT.Length > 0 Then
                    mtp = _MIME_TYPE_DEFAULT
                End If

                ' Reached only when neither the table nor the default gave a type. ".jpg" and
                ' ".jpeg" both map to "image/jpg", and unknown extensions map to text/plain, so
                ' mtp is never empty after this block.
                If mtp.Length = 0 Then
                    'MIMEタイプの判定
                    Select Case extension
                        Case "", ".html", ".htm"
                            mtp = "text/html"
                        Case ".js"
                            mtp = "text/javascript"
                        Case ".css"
                            mtp = "text/css"
                        Case ".m3u8", ".m3u"
                            mtp = "application/x-mpegURL"
                        Case ".json"
                            mtp = "application/json"
                        Case ".png"
                            mtp = "image/png"
                        Case ".jpg"
                            mtp = "image/jpg"
                        Case ".jpeg"
                            mtp = "image/jpg"
                        Case ".gif"
                            mtp = "image/gif"
                        Case ".ico"
                            mtp = "image/x-icon"
                        Case ".vtt"
                            mtp = "text/vtt"
                        Case Else
                            mtp = "text/plain"
                    End Select
                End If

                'publishするコンテンツタイプ
                If mtp.Length > 0 Then
                    objRes.ContentType = mtp
                End If


                'publishするファイルパス
                Dim phy_path As String = _wwwroot & objReq.Url.LocalPath.Replace("/", "\")
                ' The URL path is appended to _wwwroot with slashes turned into backslashes. A
                ' path ending in a separator gets index.html, so "/dir/" maps to
                ' "<wwwroot>\dir\index.html"; its extension "" already set the type to text/html.
                Dim p As Integer = phy_path.LastIndexOf("\")
                If p >= 0 And p + 1 = phy_path.Length Then
                    phy_path &= "index.html" 'デフォルト表示ファイルの設定
                End If

                ' type_note is only used in the request log line.
                Dim type_note As String = ""
                If objRes.ContentType IsNot Nothing AndAlso objRes.ContentType.Length > 0 Then
                    type_note = "(" & objRes.ContentType & ")"
                End If

                log1write(objReq.Url.LocalPath & "へのリクエストがありました。" & type_note)

                Dim localpath As String = objReq.Url.LocalPath

                '  publish処理 
                If System.IO.Path.GetExtension(phy_path).ToLower.IndexOf(".htm") >= 0 Then
                    'HTMLの処理
                    Dim tmp As String = System.Web.HttpUtility.ParseQueryString(objReq.Url.Query)("temp")
                    ' The "temp" query value is optional; a missing value becomes "" so the length
                    ' checks below work.
                    If tmp Is Nothing Then
                        tmp = ""
                    End If

                    'WIコマンドの処理
                    Dim wi_command As String = ""
                    Dim wi_para As String = ""
                    Dim wi_return As Integer = 0

                    ' A path containing "/WI_" is treated as a command rather than a file. Only
                    ' WI_ImageURL is handled: the decoded temp value is appended as-is to
                    ' ImageURLs_by_WEB and the reply body becomes "OK". Other WI_ names fall
                    ' through to the file lookup.
                    If localpath.IndexOf("/WI_") >= 0 Then
                        wi_command = "WI_" & instr_pickup_para(localpath, "/WI_", ".", 0)
                        If wi_command = "WI_ImageURL" Then
                            If tmp.Length > 0 Then
                                Dim imageurl As String = System.Web.HttpUtility.UrlDecode(tmp)
                                ImageURLs_by_WEB &= imageurl
                                log1write("画像URL受信: " & imageurl)
                            End If

                            wi_para = "OK"
                            wi_return = 1
                        End If
                    End If

                    Dim htmlsource As String = ""
                    If wi_para.Length > 0 Or wi_return = 1 Then
                        'WI実行後にリダイレクト
                        htmlsource = wi_para
                    Else
                        Dim htmlfile As String = ""
                        ' The file is read only when it resolves inside _wwwroot and exists. An
                        ' empty file is treated like a missing one and gets the error page.
                        If is_under_wwwroot(phy_path) AndAlso IO.File.Exists(phy_path) Then
                            htmlfile = ReadAllTexts(phy_path, "UTF-8")
                        End If

                        If htmlfile.Length > 0 Then
                            htmlsource = htmlfile
                        Else
                            htmlsource = ERROR_PAGE("bad request", "ページが見つかりません")
                            log1write(phy_path & "が見つかりませんでした")
                        End If
                    End If

                    ' In method 1, WriteLine adds a trailing line break. Closing the writer also
                    ' closes the response output stream before the Close calls at close_response.
                    If html_publish_method = 1 Then
                        Try
                            Dim htmlWriter As New System.IO.StreamWriter(objRes.OutputStream, Text.Encoding.GetEncoding("UTF-8"))
                            htmlWriter.WriteLine(htmlsource)
                            htmlWriter.Flush()
                            htmlWriter.Close()
                        Catch ex As Exception
                            log1write("【エラー】HTML出力に失敗しました(StreamWriter)" & localpath & " " & ex.Message)
                        End Try
                        GoTo close_response
                    End If

                    Dim sendbytes As Byte() = Nothing


                    Select Case encoding.ToLower
                        Case "shift_jis", "sjis"
                            htmlsource = htmlsource.Replace("charset=Shift_JIS", "charset=UTF-8")
                    End Select
                    ' For any method other than 1, the body is sent as UTF-8 bytes, with one retry
                    ' after 50 ms. A failed retry is only logged, and the response is still
                    ' closed.
                    sendbytes = System.Text.Encoding.UTF8.GetBytes(htmlsource)

                    Try
                        objRes.OutputStream.Write(sendbytes, 0, sendbytes.Length)
                    Catch ex As Exception
                        log1write("【エラー】HTML出力に失敗しました。" & localpath & " " & ex.Message)
                        ' 失敗した場合はリトライ
                        System.Threading.Thread.Sleep(50) ' 50msスリープ

                        Try
                            objRes.OutputStream.Write(sendbytes, 0, sendbytes.Length)
                            log1write("【リトライ】HTML再出力に成功しました")
                        Catch ex2 As Exception
                            log1write("【エラー】HTML再出力に失敗しました。" & ex2.Message)
                        End Try

                    End Try
                    GoTo close_response

                End If

                Dim resized As Integer = 0

                ' The RawUrl is passed to Instr_pickup and the result is split on "_-_". The first
                ' part, decoded, is the video URL, and the second is a path under _wwwroot to fall
                ' back on. resized becomes 1 only when thumbnail bytes were written, and that
                ' skips the file branch.
                If url.IndexOf("getmp4thumb") >= 0 Then
                    'サムネイル作成コードを実行
                    Dim th_sent_flag As Integer = 0
                    Dim th_para As String() = Split(Instr_pickup(url, "getmp4thumb", "_-_.jpg", 0, Integer.MaxValue), "_-_")
                    If th_para.Length >= 2 Then
                        th_para(0) = System.Web.HttpUtility.UrlDecode(th_para(0))
                        th_para(1) = System.Web.HttpUtility.UrlDecode(th_para(1))
                        Dim bytes As Byte() = get_mp4_thumbnail(th_para(0))
                        If bytes IsNot Nothing Then
                            Try
                                objRes.OutputStream.Write(bytes, 0, bytes.Length)
                                log1write("　サムネイルを送信しました")
                                resized = 1
                            Catch ex As Exception
                                log1write("【エラー】" & th_para(0) & "のバイトデータ送信に失敗しました。" & ex.Message)

                                ' 失敗した場合はリトライ
                                System.Threading.Thread.Sleep(50) ' 50msスリープ

                                Try
                                    objRes.OutputStream.Write(bytes, 0, bytes.Length)
                                    log1write("【リトライ】" & th_para(0) & "のバイトデータ再送信に成功しました")
                                    resized = 1
                                Catch ex2 As Exception
                                    log1write("【エラー】" & th_para(0) & "のバイトデータ再送信に失敗しました。" & ex2.Message)
                                    th_sent_flag = 1
                                End Try

                            End Try
                        Else
                            th_sent_flag = 1
                        End If
                    Else
                        th_sent_flag = 1
                    End If
                    ' After any failure, the fallback path replaces phy_path and goes through the
                    ' same renaming and lookup as a normal request. With fewer than two parts,
                    ' phy_path stays the mapped request path.
                    If th_sent_flag > 0 And th_para.Length >= 2 Then
                        phy_path = _wwwroot.TrimEnd("\") & "\" & th_para(1).Replace("/", "\")
                    End If
                End If

                ' Two names are rewritten before the lookup. "...\tweet_video.jpg" becomes
                ' "...\video_tweet.jpg" in the same folder. A path containing "iconjpg_" becomes
                ' video_<name>.jpg, where <name> is Instr_pickup's result for the markers
                ' "iconjpg_" and "_id".
                If resized = 0 Then

                    'tweet_videoの指定をvideo jpgに置き換える
                    If phy_path.IndexOf("tweet_video.jpg") >= 0 Then
                        phy_path = System.IO.Path.GetDirectoryName(phy_path) & "\video_tweet.jpg"
                    ElseIf phy_path.IndexOf("iconjpg_") >= 0 Then
                        phy_path = System.IO.Path.GetDirectoryName(phy_path) & "\video_" & Instr_pickup(phy_path, "iconjpg_", "_id", 0, Integer.MaxValue) & ".jpg"
                    End If

                    'ファイルが存在する場合、そのファイルをパブリッシュ
                    If is_under_wwwroot(phy_path) AndAlso file_exist(phy_path) = 1 Then
                        'For example: "c:\inetpub\wwwroot\" + "index.html" のようなパス指定になる
                        Dim sendbytes As Byte() = ReadAllBytes(phy_path)
                        ' Files are sent as raw bytes under the content type chosen from the
                        ' request URL, not from the rewritten path, with one retry after 50 ms.
                        Try
                            objRes.OutputStream.Write(sendbytes, 0, sendbytes.Length)
                        Catch ex As Exception
                            log1write("【エラー】" & phy_path & "のバイトデータ送信に失敗しました。" & ex.Message)

                            ' 失敗した場合はリトライ
                            System.Threading.Thread.Sleep(50) ' 50msスリープ

                            Try
                                objRes.OutputStream.Write(sendbytes, 0, sendbytes.Length)
                                log1write("【リトライ】" & phy_path & "のバイトデータ再送信に成功しました")
                            Catch ex2 As Exception
                                log1write("【エラー】" & phy_path & "のバイトデータ再送信に失敗しました。" & ex2.Message)
                            End Try

                        End Try
                        GoTo close_response
                    Else
                        ' A missing video_* image is answered with a bundled placeholder picked by
                        ' the name after "\video_". tweet, imgur, nico, youtube and error each
                        ' have their own; any other name gets video_other. The bitmap is converted
                        ' to bytes and disposed before writing.
                        If phy_path.IndexOf("\video_") >= 0 Then
                            'video_*のリソース値がない場合はデフォルトリソースを出力
                            Dim img As Image = Nothing
                            Select Case Instr_pickup(phy_path, "\video_", ".jpg", 0, Integer.MaxValue)
                                Case "tweet"
                                    img = My.Resources.video_tweet
                                Case "imgur"
                                    img = My.Resources.video_imgur
                                Case "nico"
                                    img = My.Resources.video_nico
                                Case "youtube"
                                    img = My.Resources.video_youtube
                                Case "error"
                                    img = My.Resources.video_error
                                Case Else
                                    img = My.Resources.video_other
                            End Select

                            Dim ic As New ImageConverter
                            Dim imgbytes As Byte() = DirectCast(ic.ConvertTo(img, GetType(Byte())), Byte())
                            img.Dispose()
                            Try
                                objRes.OutputStream.Write(imgbytes, 0, imgbytes.Length)
                            Catch ex As Exception
                                log1write("【エラー】" & phy_path & "のバイトデータ送信に失敗しました。" & ex.Message)
                                ' 失敗した場合はリトライ
                                System.Threading.Thread.Sleep(50) ' 50msスリープ

                                Try
                                    objRes.OutputStream.Write(imgbytes, 0, imgbytes.Length)
                                    log1write("【リトライ】" & phy_path & "のバイトデータ再送信に成功しました")
                                Catch ex2 As Exception
                                    log1write("【エラー】" & phy_path & "のバイトデータ再送信に失敗しました。" & ex2.Message)
                                End Try

                            End Try
                            GoTo close_response
                        End If

                        ' 存在しない場合はHTMLを出力
                        Dim link As String = ERROR_PAGE("bad request", "ページが見つかりません")
                        ' When there is neither a file nor a placeholder, the error page is
                        ' written as UTF-8 without setting StatusCode, so the response keeps
                        ' HttpListener's default status.
                        Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(link)
                        Try
                            objRes.OutputStream.Write(b, 0, b.Length)
                        Catch ex As Exception
                            log1write("【エラー】HTML出力に失敗しました[2]。" & ex.Message)
                        End Try
                        log1write(phy_path & "が見つかりませんでした")

                    End If
                End If
' Every branch that writes a body jumps here. Each Close is wrapped in its own Try, so a stream
' already closed by a StreamWriter or a dropped client does not skip the other.
close_response:
                Try
                    objRes.Close()
                Catch ex As Exception
                End Try
                Try
                    context.Response.Close()
                Catch ex As Exception
                End Try
                ' Exit Try passes through Finally, which closes the response again; this also
                ' covers paths that left through an exception.
                Exit Try

            Catch ex As Net.HttpListenerException
                ' Only HttpListenerException is handled here. Other exceptions go through Finally
                ' to the outer Catch, which logs them.
                log1write(ex.Message)
                log1write(ex.StackTrace)
                Exit Try
            Finally
                Try
                    If staticWriter IsNot Nothing Then
                        staticWriter.Close()
                    End If
                    If objSR IsNot Nothing Then
                        objSR.Close()
                    End If
                    If objRes IsNot Nothing Then
                        objRes.Close()
                    End If
                    ' context is assigned before the inner Try, so this close runs whenever
                    ' EndGetContext succeeded.
                    If context IsNot Nothing Then
                        context.Response.Close()
                    End If
                Catch ex As System.Exception
                    log1write(ex.ToString)
                End Try
            End Try
        Catch ex As Exception
            ' Failures in BeginGetContext, EndGetContext or anything not caught inside end here
            ' and are only logged, so no exception escapes the callback thread.
            log1write(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the first BB_thumbnail_buffer_KB kilobytes of the video and renders a frame from
    ''' them. For example, 1024 KB gives buffer_vol 1,048,576 and a Range of bytes 0-1048575. The
    ''' call blocks the listener callback thread until both the download and ffmpeg finish. It
    ''' returns Nothing when the download failed or was empty, or when no image came back.
    ''' </summary>
    Function get_mp4_thumbnail(url As String) As Byte()
        Dim rtn As Byte() = Nothing

        'MP4の先頭のbuffer_volバイトをダウンロードしてサムネイルを作成
        Dim buffer_vol As Integer = BB_thumbnail_buffer_KB * 1024
        Dim bytes As Byte() = DownloadLargeFileAsync(url, buffer_vol).GetAwaiter.GetResult
        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
            ' The frame time and target box come from the BB_thumbnail_* settings;
            ' F_make_thumbnail2 may shrink the box to match the video's aspect ratio.
            Dim image As Image = F_make_thumbnail2(bytes, BB_thumbnail_sec, BB_thumbnail_width, BB_thumbnail_height)
            If image IsNot Nothing Then
                Dim ic As New ImageConverter
                rtn = DirectCast(ic.ConvertTo(image, GetType(Byte())), Byte())
                image.Dispose()
            Else
                log1write("【エラー】" & url & "のサムネイル作成に失敗しました[1]")
            End If

        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Writes the bytes to a temporary .mp4 and can probe its frame size with ffprobe to fit w×h.
    ''' It then runs ffmpeg with the configured argument template and reads the image ffmpeg writes
    ''' to standard output. It returns Nothing if ffmpeg is not found, the temp file cannot be
    ''' written, or ffmpeg fails to start or produce an image.
    ''' </summary>
    Function F_make_thumbnail2(bytes As Byte(), ss As Integer, w As Integer, h As Integer) As Image
        Dim rtn As Image = Nothing

        If bytes IsNot Nothing Then

            Dim t As Date = Now
            Dim ut As Integer = time2unix(t)
            ' The name combines Unix time, three-digit milliseconds and the last two byte values,
            ' so two calls in the same millisecond differ when their data ends differently. For
            ' example, time 1000, 5 ms and last bytes 12 and 200 give "tmp_1000005_12200.mp4".
            Dim tempfilename As String = "tmp_" & ut.ToString & t.Millisecond.ToString("D3") & "_" & bytes(bytes.Length - 1).ToString & bytes(bytes.Length - 2).ToString & ".mp4"
            Dim tspath As String = IO.Path.Combine(_wwwroot, tempfilename)
            ' BB_thumbnail_folder, when set, replaces _wwwroot as the temp location.
            If BB_thumbnail_folder.Length > 0 Then
                tspath = IO.Path.Combine(BB_thumbnail_folder, tempfilename)
            End If

            If file_exist(BB_thumbnail_ffmpeg_path) = 1 Then
                If WriteAllBytes(tspath, bytes) = 1 Then

                    'ffprobeが指定されている場合テンポラリファイルの横幅を取得
                    If BB_thumbnail_ffprobe_path.Length > 0 Then
                        Dim movie_x As Integer = 0
                        Dim movie_y As Integer = 0
                        If file_exist(BB_thumbnail_ffprobe_path) = 1 Then
                            Dim ffprobe_output As String = ""
                            Try


                                Dim psi As New ProcessStartInfo()
                                Dim cmdline As String = ""
                                ' ffprobe runs through the command interpreter. An ffprobe.exe
                                ' that file_exist finds under that bare name is preferred, and
                                ' otherwise the configured path is inserted without quotes.
                                psi.FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                                psi.RedirectStandardInput = False
                                ' ffprobe prints stream details on standard error, so only that
                                ' stream is redirected. It is read to the end before WaitForExit,
                                ' so a full pipe cannot stall the child process.
                                psi.RedirectStandardError = True
                                psi.UseShellExecute = False
                                psi.CreateNoWindow = True
                                If file_exist("ffprobe.exe") = 1 Then
                                    psi.Arguments = "/c ffprobe.exe """ & tspath & """"
                                Else
                                    psi.Arguments = "/c " & BB_thumbnail_ffprobe_path & " """ & tspath & """"
                                End If

                                If psi.Arguments.Length > 3 Then
                                    Try
                                        Using p As Process = Process.Start(psi)
                                            ffprobe_output = p.StandardError.ReadToEnd
                                            p.WaitForExit(10000)
                                        End Using
                                    Catch ex As Exception
                                        log1write("【エラー】ffprobe.exeの実行に失敗しました")
                                    End Try
                                End If

                            Catch ex As Exception
                                log1write("【エラー】" & BB_thumbnail_ffprobe_path & "の実行でエラーが発生しました。" & ex.Message)
                            End Try

                            'ffprobe_outputの値を利用して縦横を取得する
                            Dim p2 As Integer = ffprobe_output.IndexOf("Stream #")
                            ' Scans each "Stream #" line, splits it on commas, and reads the first
                            ' word of each piece as WIDTHxHEIGHT. In "Stream #0:0: Video: h264,
                            ' yuv420p, 1280x720 [SAR 1:1], 30 fps" the piece "1280x720 [SAR 1:1]"
                            ' gives 1280 and 720. Both values must be numeric, above 0 and below
                            ' 12000, and the first that qualifies wins through the GoTo.
                            If p2 > 0 Then
                                Dim tmp As String = Instr_pickup(ffprobe_output, "Stream #", vbLf, p2, Integer.MaxValue)
                                While p2 > 0 And tmp.Length > 0
                                    Dim tmp2 As String() = tmp.Split(",")
                                    For i = 0 To tmp2.Length - 1
                                        Dim resol As String() = tmp2(i).Trim.Split(" ")(0).Split("x")
                                        If resol.Length = 2 AndAlso (IsNumeric(resol(0)) And IsNumeric(resol(1))) Then
                                            If Val(resol(0)) > 0 And Val(resol(0)) < 12000 And Val(resol(1)) > 0 And Val(resol(1)) < 12000 Then
                                                movie_x = CInt(Val(resol(0)))
                                                movie_y = CInt(Val(resol(1)))
                                                GoTo finish_resolution_spec
                                            End If
                                        End If
                                    Next
                                    ' Moves to the next "Stream #" after the current one; the loop
                                    ' ends when none is left or Instr_pickup returns "".
                                    p2 = ffprobe_output.IndexOf("Stream #", p2 + 1)
                                    If p2 > 0 Then
                                        tmp = Instr_pickup(ffprobe_output, "Stream #", vbLf, p2, Integer.MaxValue)
                                    Else
                                        tmp = ""
                                    End If
                                End While
                            End If

                        Else
                            log1write("【エラー】ffprobe.exeが見つかりません")
                        End If
finish_resolution_spec:
                        ' Runs only when both sizes are known; the smaller scale keeps the frame
                        ' inside w×h. For example, w=320, h=240 and a 1280x720 video give cx=0.25,
                        ' cy≈0.333 and c=0.25, so w=320 and h=180. Without ffprobe data, the
                        ' configured w and h are used unchanged.
                        If movie_x > 0 And movie_y > 0 Then
                            'リサイズ先の幅の縮尺率
                            Dim cx As Double = w / movie_x

                            'リサイズ先の高さの縮尺率
                            Dim cy As Double = h / movie_y

                            '拡大率が小さい方に合わせる
                            Dim c As Double = Math.Min(cx, cy)

                            'サイズを確定
                            w = CInt(Int(movie_x * c))
                            h = CInt(Int(movie_y * c))

                        End If

                    End If

                    ' Any failure starting ffmpeg or decoding its output is logged and leaves the
                    ' result Nothing.
                    Try
                        'ffmpeg.exeを指定する場合は元の実行ファイル名を上書き指定
                        Using ffp As New Process()
                            ffp.StartInfo.FileName = BB_thumbnail_ffmpeg_path

                            'コマンドライン引数を作成
                            Dim ffpara As String = BB_thumbnail_ffmpeg_para
                            ' Placeholders in BB_thumbnail_ffmpeg_para are filled in. %SEC% gets
                            ' ss, %TSPATH% the quoted temp path, and %WIDTH% and %HEIGHT% the
                            ' size. %OUTPUT% gets pipe:1, so ffmpeg writes the image to standard
                            ' output, where Image.FromStream reads it.
                            ffpara = ffpara.Replace("%SEC%", ss.ToString)
                            ffpara = ffpara.Replace("%TSPATH%", """" & tspath & """")
                            ffpara = ffpara.Replace("%WIDTH%", w.ToString)
                            ffpara = ffpara.Replace("%HEIGHT%", h.ToString)
                            ffpara = ffpara.Replace("%OUTPUT%", "pipe:1")

                            log1write("【MP4サムネイル】""" & BB_thumbnail_ffmpeg_path & """ " & ffpara)

                            ffp.StartInfo.Arguments = ffpara
                            'プロセス出力を受け取り    
                            ffp.StartInfo.RedirectStandardOutput = True
                            'ウインドウを表示しない    
                            ffp.StartInfo.CreateNoWindow = True
                            'シェル機能を使用しない    
                            ffp.StartInfo.UseShellExecute = False

                            'プロセス開始    
                            ffp.Start()

                            'プロセスの標準出力のStreamから画像を取得    
                            rtn = Image.FromStream(ffp.StandardOutput.BaseStream)
                            ffp.Close()
                            ffp.Dispose()
                        End Using
                    Catch ex As Exception
                        log1write("【エラー】F_make_thumbnail2内でエラーが発生しました。" & ex.Message)
                    End Try

                    ' Runs whether or not ffmpeg succeeded, since the Try above catches its
                    ' errors; it is skipped only when the temp file was never written.
                    deletefile(tspath) '一時ファイル削除

                End If
            Else
                ' Without ffmpeg, nothing is written to disk and Nothing is returned.
                log1write("【エラー】ffmpegが見つかりません。" & BB_thumbnail_ffmpeg_path)
            End If
        End If

        Return rtn

    End Function

    ' 大容量ファイルをダウンロードしてバイト配列に格納する非同期関数
    Async Function DownloadLargeFileAsync(url As String, buffer_vol As Integer) As Task(Of Byte())
        ' Returns the body of a Range request for bytes 0 to buffer_vol-1. A non-success status or
        ' any logged exception gives Nothing. A server that ignores Range answers 200 with the
        ' whole file, and that whole body is read into memory.
        Dim return_Buffer As Byte() = Nothing
        Try

            Using client As New Net.Http.HttpClient()
                ' Rangeヘッダーを設定して先頭のbuffer_volバイトをリクエスト
                client.DefaultRequestHeaders.Range = New Net.Http.Headers.RangeHeaderValue(0, buffer_vol - 1)

                Dim response As Net.Http.HttpResponseMessage = Await client.GetAsync(url)
                ' IsSuccessStatusCode covers every 2xx status, so both 200 and 206 Partial Content
                ' are read.
                If response.IsSuccessStatusCode Then
                    return_Buffer = Await response.Content.ReadAsByteArrayAsync
                End If

            End Using
        Catch ex As Exception
            log1write("【エラー】動画のダウンロードに失敗しました。" & url & " " & ex.Message)
        End Try
        Return return_Buffer

    End Function

End Class
