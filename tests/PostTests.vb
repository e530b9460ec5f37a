Imports ImageInClip.M_共通変数
Imports ImageInClip.M_汎用

''' <summary>
''' Posts to thumbnails, timed rules and the mosaic: posts go through Timer1 of the program's
''' own Form1, pictures come from its own html folder.
''' </summary>
<Collection("UI")>
Public Class PostTests

    ''' <summary>
    ''' Returns "url movie_url" for the shown entries of one res number that have a URL. A picture
    ''' with no movie therefore ends in a space, so r1.jpg comes back as its URL followed by " ".
    ''' </summary>
    Private Shared Function Urls_of(ByVal res As Integer) As String()
        Return image_list.Where(Function(x) x.ResNumber = res AndAlso x.invisible = 0 AndAlso x.url <> "").Select(Function(x) x.url & " " & x.movie_url).ToArray
    End Function

    <Fact>
    Public Sub a_post_with_a_picture_link_becomes_a_shown_entry()
        UI.Run(Sub()
                   Dim green As Color = Color.FromArgb(10, 200, 30)
                   Save_picture("post101.png", green)
                   ' label_show_ResNumber = 1 makes the res-number label show for the entry. It is
                   ' set to 2 after the label is checked.
                   label_show_ResNumber = 1
                   Dim url As String = Picture_url("post101.png")
                   Dim post As String = Post_text(101, "id101", "見て " & url, "テストスレ", "testboard", "1700000101")
                   ' The post goes URL-encoded as the temp query of the program's own HTTP
                   ' endpoint, and the server must answer OK.
                   Assert.Equal("OK", Http_get("http://127.0.0.1:40034/WI_ImageURL.html?temp=" & Web.HttpUtility.UrlEncode(post)).Trim)
                   Assert.True(WaitFor(Function() image_list IsNot Nothing AndAlso Entry_index(url) >= 0))
                   Dim i As Integer = Entry_index(url)
                   Dim entry As clipboardstructure = image_list(i)
                   Assert.Equal(101, entry.ResNumber)
                   Assert.Equal("id101", entry.userID)
                   Assert.Equal("1700000101", entry.ThreadNumber_str)
                   Assert.Equal("テストスレ", entry.thread_title)
                   Assert.Equal("", entry.movie_url)
                   ' ResText is "■ ", the thread title and a full stop; then "【101】", three
                   ' full-width spaces and the ID; then the body, with CrLf between the lines.
                   Assert.Equal("■ テストスレ." & vbCrLf & "【101】　　　id101" & vbCrLf & "見て " & url, entry.ResText)
                   ' The entry must also start an anchor lookup carrying thread 1700000101, res
                   ' 101, then 0,1,1 and the board name.
                   Assert.Contains("WI_search_anchor.html?temp=1700000101,101,0,1,1,testboard", Global.ImageInClip.M_ログ.log1)
                   Assert.True(Shows(url, green))
                   Assert.True(WaitFor(Function() Label_of(i).Text = "【101】" AndAlso Label_of(i).Visible))
                   label_show_ResNumber = 2
                   Dim handed As New Bitmap(8, 8)
                   ' set_PictureBox_image must put the given bitmap itself on the box, the same
                   ' instance rather than a copy.
                   App.set_PictureBox_image(image_list(i).PictureBoxIndex, handed)
                   Assert.Same(handed, Box(url).Image)
               End Sub)
    End Sub

    <Fact>
    Public Sub Link_rules_pick_pictures_and_movies()
        UI.Run(Sub()
                   Dim local As String = "http://127.0.0.1:40034/"
                   ' With BB_thumbnail_mp4 = 0, the twelve links below must give twelve entries.
                   ' Text after a space is not part of a link, twimg pictures lose their query,
                   ' video links get a derived thumbnail with the link kept as movie_url, and mp4
                   ' and nico links get local iconjpg placeholders. Imgur pages gain ".jpg", and a
                   ' host name containing "jpg" is still read as a PNG link.
                   BB_thumbnail_mp4 = 0
                   Send(Post_text(201, "idR", String.Join(vbLf, {
                        local & "r1.jpg", local & "r2.jpeg 全角で切れる", local & "r3.gif", local & "r4.png",
                        "https://pbs.twimg.com/media/abc.jpg?name=orig",
                        "https://youtu.be/VIDEO1?t=5", "https://www.youtube.com/watch?v=VIDEO2&t=1",
                        "https://video.twimg.com/ext_tw_video/1/a.mp4", "https://www.nicovideo.jp/watch/sm9",
                        "https://example.com/clip.mp4", "https://imgur.com/abcd", "http://img.jpg.example/pic.png"})))
                   Dim urls As String() = Urls_of(201)
                   Assert.Contains(local & "r1.jpg ", urls)
                   Assert.Contains(local & "r2.jpeg ", urls)
                   Assert.Contains(local & "r3.gif ", urls)
                   Assert.Contains(local & "r4.png ", urls)
                   Assert.Contains("https://pbs.twimg.com/media/abc.jpg ", urls)
                   Assert.Contains("https://img.youtube.com/vi/VIDEO1/sddefault.jpg https://youtu.be/VIDEO1?t=5", urls)
                   Assert.Contains("https://img.youtube.com/vi/VIDEO2/sddefault.jpg https://www.youtube.com/watch?v=VIDEO2&t=1", urls)
                   Assert.Contains(urls, Function(u) u.StartsWith(local & "iconjpg_tweet_id") AndAlso u.EndsWith(".jpg https://video.twimg.com/ext_tw_video/1/a.mp4"))
                   Assert.Contains(urls, Function(u) u.StartsWith(local & "iconjpg_nico_id") AndAlso u.EndsWith(" https://www.nicovideo.jp/watch/sm9"))
                   Assert.Contains(urls, Function(u) u.StartsWith(local & "iconjpg_other_id") AndAlso u.EndsWith(" https://example.com/clip.mp4"))
                   Assert.Contains("https://imgur.com/abcd.jpg ", urls)
                   Assert.Contains("http://img.jpg.example/pic.png ", urls)
                   Assert.Equal(12, urls.Length)

                   BB_thumbnail_mp4 = 1
                   Send(Post_text(202, "idR", "https://example.com/other.mp4"))
                   ' With BB_thumbnail_mp4 = 1, an mp4 link becomes a getmp4thumb request holding
                   ' the URL-encoded link, then "_-_iconjpg_other_id". The comparison cuts each
                   ' URL three characters past "_id", which drops the number that follows.
                   Assert.Equal({local & "getmp4thumb" & Web.HttpUtility.UrlEncode("https://example.com/other.mp4") & "_-_iconjpg_other_id"}, Urls_of(202).Select(Function(u) u.Substring(0, u.IndexOf("_id") + 3)).ToArray)

                   YouTubeThumbnailJPG = "mqdefault.jpg"
                   ' show_movie = 0 keeps picture links only. Of the four links, only r5.png and
                   ' the twimg PNG must stay, and OrderBy is used because their order is not
                   ' checked.
                   show_movie = 0
                   Send(Post_text(203, "idR", String.Join(vbLf, {"https://youtu.be/VIDEO3", "https://pbs.twimg.com/media/def.png", local & "r5.png", "https://imgur.com/efgh"})))
                   show_movie = 1
                   Assert.Equal({local & "r5.png ", "https://pbs.twimg.com/media/def.png "}, Urls_of(203).OrderBy(Function(u) u).ToArray)
                   ' sddefault.jpg is restored after res 204 is sent, yet its entry must keep the
                   ' mqdefault.jpg thumbnail.
                   Send(Post_text(204, "idR", "https://youtu.be/VIDEO4"))
                   YouTubeThumbnailJPG = "sddefault.jpg"
                   Assert.Equal({"https://img.youtube.com/vi/VIDEO4/mqdefault.jpg https://youtu.be/VIDEO4"}, Urls_of(204))
               End Sub)
    End Sub

    <Fact>
    Public Sub Entries_of_NG_users_deleted_urls_and_copies_are_skipped_up_to_the_limit()
        UI.Run(Sub()
                   Dim local As String = "http://127.0.0.1:40034/"
                   ' The ID is registered with the current time, so its post must yield no entry
                   ' and a log line.
                   App.add_NGID("ngUser", Global.ImageInClip.M_ライブラリ.time2unix(Now))
                   Send(Post_text(301, "ngUser", local & "ng1.png"))
                   Assert.Empty(Urls_of(301))
                   Assert.Contains("ngUserはNG登録されています", Global.ImageInClip.M_ログ.log1)

                   ' The list starts empty with room for two. Four adds, one of them a duplicate,
                   ' give three distinct URLs; the oldest is dropped, leaving gone.png and then
                   ' newest.png.
                   NG_urls = Nothing
                   NG_urls_limit = 2
                   NG_urls_add(local & "oldest.png", 0)
                   NG_urls_add(local & "gone.png", 0)
                   NG_urls_add(local & "gone.png", 0)
                   NG_urls_add(local & "newest.png", 0)
                   NG_urls_limit = 1000
                   Assert.Equal({local & "gone.png", local & "newest.png"}, NG_urls.Select(Function(x) x.url).ToArray)
                   ' gone.png is on the NG list and twice.png appears twice, so the only entry
                   ' left must be a single twice.png.
                   Send(Post_text(302, "idS", local & "gone.png" & vbLf & local & "twice.png" & vbLf & local & "twice.png"))
                   Assert.Equal({local & "twice.png "}, Urls_of(302))

                   ' With image_count_limit = 3, a post of five pictures leaves image_list at
                   ' three entries, many1 to many3. The length is read before the limit goes back
                   ' to 30.
                   image_count_limit = 3
                   Send(Post_text(303, "idS", String.Join(vbLf, Enumerable.Range(1, 5).Select(Function(n) local & "many" & n & ".png"))))
                   Dim kept As Integer = image_list.Length
                   image_count_limit = 30
                   Send(Post_text(304, "idS", local & "after.png"))
                   Assert.Equal(3, kept)
                   Assert.Equal({local & "many1.png ", local & "many2.png ", local & "many3.png "}, Urls_of(303).OrderBy(Function(u) u).ToArray)
               End Sub)
    End Sub

    <Fact>
    Public Sub A_failed_download_shows_the_error_image_and_youtube_its_placeholder()
        UI.Run(Sub()
                   ' A missing file and an unknown video id each get their own fallback image,
                   ' told apart by colour.
                   Send(Post_text(401, "idF", Picture_url("missing.png") & vbLf & "https://youtu.be/NOTHERE"))
                   Assert.True(Shows(Picture_url("missing.png"), Color.FromArgb(128, 0, 0)))
                   Assert.True(Shows("https://img.youtube.com/vi/NOTHERE/sddefault.jpg", Color.FromArgb(192, 0, 0)))
               End Sub)
    End Sub

    <Fact>
    Public Sub old_entries_are_hidden_aged_urls_purged_on_a_board_change_and_old_NG_users_cleared()
        UI.Run(Sub()
                   Dim now_unix As Integer = Global.ImageInClip.M_ライブラリ.time2unix(Now)
                   Dim old_url As String = Picture_url("aged.png")
                   Dim kept_url As String = Picture_url("handdeleted.png")
                   ' kept_url goes on the NG list with past = 0, and oldUser is registered 36
                   ' hours and 10 seconds before now.
                   NG_urls_add(kept_url, 0)
                   App.add_NGID("oldUser", now_unix - 36 * 3600 - 10)
                   ' With delete_from = 0 and delete_after_minutes = 1, a post stamped 120 seconds
                   ' ago is past the one-minute age. Its entry must be hidden and its URL listed
                   ' with past = 1, and oldUser's registration must be gone by then.
                   delete_from = 0
                   delete_after_minutes = 1
                   Send(Post_text(501, "idT", old_url, board:="ageboard1", utime:=now_unix - 120))
                   Assert.True(WaitFor(Function() NG_urls_indexof(old_url) >= 0))
                   delete_after_minutes = 0
                   delete_from = 1
                   Assert.Equal(1, image_list(Entry_index(old_url)).invisible)
                   Assert.Equal(1, NG_urls(NG_urls_indexof(old_url)).past)
                   Assert.DoesNotContain(NGID, Function(x) x.UserID = "oldUser")

                   ' A post from another board must purge the NG URL with past = 1 and keep
                   ' kept_url, whose past is 0.
                   Send(Post_text(502, "idT", Picture_url("newboard.png"), board:="ageboard2"))
                   Assert.Equal(-1, NG_urls_indexof(old_url))
                   Assert.True(NG_urls_indexof(kept_url) >= 0)

                   ' delete_from = 1 counts from the display time, not the post time.
                   Dim shown As Integer = Entry_index(Picture_url("newboard.png"))
                   ' The post time is now but the display time is 120 seconds ago. With
                   ' delete_from = 1 the entry must still be hidden, since 120 seconds exceeds one
                   ' minute.
                   image_list(shown).utime = now_unix
                   image_list(shown).viewtime = now_unix - 120
                   delete_after_minutes = 1
                   Assert.True(WaitFor(Function() image_list(shown).invisible = 1))
                   delete_after_minutes = 0
               End Sub)
    End Sub

    <Fact>
    Public Sub matching_pictures_are_mosaicked_until_white_listed()
        UI.Run(Sub()
                   ' Vertical stripes 5 pixels wide alternate black and white, so x = 2 and x = 7
                   ' on row 90 fall in neighbouring stripes. Their red difference is large while
                   ' the picture is sharp and small once it is mosaicked. The file is JPEG, so
                   ' only bounds are compared, not exact values.
                   Using b As New Bitmap(320, 180)
                       For x As Integer = 0 To 319
                           For y As Integer = 0 To 179
                               b.SetPixel(x, y, If((x \ 5) Mod 2 = 0, Color.Black, Color.White))
                           Next
                       Next
                       b.Save(IO.Path.Combine(Html, "mosaic_me.jpg"), Imaging.ImageFormat.Jpeg)
                   End Using
                   Dim url As String = Picture_url("mosaic_me.jpg")
                   ' Any URL containing "mosaic_" is matched.
                   Mosaic_URLs_ON = 1
                   Mosaic_URLs = {"mosaic_"}
                   Mosaic_divide = 32
                   Send(Post_text(601, "idM", url))
                   Dim contrast As Func(Of Integer) = Function()
                                                          Dim img As Bitmap = CType(Box(url).Image, Bitmap)
                                                          Return Math.Abs(CInt(img.GetPixel(2, 90).R) - img.GetPixel(7, 90).R)
                                                      End Function
                   Assert.True(WaitFor(Function() Box(url).Image.Width = 320 AndAlso contrast() < 40))
                   App.ContextMenuStrip2.Tag = Box(url).Name
                   ' Reloading from the thumbnail menu white-lists the URL. The picture must then
                   ' come back sharp at the same width.
                   App.再読込ToolStripMenuItem.PerformClick()
                   Assert.True(isMosaicWhiteURL(url) = 1)
                   Assert.True(WaitFor(Function() Box(url).Image.Width = 320 AndAlso contrast() > 150))
                   Mosaic_URLs_ON = 0
               End Sub)
    End Sub

End Class
