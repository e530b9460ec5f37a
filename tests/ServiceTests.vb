Imports ImageInClip.M_共通変数
Imports ImageInClip.M_汎用

''' <summary>
''' The program's HTTP server, anchors from the 40033 stand-in, the user agent and movies.
''' </summary>
<Collection("UI")>
Public Class ServiceTests

    ''' <summary>
    ''' Fetches a path from the program's server and returns the Content-Type through the ByRef
    ''' argument. The WebClient is disposed after each call.
    ''' </summary>
    Private Shared Function Fetch(ByVal path As String, Optional ByRef content_type As String = Nothing) As Byte()
        Using wc As New Net.WebClient
            Dim bytes As Byte() = wc.DownloadData("http://127.0.0.1:40034/" & path)
            content_type = wc.ResponseHeaders("Content-Type")
            Return bytes
        End Using
    End Function

    ''' <summary>
    ''' Reads the pixel two in from the right and bottom edges of the decoded image.
    ''' </summary>
    Private Shared Function Pixel(ByVal bytes As Byte()) As Color
        Using img As New Bitmap(New IO.MemoryStream(bytes))
            Return img.GetPixel(img.Width - 2, img.Height - 2)
        End Using
    End Function

    ''' <summary>
    ''' Colours are compared through Is_near rather than equality, because these images come back
    ''' JPEG-encoded. Both colours go into the failure message.
    ''' </summary>
    Private Shared Sub Near(ByVal expected As Color, ByVal actual As Color)
        Assert.True(Is_near(expected, actual), expected.ToString & " <> " & actual.ToString)
    End Sub

    ''' <summary>
    ''' Takes the first non-public instance member of Form1 with that name. If there is no match,
    ''' the (0) index throws.
    ''' </summary>
    Private Shared Function Private_member(ByVal name As String) As Reflection.MemberInfo
        Return GetType(ImageInClip.Form1).GetMember(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)(0)
    End Function

    <Fact>
    Public Sub files_have_their_MIME_type_and_a_missing_one_the_error_page()
        UI.Run(Sub()
                   Dim ct As String = Nothing
                   IO.File.WriteAllText(IO.Path.Combine(Html, "style.css"), "body{}")
                   IO.File.WriteAllText(IO.Path.Combine(Html, "data.json"), "{""a"":1}")
                   ' .css and .json files must be served with text/css and application/json.
                   Assert.Equal("body{}", Text.Encoding.UTF8.GetString(Fetch("style.css", ct)))
                   Assert.Equal("text/css", ct)
                   Assert.Equal("{""a"":1}", Text.Encoding.UTF8.GetString(Fetch("data.json", ct)))
                   Assert.Equal("application/json", ct)
                   ' A missing file gets the built-in error page.
                   Dim page As String = Text.Encoding.UTF8.GetString(Fetch("nothere.html"))
                   Assert.Contains("<title>bad request</title>", page)
                   Assert.Contains("ページが見つかりません", page)
                   ' With ERROR.html present, its three placeholders are filled with the title,
                   ' the message and an empty reload part. GetString keeps a byte order mark,
                   ' hence the trim of U+FEFF. The template is deleted afterwards, so later misses
                   ' get the built-in page again.
                   IO.File.WriteAllText(IO.Path.Combine(Html, "ERROR.html"), "<h1>%ERRORTITLE%</h1><p>%ERRORMESSAGE%</p>%ERRORRELOAD%")
                   Assert.Equal("<h1>bad request</h1><p>ページが見つかりません</p>", Text.Encoding.UTF8.GetString(Fetch("nothere.html")).Trim(ChrW(&HFEFF)).Trim)
                   IO.File.Delete(IO.Path.Combine(Html, "ERROR.html"))
               End Sub)
    End Sub

    <Fact>
    Public Sub placeholders_come_from_html_or_the_resources()
        UI.Run(Sub()
                   ' With no file in html, placeholders come from the resources. Saving
                   ' video_nico.jpg there makes the nico placeholder use that file instead; it is
                   ' deleted afterwards.
                   Near(Color.FromArgb(32, 32, 32), Pixel(Fetch("iconjpg_nico_id1.jpg")))
                   Near(Color.FromArgb(0, 96, 192), Pixel(Fetch("tweet_video.jpg")))
                   Save_picture("video_nico.jpg", Color.FromArgb(250, 250, 0), Imaging.ImageFormat.Jpeg)
                   Near(Color.FromArgb(250, 250, 0), Pixel(Fetch("iconjpg_nico_id2.jpg")))
                   IO.File.Delete(IO.Path.Combine(Html, "video_nico.jpg"))

                   ' refresh_images_error_jpg reloads image_error_jpg, from video_error.jpg in
                   ' html when that file exists and from the built-in dark red image otherwise.
                   ' The loaded image is disposed before its file is deleted and the refresh is
                   ' run again.
                   Dim refresh As Reflection.MethodInfo = CType(Private_member("refresh_images_error_jpg"), Reflection.MethodInfo)
                   Save_picture("video_error.jpg", Color.FromArgb(0, 200, 200), Imaging.ImageFormat.Jpeg)
                   refresh.Invoke(App, Nothing)
                   Near(Color.FromArgb(0, 200, 200), CType(image_error_jpg, Bitmap).GetPixel(5, 5))
                   image_error_jpg.Dispose()
                   IO.File.Delete(IO.Path.Combine(Html, "video_error.jpg"))
                   refresh.Invoke(App, Nothing)
                   Near(Color.FromArgb(128, 0, 0), CType(image_error_jpg, Bitmap).GetPixel(5, 5))
               End Sub)
    End Sub

    <Fact>
    Public Sub mp4_thumbnails_are_made_by_ffmpeg_sized_by_ffprobe_or_fall_back()
        UI.Run(Sub()
                   ' ffmpeg writes a two-second 320x240 test clip into html, and the test waits
                   ' for the process to exit.
                   Dim ffmpeg As Process = Process.Start("ffmpeg", "-loglevel error -y -f lavfi -i testsrc=size=320x240:rate=10 -t 2 -pix_fmt yuv420p " & IO.Path.Combine(Html, "clip.mp4"))
                   ffmpeg.WaitForExit()
                   BB_thumbnail_ffmpeg_path = "/usr/bin/ffmpeg"
                   BB_thumbnail_ffprobe_path = "/usr/bin/ffprobe"
                   ' The request holds the URL-encoded clip, the fallback icon name and an
                   ' extension, joined by "_-_". The answer must be a JPEG of 480x360, which is
                   ' 320x240 scaled by 1.5, and no tmp_ files may remain.
                   Dim thumb As Byte() = Fetch("getmp4thumb" & Web.HttpUtility.UrlEncode(Picture_url("clip.mp4")) & "_-_iconjpg_other_id1.jpg_-_.jpg")
                   Assert.Equal({&HFF, &HD8}, thumb.Take(2).ToArray)
                   Using img As New Bitmap(New IO.MemoryStream(thumb))
                       Assert.Equal(New Size(480, 360), img.Size)
                   End Using
                   Assert.Empty(IO.Directory.GetFiles(Html, "tmp_*"))
                   ' For a clip that does not exist, the named fallback icon comes back instead of
                   ' a frame.
                   Near(Color.FromArgb(0, 96, 0), Pixel(Fetch("getmp4thumb" & Web.HttpUtility.UrlEncode(Picture_url("none.mp4")) & "_-_iconjpg_imgur_id2.jpg_-_.jpg")))
               End Sub)
    End Sub

    <Fact>
    Public Sub anchors_come_from_the_40033_service()
        UI.Run(Sub()
                   Dim dir As String = IO.Path.Combine(Bin, "anchor_threads")
                   IO.Directory.CreateDirectory(dir)
                   Dim record As String = IO.Path.Combine(dir, "replies.txt")
                   Dim thread1 As String = IO.Path.Combine(dir, "1711111111.dat")
                   Dim thread2 As String = IO.Path.Combine(dir, "1722222222.dat")
                   ' Thread lines use "<>"-separated fields. Thread 1 holds a picture post and a
                   ' reply to it, and thread 2 holds a thousand posts.
                   IO.File.WriteAllLines(thread1, {"名無し<>sage<>2026/12/15 ID:aaa<> 画像 <br> " & Picture_url("anc1.png") & " <>", "名無し<>sage<>2026/12/15 ID:bbb<> &gt;&gt;1 すごい <>"})
                   IO.File.WriteAllLines(thread2, Enumerable.Range(1, 1000).Select(Function(n) "名無し<>sage<>2026/12/15 ID:ccc<> " & If(n = 1, Picture_url("anc2.png"), "書き込み" & n) & " <>千スレ"))
                   ' Posted while the service is down: the post keeps its own text.
                   Send(Post_text(1, "zzz", Picture_url("anc3.png"), thread:="1733333333"))
                   ' This post is sent before the service starts, and its text is kept for
                   ' comparison at the end.
                   Dim unknown As Integer = Entry_index(Picture_url("anc3.png"))
                   Dim unknown_text As String = image_list(unknown).ResText

                   ' The launcher runs under mono, with the reply record file and both thread
                   ' files as arguments. It is killed in Finally whatever happens.
                   Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(Bin, "TVRVLauncher.exe") & """ """ & record & """ """ & thread1 & """ """ & thread2 & """")
                   psi.UseShellExecute = False
                   psi.RedirectStandardOutput = True
                   Dim service As Process = Process.Start(psi)
                   Try
                       ' The service counts as ready once a request for thread 1, res 1 answers
                       ' "failed".
                       Assert.True(WaitFor(Function() Global.ImageInClip.M_ライブラリ.get_html_by_webclient("http://127.0.0.1:40033/WI_search_anchor.html?temp=1,1", "UTF-8", "", 1) = "failed"))
                       ' Both posts go in one Send. The reply from res 2 is appended after a row
                       ' of "=", with &gt; turned into ">" and <br> into a line break.
                       Send(Post_text(1, "aaa", Picture_url("anc1.png"), "アンカースレ", thread:="1711111111") & Post_text(1, "ccc", Picture_url("anc2.png"), thread:="1722222222"))
                       Dim i As Integer = Entry_index(Picture_url("anc1.png"))
                       Assert.Equal("■ アンカースレ." & vbCrLf & "【1】　　　aaa" & vbCrLf & "画像" & vbCrLf & Picture_url("anc1.png") & vbCrLf & "=======================" & vbCrLf & "【2】　　　bbb" & vbCrLf & ">>1 すごい" & vbCrLf, image_list(i).ResText)
                       Assert.Contains("アンカー情報をTVRVLauncherから取得しました", Global.ImageInClip.M_ログ.log1)
                       Assert.Equal(0, image_list(i).ResText_utime)
                       ' A thread the service does not know keeps the post text under the default
                       ' title.
                       Send(Post_text(9, "eee", Picture_url("anc4.png"), thread:="1744444444"))
                       Assert.Equal("■ テストスレ." & vbCrLf & "【9】　　　eee" & vbCrLf & Picture_url("anc4.png"), image_list(Entry_index(Picture_url("anc4.png"))).ResText)

                       ' The program's own refresh runs on a worker at seconds 6, 21, 36 and 51; the one below
                       ' starts while no such worker runs, so neither undoes what the other marks.
                       Dim doing As Reflection.FieldInfo = CType(Private_member("refresh_anchor_doing"), Reflection.FieldInfo)
                       ' Second mod 15 below 5 means seconds 0–4, 15–19, 30–34 or 45–49, each just
                       ' before a scheduled run. refresh_anchor_doing must also be 0. The wait of
                       ' up to 16 seconds always spans one such window.
                       Assert.True(WaitFor(Function() Now.Second Mod 15 < 5 AndAlso CInt(doing.GetValue(App)) = 0, 16000))
                       IO.File.AppendAllText(thread1, "名無し<>sage<>2026/12/15 ID:ddd<> &gt;&gt;1 追加 <>" & vbLf)
                       ' refresh_anchor is called directly after reply 3 is appended. It must add
                       ' reply 3, keep the title and set ResText_utime. The unknown thread's entry
                       ' keeps its text with Anchor_Search 1, and the thousand-post thread's entry
                       ' has Anchor_Search 0.
                       CType(Private_member("refresh_anchor"), Reflection.MethodInfo).Invoke(App, Nothing)
                       i = Entry_index(Picture_url("anc1.png"))
                       Assert.EndsWith("【3】　　　ddd" & vbCrLf & ">>1 追加" & vbCrLf, image_list(i).ResText)
                       Assert.StartsWith("■ アンカースレ.", image_list(i).ResText)
                       Assert.True(image_list(i).ResText_utime > 0)
                       Assert.Equal(unknown_text, image_list(Entry_index(Picture_url("anc3.png"))).ResText)
                       Assert.Equal(1, image_list(Entry_index(Picture_url("anc3.png"))).Anchor_Search)
                       Assert.Equal(0, image_list(Entry_index(Picture_url("anc2.png"))).Anchor_Search)

                       ' _ToolTip holds one ToolTip per picture box, indexed by PictureBoxIndex.
                       Dim tips As ToolTip() = CType(CType(Private_member("_ToolTip"), Reflection.FieldInfo).GetValue(App), ToolTip())
                       Dim box_index As Integer = image_list(i).PictureBoxIndex
                       ' While ResText_utime is set, the label shows color_anchored. Calling
                       ' ToolTip_popup for that tooltip resets the time to 0 and the label to
                       ' color_font.
                       Assert.True(WaitFor(Function() Label_of(i).ForeColor = color_anchored))
                       Assert.Contains("【3】　　　ddd", tips(box_index).GetToolTip(Box(Picture_url("anc1.png"))))
                       CType(Private_member("ToolTip_popup"), Reflection.MethodInfo).Invoke(App, {tips(box_index), Nothing})
                       Assert.Equal(0, image_list(i).ResText_utime)
                       Assert.True(WaitFor(Function() Label_of(i).ForeColor = color_font))

                       App.ContextMenuStrip2.Tag = Box(Picture_url("anc1.png")).Name
                       ' Replying from the thumbnail menu and from the viewer must each write an
                       ' anchor tag for res 1 of their own thread into the record file.
                       App.これにレスToolStripMenuItem.PerformClick()
                       Assert.True(WaitFor(Function() IO.File.Exists(record) AndAlso IO.File.ReadAllText(record).Contains("[TvtComment_anchor_1_1711111111]")))
                       Dim viewer As ImageInClip.Form3 = Global.ImageInClip.My.MyProject.Forms.Form3
                       viewer.Tag = Box(Picture_url("anc2.png")).Name
                       viewer.これにレスToolStripMenuItem.PerformClick()
                       Assert.True(WaitFor(Function() IO.File.ReadAllText(record).Contains("[TvtComment_anchor_1_1722222222]")))
                   Finally
                       service.Kill()
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub the_Firefox_agent_is_taken_every_24_hours()
        UI.Run(Sub()
                   Dim agent_before As String = UserAgent_default
                   Dim firefox As String = "Mozilla/5.0 (X11; Linux x86_64; rv:128.0) Gecko/20100101 Firefox/128.0"
                   ' Proxy_answer returns the agent only for the agent file's URL. Setting
                   ' UserAgent_auto_cnt to 1 starts a fetch, after which the count restarts above
                   ' 86000, close to the 86400 seconds of a day.
                   Form4_ComboBoxUserAgent_index = 0
                   Proxy_answer = Function(url) If(url = "http://useragent.example/useragent_firefox.txt", firefox, Nothing)
                   UserAgent_auto_cnt = 1
                   Assert.True(WaitFor(Function() UserAgent_auto = firefox))
                   Assert.True(UserAgent_auto_cnt > 86000)
                   Assert.True(WaitFor(Function() UserAgent_default = firefox))

                   ' A different agent string is rejected: the earlier agent is kept and an error
                   ' is logged.
                   Proxy_answer = Function(url) "Opera/9.80 (X11; Linux x86_64)"
                   get_UserAgent_auto()
                   Assert.Equal(firefox, UserAgent_auto)
                   Assert.Contains("【エラー】UserAgent_autoの更新に失敗しました", Global.ImageInClip.M_ログ.log1)

                   ' With the index at -1, a newly fetched agent must not replace
                   ' UserAgent_default. Proxy_answer is then reset so later fetches get no answer.
                   Form4_ComboBoxUserAgent_index = -1
                   UserAgent_default = agent_before
                   Proxy_answer = Function(url) "Mozilla/5.0 (X11; rv:1.0) Firefox/1.0"
                   get_UserAgent_auto()
                   Assert.Equal(agent_before, UserAgent_default)
                   Proxy_answer = Function(url) Nothing
               End Sub)
    End Sub

    <Fact>
    Public Sub movies_go_to_their_browser_the_movie_window_or_the_system()
        UI.Run(Sub()
                   ' Links to the listed hosts go to the recorded browser, which writes the link
                   ' to the file.
                   Dim recorded As String = Movie_recorder("movie_browser", "movies.example|clips.example")
                   play_movie("https://clips.example/v/1", "tag")
                   Assert.True(WaitFor(Function() IO.File.Exists(recorded) AndAlso IO.File.ReadAllText(recorded).Trim = "https://clips.example/v/1"))
                   Browser4movie = Nothing

                   ' With movie_ON = 1, an unmatched link plays in Form5 and sets movie_URL.
                   ' Closing the window clears movie_URL, and after 500 ms the Form5 default
                   ' instance, new after disposal, is not visible.
                   movie_ON = 1
                   play_movie("https://other.example/v.mp4", "tag")
                   Dim movie_window As ImageInClip.Form5 = Global.ImageInClip.My.MyProject.Forms.Form5
                   Assert.True(WaitFor(Function() movie_window.Visible))
                   Assert.Equal("https://other.example/v.mp4", movie_URL)
                   movie_window.Close()
                   Pump(500)
                   Assert.Equal("", movie_URL)
                   Assert.False(Global.ImageInClip.My.MyProject.Forms.Form5.Visible)
                   movie_ON = 0

                   ' With movie_ON = 0 and no browser set, the associated application is tried,
                   ' and its failure is logged with the link.
                   play_movie("https://other.example/w.mp4", "tag")
                   Assert.Contains("【エラー】関連付けされたアプリで動画を開けませんでした。https://other.example/w.mp4", Global.ImageInClip.M_ログ.log1)
               End Sub)
    End Sub

End Class
