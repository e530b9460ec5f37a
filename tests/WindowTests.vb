Imports ImageInClip.M_共通変数
Imports ImageInClip.M_汎用

''' <summary>
''' Menus, the log window, the settings window, settings kept over a restart, the TvtComment link
''' and the main window's mouse.
''' </summary>
<Collection("UI")>
Public Class WindowTests

    ''' <summary>
    ''' Calls a non-public instance method of Form1 on the shared App form through reflection, so
    ''' tests can drive event handlers directly. The args must fit the method's parameters, or
    ''' Invoke throws.
    ''' </summary>
    Private Shared Function Call_private(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(ImageInClip.Form1).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(App, args)
    End Function

    ''' <summary>
    ''' Status and log files are read as Shift_JIS, so Japanese text in them compares equal to the
    ''' strings in the asserts.
    ''' </summary>
    Private Shared Function Status(ByVal file As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Bin, file), Text.Encoding.GetEncoding("shift_jis"))
    End Function

    ''' <summary>
    ''' Clicks a tray menu item the way a user does: the menu opens (its checks follow the
    ''' settings), the item is clicked.
    ''' </summary>
    Private Shared Sub Tray_click(ByVal item As ToolStripMenuItem)
        App.ContextMenuStrip1.Show(New Point(10, 10))
        item.PerformClick()
        ' Closing the menu afterwards leaves no menu open on the shared window for the next test.
        App.ContextMenuStrip1.Close()
    End Sub

    ''' <summary>
    ''' Edits three settings as text in the settings window, saves, and checks the effect on a shown
    ''' label and on window_status.txt. It then saves the old values back, so later tests keep the
    ''' defaults.
    ''' </summary>
    <Fact>
    Public Sub the_settings_window_saves_and_applies_the_settings()
        UI.Run(Sub()
                   ' One post with one picture gives a label whose text and colour show the new
                   ' settings.
                   Send(Post_text(801, "idSet", Picture_url("set1.png")))
                   ' The entry's index in image_list is also the number in its label's name,
                   ' "image" & i.
                   Dim i As Integer = Entry_index(Picture_url("set1.png"))
                   App.設定ToolStripMenuItem.PerformClick()
                   Dim settings As ImageInClip.Form4 = Global.ImageInClip.My.MyProject.Forms.Form4
                   Assert.True(WaitFor(Function() settings.Visible))
                   Assert.Contains("label_show_ResNumber=2" & vbCrLf, settings.TextBoxSettings.Text)
                   Assert.Contains("image_count_limit=30" & vbCrLf, settings.TextBoxSettings.Text)
                   settings.TextBoxSettings.Text = settings.TextBoxSettings.Text.Replace("label_show_ResNumber=2", "label_show_ResNumber=1").Replace("color_font=white", "color_font=yellow").Replace("image_count_limit=30", "image_count_limit=12")
                   settings.ButtonSave.PerformClick()
                   ' With label_show_ResNumber changed from 2 to 1, the label for response 801
                   ' reads just 【801】.
                   Assert.Equal("【801】", Label_of(i).Text)
                   Assert.True(WaitFor(Function() Label_of(i).ForeColor = Color.Yellow))
                   ' The running limit stays at 30, and the saved 12 waits in
                   ' image_count_limit_update.
                   Assert.Equal(30, image_count_limit)
                   Assert.Equal(12, image_count_limit_update)
                   ' Once the write flag is back at 0, window_status.txt can be read and holds the
                   ' pending limit of 12.
                   Assert.True(WaitFor(Function() F_window_location_write_ON = 0))
                   Assert.Contains("image_count_limit=12" & vbCrLf, Status("window_status.txt"))
                   settings.TextBoxSettings.Text = settings.TextBoxSettings.Text.Replace("label_show_ResNumber=1", "label_show_ResNumber=2").Replace("color_font=yellow", "color_font=white").Replace("image_count_limit=12", "image_count_limit=30")
                   settings.ButtonSave.PerformClick()
                   ' Saving 30 back, equal to the running limit, leaves no pending value.
                   Assert.Equal(0, image_count_limit_update)
                   settings.Close()
               End Sub)
    End Sub

    ''' <summary>
    ''' Covers building the ini from the default, how ini lines are parsed, the window position and
    ''' settings saved over a quit, and the restored window after a fresh Show.
    ''' </summary>
    <Fact>
    Public Sub settings_and_position_are_kept_over_a_restart_and_the_ini_is_read()
        UI.Run(Sub()
                   IO.File.Delete(IO.Path.Combine(Bin, "ImageInClip.ini"))
                   App.read_ini()
                   ' With no ImageInClip.ini, read_ini creates it as an exact copy of
                   ' ImageInClip_default.ini.
                   Assert.Equal(IO.File.ReadAllText(IO.Path.Combine(Bin, "ImageInClip_default.ini")), IO.File.ReadAllText(IO.Path.Combine(Bin, "ImageInClip.ini")))
                   ' Each line tests one parsing rule: the text after ";" is dropped,
                   ' Browser4movie splits sites from program at the tab, and an empty ffmpeg path
                   ' falls back to ffmpeg.exe.
                   IO.File.WriteAllLines(IO.Path.Combine(Bin, "ImageInClip.ini"), {"NG_urls_limit=5 ; comment", "Browser4movie=a.example|b.example" & vbTab & "/bin/true", "YouTubeThumbnailJPG=hqdefault.jpg", "BB_thumbnail_width=320", "BB_thumbnail_ffmpeg_path=", "movie_ON=1", "debug_mode=0"})
                   App.read_ini()
                   Assert.Equal(5, NG_urls_limit)
                   Assert.Equal("a.example|b.example", Browser4movie.Last.sites)
                   Assert.Equal("/bin/true", Browser4movie.Last.exePath)
                   Assert.Equal("hqdefault.jpg", YouTubeThumbnailJPG)
                   Assert.Equal(320, BB_thumbnail_width)
                   Assert.Equal(Global.ImageInClip.M_ライブラリ.path_s2z("ffmpeg.exe"), BB_thumbnail_ffmpeg_path)
                   Assert.Equal(1, movie_ON)
                   IO.File.WriteAllLines(IO.Path.Combine(Bin, "ImageInClip.ini"), {"YouTubeThumbnailJPG=hq.png"})
                   App.read_ini()
                   ' The value hq.png is not taken, so the hqdefault.jpg read earlier stays.
                   Assert.Equal("hqdefault.jpg", YouTubeThumbnailJPG)
                   ' These globals are shared by every test in the one program, so this test's
                   ' values must not carry over.
                   NG_urls_limit = 1000 : Browser4movie = Nothing : YouTubeThumbnailJPG = "sddefault.jpg" : BB_thumbnail_width = 640 : movie_ON = 0

                   ' No window of that title: the position saved before is carried over.
                   IO.File.WriteAllText(IO.Path.Combine(Bin, "window_status.txt"), "window_location = 11,12,313,314" & vbCrLf)
                   App.Text = "other"
                   App.F_window_location_write()
                   App.Text = "ImageInClip"
                   ' The carried-over location stays the first line, and the settings follow it,
                   ' starting with show_titlebar=1.
                   Assert.StartsWith("window_location = 11,12,313,314" & vbCrLf & "show_titlebar=1", Status("window_status.txt"))

                   App.Bounds = New Rectangle(60, 70, 520, 400)
                   Pump(500)
                   ' The bounds are read back after pumping, because the window system may adjust
                   ' the rectangle that was asked for.
                   Dim saved As Rectangle = App.Bounds
                   ' Values other than the defaults, so the restart can show they came back from
                   ' the file.
                   wheel_isLoop = 1
                   margin_top = 10
                   ' A reference to the old form is kept: once it is disposed, My.Forms.Form1
                   ' (App) gives a new instance.
                   Dim closed As ImageInClip.Form1 = App
                   closed.quit.PerformClick()
                   Assert.True(closed.IsDisposed)
                   Assert.Contains("window_location = " & saved.Left & "," & saved.Top & "," & saved.Width & "," & saved.Height & vbCrLf, Status("window_status.txt"))
                   Assert.Contains("wheel_isLoop=1" & vbCrLf & "form3TooltipContents", Status("window_status.txt"))
                   Assert.Contains("HTTPサーバーを起動しました", Status("ImageInClip.log"))

                   ' Clearing them first proves that the new form reads 1 and 10 back from
                   ' window_status.txt.
                   wheel_isLoop = 0
                   margin_top = 8
                   force_close = 0
                   App.Show()
                   Assert.True(WaitFor(Function() App.Visible AndAlso App.Bounds = saved))
                   Assert.Equal(1, wheel_isLoop)
                   Assert.Equal(10, margin_top)
                   wheel_isLoop = 0
                   margin_top = 8
                   ' The HTTP server still answers after the restart.
                   Assert.Equal("OK", Http_get("http://127.0.0.1:40034/WI_ImageURL.html").Trim)
               End Sub)
    End Sub

    ''' <summary>
    ''' Opens the log window and checks that it shows new log lines, copies them, and saves its
    ''' bounds to window2_status.txt. It reopens at those bounds.
    ''' </summary>
    <Fact>
    Public Sub the_log_window_follows_the_log_copies_it_and_keeps_its_place()
        UI.Run(Sub()
                   App.ログToolStripMenuItem.PerformClick()
                   Dim log_window As ImageInClip.Form2 = Global.ImageInClip.My.MyProject.Forms.Form2
                   Assert.True(WaitFor(Function() log_window.Visible))
                   Global.ImageInClip.M_ログ.log1write("ログの行")
                   Assert.True(WaitFor(Function() log_window.TextBoxLog.Text.Contains("ログの行")))
                   log_window.ButtonCopy2Clip.PerformClick()
                   ' The clipboard works here because the shared UI thread is STA.
                   Assert.Contains("ログの行", Clipboard.GetText())
                   log_window.Bounds = New Rectangle(100, 500, 400, 200)
                   Pump(300)
                   Dim saved As Rectangle = log_window.Bounds
                   log_window.Close()
                   ' window2_status.txt holds only the location line, in the same format as the
                   ' main window's.
                   Assert.Equal("window_location = " & saved.Left & "," & saved.Top & "," & saved.Width & "," & saved.Height, Status("window2_status.txt").Trim)
                   App.ログToolStripMenuItem.PerformClick()
                   ' The closed Form2 is disposed, so My.Forms gives a new instance, which must
                   ' load the saved bounds.
                   log_window = Global.ImageInClip.My.MyProject.Forms.Form2
                   Assert.True(WaitFor(Function() log_window.Visible AndAlso log_window.Bounds = saved))
                   log_window.Close()
               End Sub)
    End Sub

    ''' <summary>
    ''' Toggles title bars, always-on-top, hiding by TvtComment and the image and NG lists through
    ''' the tray and window menus. Each toggle is switched back, so the shared program ends as it
    ''' started.
    ''' </summary>
    <Fact>
    Public Sub tray_and_window_menus()
        UI.Run(Sub()
                   ' The first click turns the title bar off (show_titlebar 1 to 0, no border),
                   ' and the second restores it.
                   Tray_click(App.ShowTitleBar)
                   Assert.Equal(0, show_titlebar)
                   Assert.Equal(FormBorderStyle.None, App.FormBorderStyle)
                   Tray_click(App.ShowTitleBar)
                   Assert.Equal(1, show_titlebar)
                   Assert.Equal(FormBorderStyle.Sizable, App.FormBorderStyle)
                   Tray_click(App.ShowTitleBar_Form3)
                   ' The viewer Form3 gets its border changed by the tray item even though it was
                   ' not opened by a picture.
                   Dim viewer As ImageInClip.Form3 = Global.ImageInClip.My.MyProject.Forms.Form3
                   Assert.Equal(FormBorderStyle.None, viewer.FormBorderStyle)
                   Tray_click(App.ShowTitleBar_Form3)
                   Assert.Equal(FormBorderStyle.Sizable, viewer.FormBorderStyle)
                   viewer.Close()

                   ' Turning always-on-top off clears it for both the main window and the viewer
                   ' (From3_IsTopMost).
                   Tray_click(App.常に最前面に表示ToolStripMenuItem)
                   Assert.Equal(0, always_mostTop)
                   Assert.False(App.TopMost)
                   Assert.Equal(0, From3_IsTopMost)
                   ' The right-button release, sent straight to the handler, opens the window
                   ' menu. Its AllwaysTop2 check mirrors the setting, which is now off.
                   Call_private("Form1_MouseUp", App, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                   Assert.False(App.AllwaysTop2.Checked)
                   App.AllwaysTop2.PerformClick()
                   App.ContextMenuStrip3.Close()
                   Assert.Equal(1, always_mostTop)
                   Assert.True(App.TopMost)

                   ' Starts at 1, so two clicks give 0 and then 1 again.
                   Tray_click(App.HiddenByTvtComment)
                   Assert.Equal(0, hidden_by_TvtComment)
                   Tray_click(App.HiddenByTvtComment)
                   Assert.Equal(1, hidden_by_TvtComment)

                   ' Two picture URLs in one post body, one per line, give two entries.
                   Send(Post_text(811, "idMenu8", Picture_url("m8a.png") & vbLf & Picture_url("m8b.png")))
                   Tray_click(App.全画像消去ToolStripMenuItem)
                   ' Clearing all hides every entry that has a URL and adds the URLs to the NG
                   ' list.
                   Assert.All(image_list.Where(Function(x) x.url <> ""), Sub(x) Assert.Equal(1, x.invisible))
                   Assert.True(NG_urls_indexof(Picture_url("m8a.png")) >= 0)
                   ' Restoring undoes both: the entry is shown again and its URL leaves the NG
                   ' list.
                   Tray_click(App.直前に消去した画像の復元ToolStripMenuItem)
                   Assert.Equal(0, image_list(Entry_index(Picture_url("m8a.png"))).invisible)
                   Assert.Equal(-1, NG_urls_indexof(Picture_url("m8a.png")))
                   Assert.True(WaitFor(Function() Box(Picture_url("m8b.png")).Visible))
                   ' An entry is added first, so the clear has something to remove; the cleared
                   ' list is Nothing, not empty.
                   NG_urls_add(Picture_url("m8c.png"), 0)
                   Tray_click(App.消去した画像URLリストをクリアToolStripMenuItem)
                   Assert.Null(NG_urls)
                   App.add_NGID("idGone", Global.ImageInClip.M_ライブラリ.time2unix(Now))
                   Tray_click(App.NGユーザーリストをクリアToolStripMenuItem)
                   Assert.Null(NGID)
                   Tray_click(App.標準画像保存先フォルダを開くToolStripMenuItem)
                   ' Opening the save folder fails here, and the error line in the log names
                   ' SaveFolder_path.
                   Assert.Contains("【エラー】保存先を開くでエラーが発生しました。" & SaveFolder_path, Global.ImageInClip.M_ログ.log1)
               End Sub)
    End Sub

    ''' <summary>
    ''' While the tvtcomment process is gone, the main window and viewer hide; when it starts again,
    ''' the window comes back, restored to Normal.
    ''' </summary>
    <Fact>
    Public Sub the_window_hides_without_TvtComment_and_comes_back_with_it()
        UI.Run(Sub()
                   ' puStrs is set to the separator used in thumbnail names before a name is
                   ' handed to MouceClickedSelect.
                   puStrs = {"_|-"}
                   Send(Post_text(821, "idHide", Picture_url("hide.png")))
                   App.MouceClickedSelect(Box(Picture_url("hide.png")).Name, 2)
                   Dim viewer As ImageInClip.Form3 = Global.ImageInClip.My.MyProject.Forms.Form3
                   Assert.True(WaitFor(Function() viewer.Visible))
                   Stop_tvtcomment()
                   ' Hiding is waited for up to 12 s after the process is killed.
                   Assert.True(WaitFor(Function() Not App.Visible, 12000))
                   Assert.True(viewer.IsDisposed OrElse Not viewer.Visible)
                   Start_tvtcomment()
                   Assert.True(WaitFor(Function() App.Visible AndAlso App.WindowState = FormWindowState.Normal, 8000))

                   hidden_by_TvtComment = 0
                   App.Visible = False
                   ' With hiding by TvtComment off, a double-click on the tray icon, sent straight
                   ' to its handler, shows the hidden window at once.
                   Call_private("NotifyIcon1_MouseDoubleClick", App, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
                   Assert.True(App.Visible)
                   hidden_by_TvtComment = 1
               End Sub)
    End Sub

    ''' <summary>
    ''' Covers the wheel stepping the viewer, columns reflowing on resize, dragging to scroll the
    ''' thumbnails, and dragging to move the window.
    ''' </summary>
    <Fact>
    Public Sub wheel_drag_and_resize_on_the_main_window()
        UI.Run(Sub()
                   puStrs = {"_|-"}
                   Pump(1100)
                   ' Twelve pictures, mouse1 to mouse12, arrive in this order in one post.
                   Send(Post_text(831, "idMouse", String.Join(vbLf, Enumerable.Range(1, 12).Select(Function(n) Picture_url("mouse" & n & ".png")))))
                   Dim first As String = Picture_url("mouse1.png")
                   App.MouceClickedSelect(Box(first).Name, 2)
                   Dim viewer As ImageInClip.Form3 = Global.ImageInClip.My.MyProject.Forms.Form3
                   ' The viewer's Tag ends with the URL of the picture it shows.
                   Assert.True(WaitFor(Function() viewer.Visible AndAlso viewer.Tag.ToString.EndsWith(first)))
                   ' wheel_last_longtime is cleared before the wheel event. One notch down (delta
                   ' -120) steps the viewer from mouse1 to mouse2.
                   wheel_last_longtime = 0
                   Call_private("MouseWheelMoved", App, New MouseEventArgs(MouseButtons.None, 0, 5, 5, -120))
                   Assert.True(WaitFor(Function() viewer.Tag.ToString.EndsWith(Picture_url("mouse2.png"))))
                   viewer.Close()

                   App.Size = New Size(640, 300)
                   ' The column count follows the client width: (width + 8 - margin_left) \
                   ' imagebox_width. At 640 wide there are more than two columns, so the third
                   ' picture sits in the first row.
                   Assert.True(WaitFor(Function() column_count = (App.ClientSize.Width + 8 - margin_left) \ imagebox_width AndAlso column_count > 2))
                   Assert.True(WaitFor(Function() Box(Picture_url("mouse3.png")).Top = margin_top))
                   App.Size = New Size(300, 150)
                   ' At 300 wide there are two columns, so mouse3 wraps to the second row, one
                   ' imagebox_height lower.
                   Assert.True(WaitFor(Function() column_count = 2 AndAlso Box(Picture_url("mouse3.png")).Top = margin_top + imagebox_height))

                   Dim field As Reflection.FieldInfo = GetType(ImageInClip.Form1).GetField("mousePoint", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                   ' mousePoint is the form's stored pointer position; drags are sent relative to
                   ' its Y.
                   Dim y As Integer = CType(field.GetValue(App), Point).Y
                   Dim drag As Action(Of Integer, Integer) = Sub(x, to_y) Call_private("Form1_MouseMove", App, New MouseEventArgs(MouseButtons.Left, 0, x, to_y, 0))
                   Dim top As Integer = Box(first).Top
                   ' A move to the stored Y gives a zero step that sets the start. A 20 px step up
                   ' scrolls the thumbnails up by 20.
                   drag(5, y)
                   drag(5, y - 20)
                   Assert.Equal(top - 20, Box(first).Top)
                   ' A jump of 1000 px leaves the thumbnails where they were, yet the next 20 px
                   ' step down brings them back to their first top.
                   drag(5, y + 1000)
                   Assert.Equal(top - 20, Box(first).Top)
                   drag(5, y + 1020)
                   Assert.Equal(top, Box(first).Top)

                   ' With wheel scrolling off and window drag on, the same left-button move shifts
                   ' the window: 30 px right of the grab point moves Left by 30.
                   wheel_do = 0
                   form1_drag_on = 1
                   Dim left As Integer = App.Left
                   Dim grab As Point = CType(field.GetValue(App), Point)
                   drag(grab.X + 30, grab.Y)
                   Assert.True(WaitFor(Function() App.Left = left + 30))
                   ' Back to the values the other tests run with.
                   wheel_do = 1
                   form1_drag_on = 0
               End Sub)
    End Sub

End Class
