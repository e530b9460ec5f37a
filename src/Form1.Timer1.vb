' Drives the main window from one timer handler that runs several times a second. It turns each
' batch of post text left in ImageURLs_by_WEB into picture entries in image_list, merges them with
' the entries already held, and expires old entries and NG user IDs. Other work is gated to once
' per wall-clock second by comparing the Unix second ct with utime_last: anchor colouring, process
' watching, idle closing of Form3 and background threads for refresh_anchor and
' get_UserAgent_auto. utime_last is written only near the end, so the earlier once-per-second
' block and the later one run in the same tick. Redraws are not run where the list changes; the
' do_show_PictureBoxs flag defers them to one show_PictureBoxs call later in the tick.
Partial Public Class Form1
    Inherits Form


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' cur is read once per tick, and its millisecond part is later reused in generated names.
        ' ct is its Unix second and is the clock for every expiry test in this handler.
        Dim cur As DateTime = Now '現在時刻
        ' ct changes only once per second, while the timer fires more often. Comparing it with
        ' utime_last therefore turns the sub-second tick into a once-per-second trigger.
        Dim ct As Integer = time2unix(cur)
        ' autoid counts down from 999 across every entry added in this tick. It gives entries that
        ' share the same display second distinct three-digit suffixes in viewtime4sort, e.g. 999,
        ' 998, 997.
        Dim autoid As Integer = 999

        ' isResized is a tick countdown that spaces out a burst of resize events. Set to 3, the
        ' layout is recalculated on the third tick after. The next tick drops it to -1, which
        ' disables it until it is set again.
        If isResized >= 0 Then
            isResized -= 1
            If isResized = 0 Then
                ' Column and row counts must be recalculated before the boxes are rebuilt, because
                ' show_PictureBoxs lays them out from those counts.
                Calc_ColumnRow_count()
                show_PictureBoxs()
            End If
        End If

        'Form3の再表示タイマー
        If form3_reset = 1 Then '再表示フラグを検知
            'Form3を閉じる
            Dim fname As String = Form3.Tag.ToString
            ' The Tag must be read before Close, because Form3 is reopened for that same name once
            ' it has shut.
            Form3.Close()
            ' The short pause lets the close finish before the viewer is reopened for the saved
            ' name with mode 2.
            Threading.Thread.Sleep(10)
            ' The viewer is reopened for the name saved from Tag, using mode 2, which is also the
            ' mode the tag-driven viewer request further down uses.
            MouceClickedSelect(fname, 2)
            ' The flag is cleared only after the reopen, so each request causes a single close and
            ' reopen.
            form3_reset = 0
        End If

        ' This is the first of two once-per-second sections. Both see the same utime_last, because
        ' it is updated only in the second section.
        If ct <> utime_last Then '初回及び1秒毎に実行
            ' Expiry is off when delete_after_minutes is zero or negative.
            If delete_after_minutes > 0 Then
                Dim del_cnt As Integer = 0

                ' The scan expires entries but leaves them in place. Removing them happens later,
                ' when the list is rebuilt from visible entries only.
                If image_list IsNot Nothing Then
                    For ii As Integer = 0 To image_list.Length - 1
                        ' mode becomes 1 only when the chosen timestamp is set and older than the
                        ' limit.
                        Dim mode As Integer = 0
                        ' delete_from picks the clock: 0 ages entries by the post time utime, any
                        ' other value by the display time viewtime.
                        If delete_from = 0 Then
                            ' With delete_after_minutes = 30 the limit is 1800 seconds, so an
                            ' entry posted at ct - 1801 expires. A utime of 0 means the time is
                            ' unset or already cleared and is skipped.
                            If image_list(ii).utime > 0 AndAlso ct - image_list(ii).utime > delete_after_minutes * 60 Then
                                mode = 1
                            End If
                        Else
                            ' The same test as above, applied to the display time viewtime instead
                            ' of the post time.
                            If image_list(ii).viewtime > 0 AndAlso ct - image_list(ii).viewtime > delete_after_minutes * 60 Then
                                mode = 1
                            End If
                        End If

                        ' Each expired entry is hidden, its times are cleared, and its URL goes on
                        ' the NG list.
                        If mode = 1 Then
                            ' invisible = 1 keeps the entry out of the merge below and out of the
                            ' change fingerprint.
                            image_list(ii).invisible = 1 '非表示フラグON
                            ' Zeroing utime and viewtime stops the entry from matching again on
                            ' later seconds. Without this, its URL would be added to the NG list
                            ' every second.
                            image_list(ii).utime = 0
                            image_list(ii).viewtime = 0
                            image_list(ii).viewtime4sort = ""
                            ' Adding the URL to the NG list stops the same picture from coming
                            ' back when it appears in a later post, since both merge paths filter
                            ' on NG_urls_indexof.
                            NG_urls_add(image_list(ii).url, 1) 'NGリストに追加

                            ' Each removal is logged with the entry's index.
                            log1write("image_list(" & ii.ToString & ")を消去しました")
                            ' The count only decides whether a redraw is needed.
                            del_cnt += 1 '消去件数をカウント
                        End If
                    Next
                End If

                ' Nothing is redrawn when no entry expired this second.
                If del_cnt > 0 Then
                    ' A redraw is only requested here; the actual redraw happens later in this
                    ' tick.
                    do_show_PictureBoxs = 1 '※timer関数内のため直接実行NG
                End If
            End If

            ' Clearing an ID blanks UserID and leaves the slot in place, so the array length never
            ' changes here.
            If NGID IsNot Nothing Then
                'タイマーで定期起動ID解除(前回起動から36時間以上経過でクリア)
                Array.Sort(NGID) '時間順に並び替え
                ' Every slot is checked, including ones cleared earlier, which the length test
                ' then skips.
                For ii As Integer = 0 To NGID.Length - 1
                    ' 36 * 60 * 60 = 129600 seconds. An ID whose utime is more than that many
                    ' seconds old is released and stops blocking posts.
                    If NGID(ii).UserID.Length > 0 AndAlso ct - NGID(ii).utime > 36 * 60 * 60 Then
                        NGID(ii).UserID = ""
                    End If
                Next
            End If

            'UserAgent_auto_cnt秒経過毎にUser_Agentを自動取得
            UserAgent_auto_cnt = UserAgent_auto_cnt - 1
            ' The counter goes down once per second, so it runs out on the first check and then
            ' every 86400 seconds.
            If UserAgent_auto_cnt <= 0 Then
                UserAgent_auto_cnt = 24 * 60 * 60 '24時間後に再チェック
                ' get_UserAgent_auto runs on its own thread so that the timer thread is not
                ' blocked while it works.
                Dim myThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf get_UserAgent_auto))
                ' The thread is started and not joined, so this tick does not wait for it to
                ' finish.
                myThread.Start()
            End If

        End If


        ' Incoming text is taken only while no redraw is in progress. Otherwise it stays in
        ' ImageURLs_by_WEB until a later tick.
        If ImageURLs_by_WEB.Length > 0 And now_show_PictureBoxs = 0 Then

            'WEBから新規の画像URL一覧を受信
            Dim str As String = ImageURLs_by_WEB
            ' Emptying the field marks the batch as taken.
            ImageURLs_by_WEB = ""


            ' With view_sssp = 1, addresses using the sssp scheme are rewritten to http before
            ' parsing.
            If view_sssp = 1 Then '視聴スレのIP/ドメインをリモートホスト名に置換
                str = str.Replace("sssp://", "http://")
            End If

            ' A batch is handled only if it differs from the last one (str_old) and holds at least
            ' one post marker. Repeats of the same text are ignored.
            If Not String.IsNullOrEmpty(str) AndAlso (str <> str_old And str.IndexOf("[TvtComment_") >= 0) Then
                log1write("新しい画像URLを受信しました")
                ' Storing the batch in str_old is what makes an identical batch on a later tick be
                ' ignored.
                str_old = str

                ' Splitting on the marker removes it from each piece. Text before the first marker
                ' becomes element 0, which has no marker and is skipped below.
                Dim tmp_str() As String = Split(str, "[TvtComment_")
                ' The marker is put back on every piece after the first, so each one again starts
                ' with its own header, e.g. "[TvtComment_12_34_ab]text".
                If tmp_str.Length > 1 Then
                    For ii As Integer = 1 To tmp_str.Length - 1
                        tmp_str(ii) = "[TvtComment_" & tmp_str(ii)
                    Next
                End If

                'レス番単位で1つずつ処理
                For index As Integer = tmp_str.Length - 1 To 0 Step -1
                    ' Element 0 fails this test unless the batch starts with a marker.
                    If tmp_str(index).IndexOf("[TvtComment_") >= 0 Then
                        ' image_url and movie_url grow together. Index k of each describes the
                        ' same link, and pos_ counts them.
                        Dim image_url() As String = Nothing
                        ' movie_url holds the source link for a video, or an empty string for a
                        ' plain image.
                        Dim movie_url() As String = Nothing
                        ' tm is the post time and tm_cnt is the display time. Both are stored with
                        ' every new entry.
                        Dim tm As Integer = 0
                        Dim tm_cnt As Integer = 0
                        Dim ResNumber As Integer = 0
                        Dim ResText As String = ""
                        Dim thread_title As String = ""
                        Dim UserID As String = ""
                        Dim ThreadNumber_str As String = ""
                        ' ita_name is the board segment of the thread address. It feeds the anchor
                        ' lookup and the NG cleanup trigger.
                        Dim ita_name As String

                        ' The header is split on underscores. Field 0 is the post time, 1 the post
                        ' number, 2 the user ID and, when present, 3 the thread address.
                        Dim com_str() As String = Instr_pickup(tmp_str(index), "[TvtComment_", "]", 0, Integer.MaxValue).split("_")
                        ' This stays empty unless anchor text is fetched or reused for this post.
                        ' When filled, it replaces ResText for the new entries.
                        Dim Anchor_text_list_wk As String = ""

                        ' A header with fewer than three fields is logged as invalid, and the post
                        ' adds no entries.
                        If com_str.Length >= 3 Then
                            UserID = com_str(2)
                            Dim NGID_index = -1
                            If NGID IsNot Nothing Then
                                ' NGID_index stays -1 when the ID list does not exist, so the post
                                ' goes on to be parsed.
                                NGID_index = Array.IndexOf(NGID, UserID)
                            End If
                            ' Posts whose user ID is in the NG ID list are logged and skipped.
                            If NGID_index < 0 Then 'NG登録されてない場合に分析に進む
                                ' A numeric time field is taken as a Unix second.
                                If IsNumeric(com_str(0)) Then
                                    tm = Val(com_str(0))
                                Else
                                    Try
                                        ' Any other value is converted with time2unix.
                                        tm = time2unix(com_str(0)) 'レス時間
                                    Catch ex As Exception
                                        ' If the time cannot be converted, the current time is
                                        ' used so that the post can still be stored.
                                        tm = time2unix(Now)
                                    End Try
                                End If
                                ' The display time is the current time, whatever the post time is.
                                tm_cnt = time2unix(Now) '表示時間=現在時刻
                                ' ResNumber is the post number from field 1.
                                ResNumber = Val(com_str(1))
                                ' The body starts after the first "]", which closes the header.
                                ' Its leading "]" is trimmed off.
                                ResText = tmp_str(index).Substring(tmp_str(index).IndexOf("]")).TrimStart("]")
                                ' A vertical tab, when present, separates a thread title in front
                                ' of the body.
                                Dim pos_wk As Integer = ResText.IndexOf(ControlChars.VerticalTab)
                                If pos_wk >= 0 Then
                                    thread_title = ResText.Substring(0, pos_wk)
                                    ' Appending "|" keeps Substring valid when the tab is the last
                                    ' character. TrimEnd then removes that pipe and any other
                                    ' trailing pipes.
                                    ResText = (ResText & "|").Substring(pos_wk + 1).TrimEnd("|")
                                End If

                                ' A line feed is put in front so that the first line is handled
                                ' too. Then one space directly after each line feed is dropped,
                                ' e.g. "a\n b" becomes "a\nb".
                                ResText = ("" & vbLf & ResText).Replace(vbLf & " ", vbLf)
                                ' The helper line feed is removed again. An empty body stays as
                                ' that single line feed.
                                If ResText.Length > 1 Then
                                    ResText = ResText.Substring(1)
                                End If

                                ResText = "【" & ResNumber.ToString & "】　　　" & UserID & vbCrLf & ResText
                                If thread_title.Length > 0 Then
                                    ' A title line is placed above the header only when a title
                                    ' was found.
                                    ResText = "■ " & thread_title & "." & vbCrLf & ResText
                                End If
                                ita_name = ""
                                If com_str.Length >= 4 Then
                                    ' For a read.cgi address such as
                                    ' ".../test/read.cgi/board/1234567/", the thread number is the
                                    ' last all-digit segment longer than five characters
                                    ' ("1234567"), and the board is the text between "/read.cgi/"
                                    ' and the next "/" ("board").
                                    If com_str(3).IndexOf("/read.cgi/") > 0 Then
                                        Dim buf_ary() As String = com_str(3).Split("/")
                                        For iii As Integer = buf_ary.Length - 1 To 0 Step -1
                                            If IsNumeric(buf_ary(iii)) And buf_ary(iii).Length > 5 Then
                                                ThreadNumber_str = buf_ary(iii)
                                                Exit For
                                            End If
                                        Next
                                        ' The board name is the text between "/read.cgi/" and the
                                        ' next "/".
                                        ita_name = Instr_pickup(com_str(3), "/read.cgi/", "/", 0, Integer.MaxValue)
                                    ElseIf com_str(3).IndexOf("/dat/") > 0 Then
                                        ' For a dat address such as ".../board/dat/1234567.dat",
                                        ' the thread number lies between "/dat/" and ".dat".
                                        ThreadNumber_str = Instr_pickup(com_str(3), "/dat/", ".dat", 0, Integer.MaxValue)
                                        ' The board lies between "ch.net/" and "/dat/". Addresses
                                        ' of any other shape leave both values empty.
                                        ita_name = Instr_pickup(com_str(3), "ch.net/", "/dat/", 0, Integer.MaxValue)
                                    End If

                                    ' Expired NG URLs are purged when the board changes or 64800
                                    ' seconds (18 hours) have passed since the last purge. This
                                    ' keeps NG_urls_remove_past from running for every post.
                                    If ita_name <> ita_name_last Or ct - ita_name_last_utime > 18 * 60 * 60 Then '前アドレスと異なる場合か最終掲示板清掃から18時間経過
                                        ita_name_last = ita_name
                                        ita_name_last_utime = ct
                                        ' The board name and time are saved before the purge, so
                                        ' the next post on the same board does not purge again.
                                        NG_urls_remove_past() '期限切れNGドメイン情報を削除

                                    End If
                                End If

                                ' スレアンカー情報備考を取得
                                If get_anchor > 0 And ThreadNumber_str.Length > 0 And ResNumber > 0 Then
                                    ' Results are cached by the key "thread_post". A repeat of the
                                    ' same post reuses Anchor_Text_last and is not fetched again.
                                    If ThreadNumber_str & "_" & ResNumber.ToString <> Anchor_thread_num_str_last Then
                                        ' The cache is emptied before the fetch, so a failed or
                                        ' HTML answer does not leave the previous post's text in
                                        ' place.
                                        Anchor_Text_last = ""
                                        ' The new key is saved before fetching, so a repeat of
                                        ' this post is not fetched again even when the answer is
                                        ' unusable.
                                        Anchor_thread_num_str_last = ThreadNumber_str & "_" & ResNumber.ToString
                                        ' The request passes thread number, post number,
                                        ' get_anchor - 1, two fixed 1 flags and the board to the
                                        ' local service at port 40033.
                                        Anchor_text_list_wk = get_html_by_webclient("http://127.0.0.1:40033/WI_search_anchor.html?temp=" & ThreadNumber_str & "," & ResNumber.ToString & "," & (get_anchor - 1).ToString & ",1,1," & ita_name, "UTF-8", "", 0)
                                        ' "failed" answers a thread or post the service does not
                                        ' know, so the post keeps its own text.
                                        If Anchor_text_list_wk.Trim = "failed" Then Anchor_text_list_wk = ""

                                        ' Only an answer without "<html" is cached for reuse.
                                        If Anchor_text_list_wk.ToLower.IndexOf("<html") < 0 Then
                                            Anchor_Text_last = Anchor_text_list_wk
                                            log1write("アンカー情報をTVRVLauncherから取得しました")

                                        End If
                                    Else
                                        ' On a repeat of the same thread and post, the cached
                                        ' anchor text is reused.
                                        Anchor_text_list_wk = Anchor_Text_last
                                    End If
                                End If

                                ' pos_ counts the links registered for this post and indexes both
                                ' link arrays.
                                Dim pos_ As Integer = 0
                                ' The search looks for "ttp", so a link written with or without
                                ' the leading "h" is found, and the parser adds "http" back
                                ' itself.
                                Dim start_pos As Integer = ResText.IndexOf("ttp")
                                ' The terminators are line breaks, file extensions and host
                                ' markers. Index 0-1 (line break) means a plain link. Index 2 and
                                ' up means a media link, handled by type below.
                                Dim et() As String = {vbCrLf, vbLf, ".jpg", ".jpeg", ".gif", ".png", ".mp4", "youtu.be/", "youtube.com/watch", "pbs.twimg.com/", "video.twimg.com/", "nicovideo.jp/watch/"}
                                Dim ets(et.Length - 1) As Integer
                                ' Each pass handles the link starting at start_pos. The end of the
                                ' pass moves to the next "ttp".
                                While start_pos >= 0
                                    Dim last_ii As Integer = -1
                                    ' The nearest terminator wins. Starting at 10000 means a
                                    ' terminator found at position 10000 or later is not counted.
                                    Dim last_ets As Integer = 10000
                                    For ii As Integer = 0 To et.Length - 1
                                        Dim start_pos_wk As Integer = start_pos
                                        ' Extension terminators (.jpg, .jpeg, .gif, .png, .mp4)
                                        ' are searched only after the first "/" following "://".
                                        ' This way a host name such as "a.png.example" does not
                                        ' end the link early.
                                        If ii >= 2 And et(ii).Length <= 5 And et(ii).IndexOf("/") < 0 Then
                                            start_pos_wk = ResText.IndexOf("://", start_pos)
                                            If start_pos_wk > 0 Then
                                                start_pos_wk = ResText.IndexOf("/", start_pos_wk + "://".Length)
                                            End If
                                            If start_pos_wk < 0 Then
                                                start_pos_wk = start_pos
                                            End If
                                        End If
                                        ' The first match of this terminator at or after its start
                                        ' position is recorded.
                                        ets(ii) = ResText.IndexOf(et(ii), start_pos_wk)
                                        ' A match is kept only when it is closer than the nearest
                                        ' one found so far.
                                        If ets(ii) >= 0 And ets(ii) < last_ets Then
                                            last_ii = ii
                                            last_ets = ets(ii)
                                        End If
                                    Next


                                    ' A media terminator won the race. A line break or no match at
                                    ' all goes to the plain-link branch below.
                                    If last_ii >= 2 Then
                                        Dim up_url As String = ""
                                        ' A host marker contains "/", so the link is cut at the
                                        ' marker. An extension is located past the host, as above.
                                        If et(last_ii).IndexOf("/") >= 0 Then
                                            ' For a host marker, the span between "ttp" and the
                                            ' marker is taken.
                                            up_url = Instr_pickup(ResText, "ttp", et(last_ii), start_pos, Integer.MaxValue)
                                        Else
                                            Dim p1 As Integer = ResText.IndexOf("ttp", start_pos)
                                            Dim p2 As Integer = ResText.IndexOf("://", start_pos)
                                            If p2 > 0 Then
                                                p2 = ResText.IndexOf("/", p2 + "://".Length)
                                            End If
                                            If p2 < 0 Then
                                                p2 = start_pos
                                            End If
                                            p2 = ResText.IndexOf(et(last_ii), p2)
                                            ' The span is taken only when "ttp" lies past position
                                            ' 0 and the extension lies after it.
                                            If p2 > p1 And p1 > 0 Then
                                                up_url = ResText.Substring(p1 + "://".Length, p2 - p1 - "://".Length)
                                            End If
                                        End If
                                        ' Any exception while building or adding this link is
                                        ' caught below, and only this link is dropped.
                                        Try
                                            ' Exactly one "://" and no line feed means the span
                                            ' covers a single link and does not run into the next
                                            ' one.
                                            If count_str(up_url, "://") = 1 And up_url.IndexOf(vbLf) < 0 Then
                                                ' A still-image extension is stored as is. Its
                                                ' movie_url is empty because there is no separate
                                                ' source.
                                                If et(last_ii).Length <= 5 And et(last_ii) <> ".mp4" Then
                                                    Dim wkstr As String = IO.Path.GetExtension(up_url)
                                                    ReDim Preserve image_url(pos_)
                                                    ' The stored address puts back the "http" and the
                                                    ' extension that the span left out.
                                                    image_url(pos_) = "http" & up_url & et(last_ii)
                                                    ReDim Preserve movie_url(pos_)
                                                    movie_url(pos_) = ""
                                                    pos_ = pos_ + 1
                                                Else
                                                    ' Video links and host links are read to the end of
                                                    ' the line instead, so that query strings stay part
                                                    ' of the link.
                                                    Dim wk_str As String = "http" & Instr_pickup(ResText & vbLf, "ttp", vbLf, start_pos, Integer.MaxValue).trim() 'http://を付加して取得後trim
                                                    If wk_str.Length > 0 Then
                                                        ' The link is also cut at the first full-width
                                                        ' character, which removes text written directly
                                                        ' after it.
                                                        wk_str = pickup_until_first_zenkaku(wk_str) '最初の全角が現れるまで取得
                                                    End If
                                                    ' The cut link must still contain exactly one scheme
                                                    ' separator, or it is not registered.
                                                    If count_str(wk_str, "://") = 1 Then
                                                        ' reg_name is unique within the tick: Unix second,
                                                        ' then three-digit milliseconds, then three-digit
                                                        ' link index. For example ct 1000, 45 ms and pos_ 2
                                                        ' give "1000045002".
                                                        Dim reg_name As String = ct.ToString & cur.Millisecond.ToString("D3") & pos_.ToString("D3")
                                                        Select Case et(last_ii)
                                                            Case "youtu.be/"
                                                                ' The video ID is the text after "youtu.be/" up to
                                                                ' "?". The appended "?" gives the search an end when
                                                                ' the link has no query.
                                                                Dim youtu_BE As String = Instr_pickup(wk_str & "?", "youtu.be/", "?", 0, Integer.MaxValue).trim()
                                                                If youtu_BE.Length > 0 Then
                                                                    If YouTubeThumbnailJPG.Length > 0 Then
                                                                        ' The thumbnail file name is YouTubeThumbnailJPG
                                                                        ' when set, otherwise default.jpg.
                                                                        up_url = "https://img.youtube.com/vi/" & youtu_BE.TrimEnd("/") & "/" & YouTubeThumbnailJPG
                                                                    Else
                                                                        up_url = "https://img.youtube.com/vi/" & youtu_BE.TrimEnd("/") & "/default.jpg"
                                                                    End If
                                                                Else
                                                                    ' An empty ID leaves up_url empty, so this link is
                                                                    ' not added.
                                                                    log1write("【エラー】不正な動画URLです。" & wk_str)
                                                                    up_url = ""
                                                                End If
                                                            Case "youtube.com/watch"
                                                                ' The video ID is the value of v= up to the next
                                                                ' "&". The appended "&" gives the search an end when
                                                                ' v is the last parameter.
                                                                Dim youtu_BE As String = Instr_pickup(wk_str & "&", "v=", "&", 0, Integer.MaxValue)
                                                                If youtu_BE.Length > 0 Then
                                                                    If YouTubeThumbnailJPG.Length > 0 Then
                                                                        up_url = "https://img.youtube.com/vi/" & youtu_BE.TrimEnd("/") & "/" & YouTubeThumbnailJPG
                                                                    Else
                                                                        up_url = "https://img.youtube.com/vi/" & youtu_BE.TrimEnd("/") & "/default.jpg"
                                                                    End If
                                                                Else
                                                                    log1write("【エラー】不正な動画URLです。" & wk_str)
                                                                    up_url = ""
                                                                End If
                                                            Case "video.twimg.com/"
                                                                ' The stored image address is a local one at port
                                                                ' 40034, built from reg_name. The original link
                                                                ' stays in movie_url.
                                                                up_url = "http://127.0.0.1:40034/iconjpg_tweet_id" & reg_name & ".jpg"
                                                            Case "pbs.twimg.com/"
                                                                ' Twitter image links are stored as still images.
                                                                ' wk_str is emptied so that movie_url stays empty.
                                                                up_url = wk_str
                                                                wk_str = ""
                                                                ' Any ":suffix" after the file name is removed,
                                                                ' while the colon of the scheme is kept. For example
                                                                ' ".../x.jpg:large" becomes ".../x.jpg".
                                                                While count_str(up_url, ":") > 1
                                                                    up_url = up_url.Substring(0, up_url.LastIndexOf(":")) '末尾にパラメータ文字を追加出来るので:以降は削除
                                                                End While
                                                                ' The address is cut right after its image
                                                                ' extension, which drops query text. The loop checks
                                                                ' .jpg, .jpeg, .gif and .png in turn.
                                                                For jj As Integer = 2 To 5
                                                                    Dim np As Integer = up_url.IndexOf(et(jj))
                                                                    If np > 0 Then
                                                                        up_url = up_url.Substring(0, np) & et(jj)
                                                                    End If
                                                                Next
                                                            Case "nicovideo.jp/watch/"
                                                                ' A link without an ID after "watch/" is logged and
                                                                ' skipped.
                                                                Dim nico_id As String = Instr_pickup(wk_str & "]", "nicovideo.jp/watch/", "]", 0, Integer.MaxValue)
                                                                If nico_id.Length > 0 Then
                                                                    up_url = "http://127.0.0.1:40034/iconjpg_nico_id" & reg_name & ".jpg"
                                                                Else
                                                                    log1write("【エラー】不正な動画URLです。" & wk_str)
                                                                    up_url = ""
                                                                End If
                                                            Case "imgur.com/"
                                                                ' The ID is the text after "imgur.com/" up to the
                                                                ' end of the link, which the appended "]" marks.
                                                                Dim imgur_id As String = Instr_pickup(wk_str & "]", "imgur.com/", "]", 0, Integer.MaxValue)
                                                                If imgur_id.Length > 0 Then
                                                                    up_url = wk_str & ".jpg"
                                                                    wk_str = "" '未使用なので格納してない
                                                                Else
                                                                    log1write("【エラー】不正なimgur.com URLです。" & wk_str)
                                                                    up_url = ""
                                                                    wk_str = ""
                                                                End If
                                                            Case ".mp4"
                                                                'youtube同様サムネールが上がっていればそれを採用
                                                                If wk_str.IndexOf("imgur.com/") > 0 Then
                                                                    up_url = "http://127.0.0.1:40034/iconjpg_imgur_id" & reg_name & ".jpg"
                                                                Else
                                                                    up_url = "http://127.0.0.1:40034/iconjpg_other_id" & reg_name & ".jpg"
                                                                End If
                                                            Case Else
                                                                ' Every other terminator gets the generic local
                                                                ' thumbnail name.
                                                                up_url = "http://127.0.0.1:40034/iconjpg_other_id" & reg_name & ".jpg"
                                                        End Select

                                                        ' With BB_thumbnail_mp4 = 1, any link containing
                                                        ' ".mp4" gets a getmp4thumb address instead. It
                                                        ' carries the URL-encoded source link and the file
                                                        ' name chosen above, each between "_-_" separators.
                                                        If BB_thumbnail_mp4 = 1 And wk_str.IndexOf(".mp4") > 0 Then
                                                            up_url = "http://127.0.0.1:40034/getmp4thumb" & System.Web.HttpUtility.UrlEncode(wk_str) _
                                                                    & "_-_" & System.Web.HttpUtility.UrlEncode(IO.Path.GetFileName(up_url)) & "_-_.jpg"
                                                        End If

                                                        ' And binds tighter than Or. With show_movie = 1
                                                        ' every link is added; with show_movie = 0 only
                                                        ' Twitter still images are added.
                                                        If up_url.Length > 0 AndAlso (show_movie = 1 Or show_movie = 0 And up_url.IndexOf("pbs.twimg.com/") > 0) Then
                                                            ReDim Preserve image_url(pos_)
                                                            image_url(pos_) = up_url
                                                            ReDim Preserve movie_url(pos_)
                                                            movie_url(pos_) = wk_str
                                                            ' Both arrays have grown to pos_ + 1 before the
                                                            ' counter moves on, so they always stay the same
                                                            ' length.
                                                            pos_ = pos_ + 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' Only this link is dropped. Parsing goes on with the
                                            ' next link.
                                            log1write("【エラー】不正なURLです。登録を見送りました。url=" & up_url)
                                            If debug_mode = 1 Then
                                                ' In debug mode, a failed link also turns the form
                                                ' background red.
                                                Me.BackColor = Color.Red
                                            End If
                                        End Try

                                    Else
                                        ' A link ended by a line break is taken up to the end of
                                        ' the line, and "http" is put in front again when it is
                                        ' stored.
                                        Dim up_url As String = Instr_pickup(ResText & vbLf, "ttp", vbLf, start_pos, Integer.MaxValue).trim() 'http://を付加して取得後trim
                                        Dim up_url_org As String = "http" & up_url.TrimEnd("/") & ".jpg"
                                        ' Among plain links, only imgur links are registered, and
                                        ' only when show_movie = 1. ".jpg" is appended to the
                                        ' address with its trailing "/" removed.
                                        If up_url.IndexOf("imgur.com/") >= 0 AndAlso show_movie = 1 Then
                                            ReDim Preserve image_url(pos_)
                                            image_url(pos_) = up_url_org
                                            ReDim Preserve movie_url(pos_)
                                            movie_url(pos_) = ""
                                            pos_ = pos_ + 1
                                        End If
                                    End If
                                    ' The search moves on from start_pos + 1, so each "ttp" in the
                                    ' text is handled once.
                                    start_pos = ResText.IndexOf("ttp", start_pos + 1)
                                End While
                            Else
                                log1write(UserID & "はNG登録されています")
                            End If
                        Else
                            log1write("【エラー】不正なデータです。" & tmp_str(index))

                        End If


                        ' A post with no accepted links leaves image_list as it is.
                        If image_url IsNot Nothing Then
                            Dim buf_list() As clipboardstructure = Nothing
                            ' The new list is built in a fresh array of exactly image_count_limit
                            ' slots. Every slot starts hidden and unplaced, so unused slots never
                            ' show.
                            ReDim buf_list(image_count_limit - 1)

                            For iii As Integer = 0 To buf_list.Length - 1
                                buf_list(iii).utime = 0
                                buf_list(iii).viewtime = 0
                                buf_list(iii).viewtime4sort = ""
                                buf_list(iii).ResNumber = 0
                                buf_list(iii).ThreadNumber_str = ""
                                buf_list(iii).url = ""
                                buf_list(iii).movie_url = ""
                                buf_list(iii).ResText = ""
                                buf_list(iii).ResText_utime = 0
                                buf_list(iii).thread_title = ""
                                buf_list(iii).Anchor_Search = 0
                                buf_list(iii).userID = ""
                                buf_list(iii).invisible = 1
                                buf_list(iii).PictureBoxIndex = -1
                            Next

                            ' buf_cnt counts the new entries from this post. They take the first
                            ' slots, ahead of any carried-over entries.
                            Dim buf_cnt As Integer = 0 'bufへの登録数


                            For ii As Integer = 0 To image_url.Length - 1
                                ' Links beyond the slot limit are dropped.
                                If buf_cnt >= image_count_limit Then
                                    Exit For
                                End If

                                ' A link is added only if it is not already in the buffer and not
                                ' on the NG list.
                                If Array.IndexOf(buf_list, image_url(ii)) < 0 And NG_urls_indexof(image_url(ii)) < 0 Then 'buf_listに未登録のurlを追加
                                    buf_list(buf_cnt).utime = tm
                                    buf_list(buf_cnt).viewtime = tm_cnt
                                    ' The sort key is the display second followed by autoid. For
                                    ' example tm_cnt 5000 gives "5000999", then "5000998" for the
                                    ' next entry.
                                    buf_list(buf_cnt).viewtime4sort = tm_cnt.ToString & autoid.ToString("D3")
                                    autoid = autoid - 1
                                    buf_list(buf_cnt).ResNumber = ResNumber
                                    buf_list(buf_cnt).ThreadNumber_str = ThreadNumber_str
                                    buf_list(buf_cnt).url = image_url(ii)
                                    ' movie_url(ii) lines up with image_url(ii) because both
                                    ' arrays were grown together.
                                    buf_list(buf_cnt).movie_url = movie_url(ii)

                                    ' Fetched anchor text, when present, replaces the post text
                                    ' for every entry from this post.
                                    If Anchor_text_list_wk.Length > 0 Then
                                        If Anchor_text_list_wk.IndexOf("■ スレタイ不明.") >= 0 Then
                                            If thread_title.Length > 0 Then
                                                ' The placeholder title line in the anchor text is
                                                ' swapped for this post's own title when one was
                                                ' parsed.
                                                Anchor_text_list_wk = Anchor_text_list_wk.Replace("■ スレタイ不明." & vbCrLf, "■ " & thread_title & "." & vbCrLf)
                                            Else
                                                log1write("スレッドタイトルが取得出来ませんでした")
                                            End If
                                        End If
                                        buf_list(buf_cnt).ResText = Anchor_text_list_wk
                                    Else
                                        buf_list(buf_cnt).ResText = ResText
                                    End If
                                    ' ResText_utime = 0 keeps a new entry out of the anchor
                                    ' colouring below until something sets a real time.
                                    buf_list(buf_cnt).ResText_utime = 0
                                    ' Anchor_Search = 1 is set on every new entry.
                                    buf_list(buf_cnt).Anchor_Search = 1
                                    buf_list(buf_cnt).thread_title = thread_title
                                    buf_list(buf_cnt).userID = UserID
                                    ' New entries start visible and are not yet tied to a
                                    ' PictureBox, which is why PictureBoxIndex is -1.
                                    buf_list(buf_cnt).invisible = 0
                                    buf_list(buf_cnt).PictureBoxIndex = -1
                                    buf_cnt = buf_cnt + 1
                                    log1write("新規追加 " & image_url(ii))
                                End If
                            Next

                            If buf_cnt > 0 Then
                                log1write("【" & ResNumber & "】から" & buf_cnt.ToString & "件の画像URLを登録しました")
                            End If

                            ' Slots left after the new entries are filled with older entries,
                            ' visible and not on the NG list, in sorted order. With a limit of 20
                            ' and 3 new entries, at most 17 old ones are kept, and the rest fall
                            ' out of the list.
                            If image_count_limit > buf_cnt AndAlso image_list IsNot Nothing Then '新規に追加出来る余裕がある場合に全体を読み込む
                                ' Sorting first decides which older entries are kept when there
                                ' are more than slots left.
                                Array.Sort(image_list)
                                Dim buf_cnt2 As Integer = 0
                                For ii As Integer = 0 To image_list.Length - 1
                                    If Not String.IsNullOrEmpty(image_list(ii).url) And image_list(ii).invisible = 0 Then

                                        If NG_urls_indexof(image_list(ii).url) < 0 Then
                                            ' The fill stops as soon as every slot is used.
                                            If buf_cnt + buf_cnt2 >= image_count_limit Then
                                                Exit For
                                            End If

                                            If Array.IndexOf(buf_list, image_list(ii).url) < 0 Then 'URL重複を避ける
                                                buf_list(buf_cnt + buf_cnt2).utime = image_list(ii).utime
                                                buf_list(buf_cnt + buf_cnt2).viewtime = image_list(ii).viewtime
                                                buf_list(buf_cnt + buf_cnt2).viewtime4sort = image_list(ii).viewtime4sort
                                                buf_list(buf_cnt + buf_cnt2).ResNumber = image_list(ii).ResNumber
                                                buf_list(buf_cnt + buf_cnt2).ThreadNumber_str = image_list(ii).ThreadNumber_str
                                                buf_list(buf_cnt + buf_cnt2).url = image_list(ii).url
                                                buf_list(buf_cnt + buf_cnt2).movie_url = image_list(ii).movie_url
                                                buf_list(buf_cnt + buf_cnt2).ResText = image_list(ii).ResText
                                                buf_list(buf_cnt + buf_cnt2).ResText_utime = image_list(ii).ResText_utime
                                                buf_list(buf_cnt + buf_cnt2).thread_title = image_list(ii).thread_title
                                                buf_list(buf_cnt + buf_cnt2).Anchor_Search = image_list(ii).Anchor_Search
                                                buf_list(buf_cnt + buf_cnt2).userID = image_list(ii).userID
                                                buf_list(buf_cnt + buf_cnt2).invisible = image_list(ii).invisible
                                                ' Carried-over entries lose their box link and are
                                                ' placed again on the next redraw.
                                                buf_list(buf_cnt + buf_cnt2).PictureBoxIndex = -1
                                                log1write("旧　追加 " & image_list(ii).url)
                                                buf_cnt2 = buf_cnt2 + 1
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' The merged buffer replaces the list in one assignment. Entries that
                            ' were neither new nor carried over are gone from this point on.
                            image_list = buf_list
                            If image_list IsNot Nothing Then
                                Array.Sort(image_list)
                            End If

                        End If
                    End If
                Next

                '新リストが異なっていればPicBoxを更新
                If image_list IsNot Nothing Then
                    ' The list is reduced to a text fingerprint (post time, post number, URL) of
                    ' its visible, timed entries. The boxes are rebuilt only when this text
                    ' changes.
                    Dim list_str As String = "image_list(" & image_list.Length & ")" & vbCrLf
                    For ii As Integer = 0 To image_list.Length - 1
                        If image_list(ii).utime > 0 And Not String.IsNullOrEmpty(image_list(ii).url) And image_list(ii).invisible = 0 Then
                            list_str = list_str & image_list(ii).utime & " " & image_list(ii).ResNumber & " " & image_list(ii).url & vbCrLf
                        End If
                    Next
                    ' Comparing with log_last avoids redrawing when a batch leaves the visible
                    ' list unchanged.
                    If list_str <> log_last And list_str.Length > 10 Then
                        log1write("URLリストが更新されました。新リスト文字数=" & list_str.Length & " 旧リスト文字数=" & log_last.Length)
                        log_last = list_str
                        log1write(list_str)
                        ' As elsewhere, the rebuild is only requested here and runs once near the
                        ' end of the tick.
                        do_show_PictureBoxs = 1 'timer関数内のtimer1_tickでは処理抜けしてしまうため
                    End If
                End If
            End If
        End If


        ' All redraw requests from this tick end up here and lead to a single show_PictureBoxs
        ' call.
        If do_show_PictureBoxs = 1 Then
            'タイマーtick処理中の多重処理を避けるため上で行わず
            do_show_PictureBoxs = 0
            show_PictureBoxs()
        End If


        ' A pending viewer request is taken once and its field emptied, as with the incoming text
        ' above.
        If show_Viewer_by_tag.Length > 0 Then
            'タグ指定のビューアー表示処理
            Dim fname_wk As String = show_Viewer_by_tag
            show_Viewer_by_tag = ""
            ' Fields in the tag are separated by "_|-".
            Dim tmp_wk() As String = Split(fname_wk, "_|-")
            ' A tag with an empty first field and a set third field is completed from the
            ' PictureBox whose Name contains "_|-" and that field. If several boxes match, the
            ' last one found is used.
            If tmp_wk.Length >= 3 AndAlso (tmp_wk(0).Length = 0 And tmp_wk(2).Length > 0) AndAlso _PictureBox IsNot Nothing Then
                For ii As Integer = 0 To _PictureBox.Length - 1
                    If _PictureBox(ii).Name.IndexOf("_|-" & tmp_wk(2)) > 0 Then
                        fname_wk = _PictureBox(ii).Name
                        If debug_mode > 0 Then
                            log1write("■■ビューア表示設定タグを補正しました。tag=" & fname_wk)
                        End If
                    End If
                Next
            End If

            ' Mode 2 is the same mode used by the Form3 reopen at the top of the handler.
            MouceClickedSelect(fname_wk, 2)
        End If


        ' The warning shows for labelWarningDuration seconds after labelWarning_start_utime. A
        ' start time of 0 keeps it hidden.
        If labelWarning_start_utime > 0 Then
            If ct - labelWarning_start_utime <= labelWarningDuration Then
                LabelWarning.Visible = True
            Else
                LabelWarning.Visible = False
            End If
        Else
            LabelWarning.Visible = False
        End If


        ' The rectangle check runs on every tick, not only once per second.
        draw_rectangle_check(0)


        ' This is the second once-per-second section. Updating utime_last here closes the window
        ' for both sections until the next second.
        If ct <> utime_last Then 'Tickは1秒未満で呼ばれる(1秒以上かかった場合に連続で2回以上よばれてしまう為の対策)

            utime_last = ct '処理時間を記録


            ' With hidden_by_TvtComment = 1, the window's visibility follows whether the watched
            ' process is running.
            If hidden_by_TvtComment = 1 Then 'TvtCommnetと連動して閉じるのではない場合の処理

                ' The check runs on even seconds, so about every 2 seconds.
                If Second(Now) Mod 2 = 0 Then '2秒に1回
                    Dim TvtComment_alive As Integer = 0
                    ' A process counts as running only if its main window title does not contain
                    ' "エラー".
                    For Each p As Process In Process.GetProcessesByName("tvtcomment")
                        If p.ProcessName.ToLower.IndexOf("tvtcomment") >= 0 And p.MainWindowTitle.ToLower.IndexOf("エラー") < 0 Then
                            'タイトルの一部が{エラー}ではない場合？
                            TvtComment_alive = 1
                        End If
                    Next

                    If TvtComment_alive = 1 Then
                        TvtComment_running = 1
                        TvtCommentProcess_missing_count = 0

                        ' When the process is found, the window is shown and restored.
                        Me.Visible = True
                        WindowState = FormWindowState.Normal

                    Else
                        TvtComment_running = 0
                        TvtCommentProcess_missing_count += 1
                        ' The window is hidden only after three checks in a row miss the process,
                        ' about 6 seconds. A single miss does not hide it.
                        If TvtCommentProcess_missing_count >= 3 Then 'n秒反応が無かった場合に閉じる

                            Me.Visible = False
                            WindowState = FormWindowState.Minimized
                            Form3.Close()
                        End If
                    End If
                End If
            Else

                ' Otherwise only the running flag is updated, at second 4 of each 15-second slot.
                ' An even-second test never selects those seconds, e.g. 4, 19, 34, 49.
                If Second(Now) Mod 15 = 4 Then '15秒に1回 処理開始が重ならないように0-14の範囲・かつ2秒に1回とも重ならない位置を選択
                    Dim TvtComment_alive As Integer = 0
                    For Each p As Process In Process.GetProcessesByName("tvtcomment")
                        If p.ProcessName.ToLower.IndexOf("tvtcomment") >= 0 And p.MainWindowTitle.ToLower.IndexOf("エラー") < 0 Then ' p.MainWindowTitleを追加し擬似終了画面を不認識に
                            TvtComment_alive = 1
                        End If
                    Next
                    ' Here the flag only records the state; the window is left as it is.
                    TvtComment_running = TvtComment_alive
                End If
            End If

            ' The idle close applies only when Form3 has started and form3CloseSec is positive.
            If form3_start_ok = 1 And form3CloseSec > 0 Then
                '一定秒数アイドル後にForm3を閉じる処理
                If ct - form3CloseSec_utime > form3CloseSec And form3CloseSec_utime > 0 AndAlso Form3.Visible Then
                    Form3.Close()
                    log1write("アイドル秒数指定により内蔵ビューアを閉じました")
                End If
            End If

            '内蔵アンカー検索が有効なら15秒に1回変更の無くなったレス依然を検索する
            If Second(cur) Mod 15 = 6 Then
                ' refresh_anchor runs on a background thread at seconds 6, 21, 36 and 51. It is
                ' started only when refresh_anchor_doing is 0 and the watched process is running.
                If refresh_anchor_doing = 0 And TvtComment_running = 1 Then

                    If image_list IsNot Nothing Then
                        Dim myThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf refresh_anchor))
                        ' The thread is not joined, so this tick carries on while it runs.
                        myThread.Start()
                    End If
                End If
            End If

            'アンカー着信検知
            If image_list IsNot Nothing Then
                ' need_reset records whether any entry was refreshed, so that an open Form3 is
                ' told once after the loop.
                Dim need_reset As Integer = 0
                For ii As Integer = 0 To image_list.Length - 1

                    ' An entry counts as recently anchored for color_anchored_seconds after
                    ' ResText_utime. An entry with ResText_utime = 0 is far outside that window.
                    If ct - image_list(ii).ResText_utime < color_anchored_seconds And color_anchored_seconds > 0 Then

                        ' The anchored colour is used only when ">>" appears after a line of "="
                        ' signs in the text.
                        Dim pos1 As Integer = image_list(ii).ResText.IndexOf("=======================")
                        If pos1 > 0 Then
                            pos1 = image_list(ii).ResText.IndexOf(">>", pos1)
                        End If
                        If pos1 > 0 Then
                            ' Otherwise the label goes back to the normal font colour.
                            set_label_color(ii, color_anchored)
                        Else
                            set_label_color(ii, color_font)
                        End If
                        Try
                            need_reset = 1
                            Dim pnum As Integer = -1
                            If _PictureBox IsNot Nothing Then
                                For jj As Integer = 0 To _PictureBox.Length - 1
                                    ' The box for entry ii is found by "_|-" + index + "_|-" in
                                    ' its Name. The closing separator keeps index 1 from matching
                                    ' 12.
                                    If _PictureBox(jj).Name.IndexOf("_|-" & ii.ToString() & "_|-") > 0 Then
                                        pnum = jj
                                        Exit For
                                    End If
                                Next
                            End If
                            If pnum >= 0 Then
                                ' The tooltip is reset to the entry's current text so that new
                                ' anchors show up.
                                _ToolTip(pnum).SetToolTip(_PictureBox(pnum), image_list(ii).ResText & "")
                                If debug_mode > 0 Then
                                    Dim str As String = image_list(ii).ResText & ""
                                    If str.Length > 20 Then
                                        ' The debug log shows at most the first 20 characters.
                                        str = str.Substring(0, 20)
                                    End If
                                    log1write("■■_tooltip更新 " & "PictureBox(" & pnum.ToString() & ")=" & str)
                                End If
                            End If
                        Catch ex As Exception
                            ' A failed tooltip update is logged without stopping the loop.
                            log1write("【エラー】ToolTipセットに失敗しました。" & ex.Message)
                        End Try

                    Else
                        ' Entries outside the time window get the normal colour back.
                        set_label_color(ii, color_font)
                    End If
                Next

                If need_reset = 1 And form3_start_ok = 1 Then
                    ' An open Form3 is told to refresh its tooltip.
                    Form3.set_tooltip() 'Form3が起動中ならtooltipをアップデートする
                    ' The second "_|-" field of Form3's tag is the entry index. When it is numeric
                    ' and form3_ResText_ON = 1, that entry's anchored info is refreshed.
                    Dim wk() As String = Split(Form3.correct_me_tag(), "_|-")
                    If wk.Length >= 3 AndAlso (IsNumeric(wk(1)) And form3_ResText_ON = 1) Then
                        clear_add_anchored_info(Val(wk(1)))
                    End If
                End If

            End If

        End If

        ' Form5 is opened when movie_ON = 1 and a movie URL is set, unless it is already visible.
        If movie_ON = 1 And movie_URL.Length > 0 AndAlso Form5.Visible = False Then
            Form5.Show()
        End If

        ' Clearing the flag first means the location is written once per request.
        If F_window_location_write_ON = 1 Then
            F_window_location_write_ON = 0
            F_window_location_write()
        End If


    End Sub

End Class
