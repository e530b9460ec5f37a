Imports ImageInClip.M_共通変数
Imports ImageInClip.M_汎用

''' <summary>
''' Thumbnail clicks, the thumbnail menu and the viewer. The startup check stays in force:
''' each test sets puStrs itself, as the check would, and then drives the program's own handlers.
''' </summary>
<Collection("UI")>
Public Class ClickTests

    ''' <summary>
    ''' Read through a function rather than kept in a field, because My.Forms hands back a new Form3
    ''' once the previous one has been closed and disposed. Each call therefore sees whichever
    ''' viewer is current.
    ''' </summary>
    Private Shared ReadOnly Viewer As Func(Of ImageInClip.Form3) = Function() Global.ImageInClip.My.MyProject.Forms.Form3

    ''' <summary>
    ''' One post with three pictures of their own colours, shown; their URLs. It is sent in a new
    ''' second, so its entries sort first in their own order.
    ''' </summary>
    Private Shared Function Three_pictures(ByVal res As Integer, ByVal id As String, Optional ByVal ext As String = ".png") As String()
        ' Sets the separator list to the single "_|-" token. Viewer_shows and the box-name slicing
        ' in the tests below split and match on that same token.
        puStrs = {"_|-"}
        Dim colors As Color() = {Color.FromArgb(200, 30, 30), Color.FromArgb(30, 200, 30), Color.FromArgb(30, 30, 200)}
        ' The URLs are built before any file is written, from names such as click701_0.png,
        ' click701_1.png and click701_2.png for res 701. The same names go to Save_picture below,
        ' so each URL points at its own file.
        Dim urls As String() = Enumerable.Range(0, 3).Select(Function(n) Picture_url("click" & res & "_" & n & ext)).ToArray
        For n As Integer = 0 To 2
            ' The image format follows the extension only: ".gif" saves as GIF, and any other
            ' extension saves as PNG.
            Save_picture("click" & res & "_" & n & ext, colors(n), If(ext = ".gif", Imaging.ImageFormat.Gif, Imaging.ImageFormat.Png))
        Next
        Pump(1100)
        ' The body is "本文" plus the res number on its first line, then one URL per line. The
        ' viewer tests look for that first line in the overlay text.
        Send(Post_text(res, id, "本文" & res & vbLf & String.Join(vbLf, urls)))
        For n As Integer = 0 To 2
            ' Every picture must show its own colour before the URLs are returned, so callers can
            ' click any of the three boxes at once.
            Assert.True(Shows(urls(n), colors(n)))
        Next
        Return urls
    End Function

    Private Shared Function Viewer_shows(ByVal url As String) As Boolean
        ' The Tag is checked for Nothing before ToString. The match is on the suffix "_|-" plus
        ' the URL, so the viewer counts as showing a picture only when its Tag ends with that
        ' exact pair.
        Return Viewer().Visible AndAlso Viewer().Tag IsNot Nothing AndAlso Viewer().Tag.ToString.EndsWith("_|-" & url)
    End Function

    <Fact>
    Public Sub click_codes_open_close_resize_delete_and_play()
        UI.Run(Sub()
                   Dim urls As String() = Three_pictures(701, "idC")
                   ' Each number given to MouceClickedSelect picks an action, and the asserts
                   ' below fix what each one does: 2 opens the viewer, 5 toggles maximised, 7 and
                   ' 8 toggle maximised with CenterImage and go back to Zoom at Normal, 6 hides
                   ' the entry, 4 closes the viewer, 9 white-lists the picture, and 1 and 3 log
                   ' errors on a picture but play a movie.
                   App.MouceClickedSelect(Box(urls(0)).Name, 2)
                   ' form3_start_ok is waited on as well, so the viewer has finished starting
                   ' before its controls are read.
                   Assert.True(WaitFor(Function() Viewer_shows(urls(0)) AndAlso form3_start_ok = 1))
                   ' Pixel (5,5) must be the first picture's red, which shows the box's own image
                   ' reached the viewer and not a fallback.
                   Assert.Equal(Color.FromArgb(200, 30, 30).ToArgb, CType(Viewer().PictureBox1.Image, Bitmap).GetPixel(5, 5).ToArgb)
                   Assert.Contains("本文701", Viewer().LabelResTextShadow.Text)

                   ' Each state check waits for the window state, because the resize need not be
                   ' finished when the click call returns.
                   Dim state As Func(Of FormWindowState, Boolean) = Function(s) WaitFor(Function() Viewer().WindowState = s)
                   App.MouceClickedSelect(Box(urls(0)).Name, 5)
                   Assert.True(state(FormWindowState.Maximized))
                   App.MouceClickedSelect(Box(urls(0)).Name, 5)
                   Assert.True(state(FormWindowState.Normal))
                   App.MouceClickedSelect(Box(urls(0)).Name, 7)
                   Assert.True(state(FormWindowState.Maximized))
                   Assert.Equal(PictureBoxSizeMode.CenterImage, Viewer().PictureBox1.SizeMode)
                   App.MouceClickedSelect(Box(urls(0)).Name, 7)
                   Assert.True(state(FormWindowState.Normal))
                   Assert.Equal(PictureBoxSizeMode.Zoom, Viewer().PictureBox1.SizeMode)
                   App.MouceClickedSelect(Box(urls(0)).Name, 8)
                   Assert.True(state(FormWindowState.Maximized))
                   Assert.Equal(PictureBoxSizeMode.CenterImage, Viewer().PictureBox1.SizeMode)
                   ' Code 8 also turns the post-text overlay on.
                   Assert.Equal(1, form3_ResText_ON)
                   App.MouceClickedSelect(Box(urls(0)).Name, 8)
                   Assert.True(state(FormWindowState.Normal))

                   ' Code 6 hides the shown entry and puts its URL on the NG list. The viewer then
                   ' moves on to urls(1), the next picture of the same post, because the three
                   ' entries sort in posting order.
                   App.MouceClickedSelect(Box(urls(0)).Name, 6)
                   Assert.Equal(1, image_list(Entry_index(urls(0))).invisible)
                   Assert.True(NG_urls_indexof(urls(0)) >= 0)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(1))))

                   App.MouceClickedSelect(Box(urls(1)).Name, 4)
                   Assert.True(WaitFor(Function() Not Viewer().Visible))

                   App.MouceClickedSelect(Box(urls(1)).Name, 9)
                   Assert.Equal(1, isMosaicWhiteURL(urls(1)))
                   ' For a box name like image12_|-..., IndexOf("_|-") is 7 and Substring(5, 2)
                   ' gives "12", the entry index written in the log line. Only the text after the
                   ' last "ホワイト" is searched, so the download line must follow the latest
                   ' white-list message. If none were logged, LastIndexOf gives -1 and the search
                   ' starts at 0.
                   Assert.Contains("ダウンロードします。j=" & Box(urls(1)).Name.Substring(5, Box(urls(1)).Name.IndexOf("_|-") - 5) & " url=" & urls(1), Global.ImageInClip.M_ログ.log1.Substring(Global.ImageInClip.M_ログ.log1.LastIndexOf("ホワイト") + 1))

                   ' On a picture, codes 1 and 3 both fail here, and each leaves its own error
                   ' line naming the box.
                   App.MouceClickedSelect(Box(urls(2)).Name, 1)
                   Assert.Contains("【エラー】データを関連付けされたアプリでのオープン中にエラーが発生しました。name=" & Box(urls(2)).Name, Global.ImageInClip.M_ログ.log1)
                   App.MouceClickedSelect(Box(urls(2)).Name, 3)
                   Assert.Contains("【エラー】MouseClickedSelect内Case3でエラーが発生しました。name=" & Box(urls(2)).Name, Global.ImageInClip.M_ログ.log1)
                   ' A press and a release on the third box, 50 ms apart and sent straight to
                   ' Form1's private handlers by reflection, must open the viewer on urls(2).
                   ' singleClick_ms is raised from 300 to 305 for this and set back afterwards, so
                   ' later tests see 300.
                   singleClick_ms = 305
                   For Each handler As String In {"MouseDownPicture", "MouseUpPicture"}
                       Pump(50)
                       GetType(ImageInClip.Form1).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(App, {Box(urls(2)), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                   Next
                   Assert.True(WaitFor(Function() Viewer_shows(urls(2))))
                   singleClick_ms = 300

                   ' A youtu.be link from the same poster yields an entry whose thumbnail URL is
                   ' built from the video id PLAYME with sddefault.jpg. The test waits for its box
                   ' before clicking it.
                   Send(Post_text(702, "idC", "https://youtu.be/PLAYME"))
                   Dim movie As String = "https://img.youtube.com/vi/PLAYME/sddefault.jpg"
                   Assert.True(WaitFor(Function() Box(movie) IsNot Nothing))
                   ' Movie_recorder gives the path of a file for the youtu.be host, and the
                   ' asserts below expect one line in it per movie played. view_movie_by_app is
                   ' set to 1 and wheel_last_longtime is cleared before the clicks.
                   Dim recorded As String = Movie_recorder("code80", "youtu.be")
                   view_movie_by_app = 1
                   wheel_last_longtime = 0
                   ' Codes 1, 3 and 2 each play the movie when clicked on a movie box. The file
                   ' must end with exactly three lines, each holding the original link rather than
                   ' the thumbnail URL.
                   For Each code As Integer In {1, 3, 2}
                       App.MouceClickedSelect(Box(movie).Name, code)
                   Next
                   Assert.True(WaitFor(Function() IO.File.Exists(recorded) AndAlso IO.File.ReadAllLines(recorded).Length = 3))
                   Assert.All(IO.File.ReadAllLines(recorded), Sub(line) Assert.Equal("https://youtu.be/PLAYME", line))
                   ' Browser4movie is cleared once the recording has been checked, so the movie
                   ' setting made here does not carry into later tests.
                   Browser4movie = Nothing
               End Sub)
    End Sub

    <Fact>
    Public Sub thumbnail_menu_saves_copies_hides_and_reloads()
        UI.Run(Sub()
                   Dim urls As String() = Three_pictures(711, "idMenu")
                   ' menu_on fills the two Tags that the thumbnail menu handlers read. The menu
                   ' gets the box name, and FileSave gets "index_|-file name_|-URL", with the
                   ' index cut from the box name as in the first test.
                   Dim menu_on As Action(Of String) = Sub(url)
                                                          App.ContextMenuStrip2.Tag = Box(url).Name
                                                          App.FileSave.Tag = Box(url).Name.Substring(5, Box(url).Name.IndexOf("_|-") - 5) & "_|-" & IO.Path.GetFileName(url) & "_|-" & url
                                                      End Sub
                   menu_on(urls(0))
                   App.FileSave.PerformClick()
                   Dim saved As String = IO.Path.Combine(SaveFolder_path, IO.Path.GetFileName(urls(0)))
                   ' The source file is a PNG, yet the saved copy is expected to begin with FF D8,
                   ' the JPEG start marker.
                   Assert.Equal({CByte(&HFF), CByte(&HD8)}, IO.File.ReadAllBytes(saved).Take(2).ToArray)
                   Save_picture("menu.gif", Color.Orange, Imaging.ImageFormat.Gif)
                   Send(Post_text(712, "idMenu", Picture_url("menu.gif")))
                   Assert.True(WaitFor(Function() Box(Picture_url("menu.gif")) IsNot Nothing))
                   menu_on(Picture_url("menu.gif"))
                   App.FileSave.PerformClick()
                   Dim saved_gif As String = IO.Path.Combine(SaveFolder_path, "menu.gif")
                   ' A GIF is instead expected to be copied byte for byte. The log names the path
                   ' with a backslash before the file name, hence the Replace.
                   Assert.True(WaitFor(Function() Global.ImageInClip.M_ログ.log1.Contains(saved_gif.Replace("/menu.gif", "\menu.gif") & "を保存しました")))
                   Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(Html, "menu.gif")), IO.File.ReadAllBytes(saved_gif))

                   ' Save As is answered with the dialog's own Save button; a failed save shows its message.
                   Dim messages As Integer = 0
                   ' The timer fires every 200 ms while the Save As dialog runs modally. It counts
                   ' and closes any message box, and presses the Save button on any other modal
                   ' form. OpenForms is copied with ToArray first, because closing a form changes
                   ' the collection being walked.
                   Dim answer As New Timer With {.Interval = 200}
                   AddHandler answer.Tick, Sub()
                                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                                                   If f.GetType.Name = "MessageBoxForm" Then
                                                       messages += 1
                                                       f.Close()
                                                   ElseIf f.Modal Then
                                                       f.Controls.OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
                                                   End If
                                               Next
                                           End Sub
                   answer.Start()
                   SaveFolderAs_path = Bin
                   ' This tag holds only an index and a file name, with no URL part, and the save
                   ' is expected to fail with exactly one message box.
                   App.FileSave.Tag = "999_|-saveas.png"
                   Try
                       App.FileSaveAs.PerformClick()
                   Finally
                       ' Disposed in Finally, so the timer stops even if the click throws and
                       ' cannot press buttons in later dialogs.
                       answer.Dispose()
                   End Try
                   Assert.Equal(1, messages)

                   menu_on(urls(0))
                   App.画像情報をクリップボードへコピーコピーToolStripMenuItem.PerformClick()
                   Assert.Equal(urls(0), Clipboard.GetText())
                   App.レス内容をコピーToolStripMenuItem.PerformClick()
                   Assert.Equal(image_list(Entry_index(urls(0))).ResText, Clipboard.GetText())

                   ' Counts log lines ending in " url=" plus the first URL. Regex.Escape keeps the
                   ' URL's dots literal, and the trailing CrLf stops a longer URL that begins with
                   ' this one from being counted.
                   Dim downloads As Func(Of Integer) = Function() Text.RegularExpressions.Regex.Matches(Global.ImageInClip.M_ログ.log1, " url=" & Text.RegularExpressions.Regex.Escape(urls(0)) & vbCrLf).Count
                   Dim before As Integer = downloads()
                   ' Reload must log exactly one more download of that URL.
                   App.再読込ToolStripMenuItem.PerformClick()
                   Assert.Equal(before + 1, downloads())

                   App.データをビューアーで開くToolStripMenuItem.PerformClick()
                   Assert.True(WaitFor(Function() Viewer_shows(urls(0))))
                   ' Deleting from the thumbnail menu acts like code 6: the entry is hidden and
                   ' the viewer moves to urls(1).
                   App.削除ToolStripMenuItem.PerformClick()
                   Assert.Equal(1, image_list(Entry_index(urls(0))).invisible)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(1))))
                   App.内蔵ビューアを閉じるToolStripMenuItem.PerformClick()
                   Assert.True(WaitFor(Function() Not Viewer().Visible))

                   menu_on(urls(1))
                   ' Run on urls(1), this also hides urls(2), since both pictures belong to post
                   ' 711. urls(0) was already hidden earlier.
                   App.同一レスの画像消去ToolStripMenuItem.PerformClick()
                   Assert.Equal(1, image_list(Entry_index(urls(2))).invisible)
                   Assert.False(Box(urls(2)).Visible)

                   ' Posts 713 and 714 carry three pictures in all, each from idOther. Registering
                   ' the poster through 714's thumbnail must hide every idOther entry, not only
                   ' the one clicked.
                   Send(Post_text(713, "idOther", Picture_url("click711_0.png").Replace("click711_0", "ngpost1") & vbLf & Picture_url("ngpost2.png")))
                   Send(Post_text(714, "idOther", Picture_url("ngpost3.png")))
                   menu_on(Picture_url("ngpost3.png"))
                   App.投稿者をNG登録ToolStripMenuItem.PerformClick()
                   Assert.Contains(NGID, Function(x) x.UserID = "idOther")
                   Assert.All(image_list.Where(Function(x) x.userID = "idOther"), Sub(x) Assert.Equal(1, x.invisible))
                   App.保存先を開くToolStripMenuItem.PerformClick()
                   ' Opening the save folder is expected to log its error line here.
                   Assert.Contains("【エラー】保存先を開くでエラーが発生しました。", Global.ImageInClip.M_ログ.log1)
               End Sub)
    End Sub

    <Fact>
    Public Sub viewer_wheel_text_overlay_idle_close_border_and_position()
        UI.Run(Sub()
                   Dim urls As String() = Three_pictures(721, "idV")
                   ' The status file is removed so that the window_location read at the end can
                   ' only come from the idle close below.
                   IO.File.Delete(IO.Path.Combine(Bin, "window3_status.txt"))
                   App.MouceClickedSelect(Box(urls(0)).Name, 2)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(0)) AndAlso form3_start_ok = 1))
                   ' Fixed bounds, checked again after the viewer is reopened.
                   Viewer().Bounds = New Rectangle(700, 40, 320, 240)

                   ' A negative delta moves to the next picture, and a positive delta moves back.
                   Viewer().change_image_by_wheel(-120)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(1))))
                   Viewer().change_image_by_wheel(120)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(0))))
                   ' last and first are the outermost visible entries that have a URL, counted
                   ' across everything earlier tests left in image_list.
                   Dim last As Integer = Array.FindLastIndex(image_list, Function(x) x.invisible = 0 AndAlso x.url <> "")
                   Dim first As Integer = Array.FindIndex(image_list, Function(x) x.invisible = 0 AndAlso x.url <> "")
                   App.MouceClickedSelect(Box(image_list(last).url).Name, 2)
                   ' With wheel_isLoop = 0, stepping past the last entry keeps it shown. With 1,
                   ' the step wraps round to the first entry. The flag is set back to 0
                   ' afterwards.
                   wheel_isLoop = 0
                   Viewer().change_image_by_wheel(-120)
                   Assert.True(WaitFor(Function() Viewer_shows(image_list(last).url)))
                   wheel_isLoop = 1
                   Viewer().change_image_by_wheel(-120)
                   Assert.True(WaitFor(Function() Viewer_shows(image_list(first).url)))
                   wheel_isLoop = 0

                   App.MouceClickedSelect(Box(urls(1)).Name, 2)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(1))))
                   Dim border As Label = App.LabelBorderTop
                   ' The top border label must sit on the thumbnail now shown, with the same
                   ' location and width.
                   Assert.True(WaitFor(Function() border.Visible AndAlso border.Location = Box(urls(1)).Location AndAlso border.Width = Box(urls(1)).Width))

                   Dim top As Integer = Viewer().LabelResTextShadow6.Top
                   ' A scroll of 120 moves the overlay down by 120. A scroll of -100000 must leave
                   ' it where it was, at top + 120.
                   Viewer().scroll_ResText_by_wheel(120)
                   Assert.Equal(top + 120, Viewer().LabelResTextShadow6.Top)
                   Viewer().scroll_ResText_by_wheel(-100000)
                   Assert.Equal(top + 120, Viewer().LabelResTextShadow6.Top)

                   ' set_tooltip is called once with the highlight off, then the highlight is
                   ' switched back on.
                   ResTextHighLight_ON = 0
                   Viewer().set_tooltip()
                   ResTextHighLight_ON = 1
                   ' The viewer's menu item turns the overlay off and empties its text. The same
                   ' item on Form1 turns it on again and applies form3_ResText_font, here 20 pt,
                   ' to both the text label and the highlight label.
                   Viewer().重なるレスを表示非表示ToolStripMenuItem.PerformClick()
                   Assert.Equal(0, form3_ResText_ON)
                   Assert.Equal("", Viewer().LabelResTextShadow.Text)
                   form3_ResText_font = "ＭＳ ゴシック, 20pt, style=Bold"
                   App.重なるレスを表示非表示ToolStripMenuItem.PerformClick()
                   Assert.Equal(1, form3_ResText_ON)
                   Assert.Contains("本文721", Viewer().LabelResTextShadow.Text)
                   Assert.Equal(20, Viewer().LabelResText.Font.Size)
                   Assert.Equal(Viewer().LabelResTextHighLight.Font, Viewer().LabelResText.Font)
                   ' The font string is set back. With form3LeftClicked_do = 3, a left click on
                   ' the text label turns the overlay off. OnMouseClick is protected, so it is
                   ' invoked by reflection.
                   form3_ResText_font = "ＭＳ ゴシック, 10, style=Bold"
                   form3LeftClicked_do = 3
                   GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Viewer().LabelResText, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                   Assert.Equal(0, form3_ResText_ON)
                   form3LeftClicked_do = 0
                   App.重なるレスを表示非表示ToolStripMenuItem.PerformClick()
                   Dim shown_tag As Object = Viewer().Tag
                   ' The Tag now points at a URL the test never posted. Copying the post text and
                   ' replying must not throw, and replying rewrites the Tag's middle field from 0
                   ' to -1. The real Tag is restored afterwards.
                   Viewer().Tag = "image0_|-0_|-" & Picture_url("gone.png")
                   Viewer().レス内容をコピーToolStripMenuItem.PerformClick()
                   Viewer().これにレスToolStripMenuItem.PerformClick()
                   Assert.Equal("image0_|--1_|-" & Picture_url("gone.png"), Viewer().Tag)
                   Viewer().Tag = shown_tag

                   Viewer().保存ToolStripMenuItem.PerformClick()
                   Assert.True(IO.File.Exists(IO.Path.Combine(SaveFolder_path, IO.Path.GetFileName(urls(1)))))
                   Viewer().画像のURLToolStripMenuItem.PerformClick()
                   Assert.Equal(urls(1), Clipboard.GetText())
                   Viewer().タイトルバーの表示非表示ToolStripMenuItem.PerformClick()
                   Assert.Equal(FormBorderStyle.None, Viewer().FormBorderStyle)
                   Viewer().タイトルバーの表示非表示ToolStripMenuItem.PerformClick()
                   Assert.Equal(FormBorderStyle.Sizable, Viewer().FormBorderStyle)
                   ' Erase in the viewer hides urls(1), and the viewer moves on to urls(2).
                   Viewer().消去ToolStripMenuItem.PerformClick()
                   Assert.Equal(1, image_list(Entry_index(urls(1))).invisible)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(2))))

                   Viewer().Bounds = New Rectangle(700, 40, 320, 240)
                   ' The idle limit is two seconds and the last activity is stamped five seconds
                   ' ago. Since 5 > 2, the viewer closes itself, logs the close and writes its
                   ' bounds to the status file. The limit is cleared straight away so the reopened
                   ' viewer stays open.
                   form3CloseSec = 2
                   form3CloseSec_utime = Global.ImageInClip.M_ライブラリ.time2unix(Now) - 5
                   Assert.True(WaitFor(Function() Not Viewer().Visible))
                   form3CloseSec = 0
                   Assert.Contains("アイドル秒数指定により内蔵ビューアを閉じました", Global.ImageInClip.M_ログ.log1)
                   Assert.Equal("window_location = 700,40,320,240", IO.File.ReadAllText(IO.Path.Combine(Bin, "window3_status.txt")).Trim)

                   ' Reopening the viewer reads those saved bounds back.
                   App.MouceClickedSelect(Box(urls(2)).Name, 2)
                   Assert.True(WaitFor(Function() Viewer_shows(urls(2))))
                   Assert.Equal(New Rectangle(700, 40, 320, 240), Viewer().Bounds)
                   Viewer().Close()
               End Sub)
    End Sub

End Class
