''' <summary>
''' Helper routines over the shared fields of M_共通変数. They refresh the automatic user agent from
''' fetched text, keep the list of deleted image URLs and the mosaic white list, and choose how a
''' movie URL is opened. The lists are arrays that start as Nothing and are either grown with ReDim
''' Preserve or rebuilt with Array.FindAll, so each routine checks for Nothing first. Lookups in
''' NG_urls go through Array.IndexOf, which relies on the string-keyed Equals of ngurlstructure.
''' </summary>
Module M_汎用

    Public Sub get_UserAgent_auto()
        ' The current UserAgent_auto is sent as the agent for this request. The reply is trimmed
        ' so that surrounding whitespace does not make an unchanged value look new.
        Dim fetched_useragent As String = get_html_by_webclient("http://useragent.example/useragent_firefox.txt", "UTF-8", UserAgent_auto, 0).Trim
        ' Only text containing both "Mozilla" and "Firefox" is accepted as an agent string.
        ' Anything else is logged as a failure and leaves both agent fields as they were.
        If fetched_useragent.IndexOf("Mozilla") >= 0 And fetched_useragent.IndexOf("Firefox") >= 0 Then
            If fetched_useragent <> UserAgent_auto Then
                UserAgent_auto = fetched_useragent
                log1write("UserAgent_autoを更新しました。" & vbCrLf & "    " & UserAgent_auto)
                ' The standard agent follows the fetched one only while
                ' Form4_ComboBoxUserAgent_index is 0. Any other selection leaves UserAgent_default
                ' untouched.
                If Form4_ComboBoxUserAgent_index = 0 And UserAgent_default <> UserAgent_auto Then
                    UserAgent_default = UserAgent_auto
                    log1write("標準UserAgentを設定しました。" & vbCrLf & "    " & UserAgent_default)
                End If
            Else
                log1write("UserAgent_autoをチェックしました。更新はありませんでした")
            End If
        Else
            log1write("【エラー】UserAgent_autoの更新に失敗しました")
        End If

    End Sub

    ''' <summary>
    ''' Adds url to the deleted list once. past = 1 marks an entry hidden by age. Past NG_urls_limit
    ''' the oldest entry goes.
    ''' </summary>
    Public Sub NG_urls_add(ByVal url As String, ByVal past As Integer)
        ' A blank URL or one already listed is ignored, so each URL appears at most once and keeps
        ' the past value from its first add.
        If String.IsNullOrEmpty(url) OrElse NG_urls_indexof(url) >= 0 Then
            Exit Sub
        End If
        Dim idx As Integer = 0
        If NG_urls IsNot Nothing Then
            idx = NG_urls.Length
        End If
        ReDim Preserve NG_urls(idx)
        NG_urls(idx).url = url
        NG_urls(idx).past = past
        ' Worked example with a limit of 1000: the 1001st add makes Length 1001. Array.Copy then
        ' shifts entries 1 to 1000 down to 0 to 999, and it copes with the overlap inside one
        ' array. The ReDim to upper bound 999 cuts the now-duplicate last slot, so the oldest
        ' entry is gone.
        If NG_urls_limit > 0 AndAlso NG_urls.Length > NG_urls_limit Then
            Array.Copy(NG_urls, 1, NG_urls, 0, NG_urls.Length - 1)
            ReDim Preserve NG_urls(NG_urls.Length - 2)
        End If
    End Sub

    Public Function NG_urls_indexof(ByVal url As String) As Integer
        If NG_urls Is Nothing Then
            Return -1
        End If
        ' Array.IndexOf compares each ngurlstructure with the string through its Equals override,
        ' so this finds an entry by URL. A Nothing or "" URL gives -1.
        Return Array.IndexOf(NG_urls, url)
    End Function

    Public Sub NG_urls_remove(ByVal url As String)
        If NG_urls IsNot Nothing Then
            ' FindAll returns a new array without any entry for that URL. When nothing remains,
            ' the result is an empty array, not Nothing.
            NG_urls = Array.FindAll(NG_urls, Function(x) x.url <> url)
        End If
    End Sub

    ''' <summary>
    ''' Drops the entries the timer hid by age (past = 1). Entries the user deleted stay.
    ''' </summary>
    Public Sub NG_urls_remove_past()
        If NG_urls IsNot Nothing Then
            NG_urls = Array.FindAll(NG_urls, Function(x) x.past <> 1)
        End If
    End Sub

    Public Sub add_MosaicWhiteURL(ByVal url As String)
        ' Array.IndexOf on a String array compares exactly, so URLs that differ only in case are
        ' stored as separate entries.
        If isMosaicWhiteURL(url) = 0 Then
            Dim idx As Integer = 0
            If Mosaic_white_URLs IsNot Nothing Then
                idx = Mosaic_white_URLs.Length
            End If
            ReDim Preserve Mosaic_white_URLs(idx)
            Mosaic_white_URLs(idx) = url
        End If
    End Sub

    ''' <summary>
    ''' 1 when url is on the mosaic white list, else 0.
    ''' </summary>
    Public Function isMosaicWhiteURL(ByVal url As String) As Integer
        If Mosaic_white_URLs IsNot Nothing AndAlso Array.IndexOf(Mosaic_white_URLs, url) >= 0 Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' A URL containing one of an entry's sites (split on "|") starts that entry's exe with the URL.
    ''' Otherwise movie_ON = 1 hands it to Form5 through movie_URL, and else to the system.
    ''' </summary>
    Public Sub play_movie(ByVal url As String, ByVal tag As String)
        If Browser4movie IsNot Nothing Then
            For Each b As browser4moviestructure In Browser4movie
                ' Blank parts, such as the one between "||", are skipped by the Trim check below.
                ' Without that check, IndexOf of an empty string would match every URL.
                For Each site As String In Split(b.sites, "|")
                    If site.Trim.Length > 0 AndAlso url.ToLower.IndexOf(site.Trim.ToLower) >= 0 Then
                        Try
                            ' The URL is wrapped in quotes so that characters such as spaces reach
                            ' the program as one argument.
                            Process.Start(b.exePath, """" & url & """")
                            log1write(b.exePath & "で動画を開きました。" & url)
                        Catch ex As Exception
                            log1write("【エラー】" & b.exePath & "で動画を開けませんでした。" & url & " " & ex.Message)
                        End Try
                        ' Returns after the first matching site even when starting the program
                        ' failed. In that case neither the built-in window nor the associated app
                        ' is tried.
                        Exit Sub
                    End If
                Next
            Next
        End If
        If movie_ON = 1 Then
            movie_URL = url
            log1write("内蔵動画ウィンドウで動画を開きます。" & url)
        Else
            Try
                ' Passing the URL alone lets the shell open it with the app the system associates
                ' with it.
                Process.Start(url)
                log1write("関連付けされたアプリで動画を開きました。" & url)
            Catch ex As Exception
                log1write("【エラー】関連付けされたアプリで動画を開けませんでした。" & url & " " & ex.Message)
            End Try
        End If
    End Sub

End Module
