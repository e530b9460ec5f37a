' Holds the Form1 handlers for the image grid: the NG user list, the selection border around the
' picture box shown in the Form3 viewer, wheel and drag scrolling, and the right-click menu
' actions. Each context-menu action reads ContextMenuStrip2.Tag, whose text has the same shape as
' the picture box Name written in make_dummy_image. For example, "image3_|-7_|-url" splits on
' "_|-" into the picture box label, the image_list index 7 and the URL. Hiding works by setting
' image_list(i).invisible to 1 and then calling show_PictureBoxs to rebuild the grid. The picture
' box index stored in image_list must agree with the index in each picture box Name, or the border
' and reload code log an error.
Imports System.Threading
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a user to NGID by filling the first slot whose UserID is empty, or else by growing the
    ''' array by one. When NGID is Nothing it creates a one-element array at index 0. A warning and
    ''' a log entry appear only when a slot was actually written.
    ''' </summary>
    Public Sub add_NGID(UserID As String, utime As Integer)
        Dim save_id As Integer = -1
        Dim saved As Integer = 0
        If Not NGID Is Nothing Then
            If Array.IndexOf(NGID, UserID) < 0 Then
                For idx = 0 To NGID.Length - 1
                    If NGID(idx).UserID.Length = 0 Then
                        NGID(idx).UserID = UserID
                        NGID(idx).utime = utime
                        saved = 1
                        Exit For
                    End If
                Next
                ' Reaching this point with saved still 0 means no empty slot was found, so the new
                ' entry goes at index Length, one past the end.
                If saved = 0 Then
                    save_id = NGID.Length
                End If
            Else
                log1write(UserID & "は既にNG登録済みです")
            End If
        Else
            save_id = 0
        End If
        If save_id >= 0 Then
            ' Preserve keeps the existing entries: ReDim to save_id gives Length save_id + 1, so
            ' the new element is the last one.
            ReDim Preserve NGID(save_id)
            NGID(save_id).UserID = UserID
            NGID(save_id).utime = utime
            saved = 1
        End If

        If saved = 1 Then
            Dim msg As String = "投稿者 " & UserID & " をNGに登録しました"
            log1write(msg)
            show_warning(msg, 0)
        End If
    End Sub

    ''' <summary>
    ''' Sets invisible to 1 on every image_list entry whose userID Array.IndexOf finds in NGID. It
    ''' never sets invisible back to 0, so the caller must redraw with show_PictureBoxs afterwards.
    ''' </summary>
    Public Sub NGID2invisible()
        If Not image_list Is Nothing Then
            For idx As Integer = 0 To image_list.Length - 1
                If Array.IndexOf(NGID, image_list(idx).userID) >= 0 Then
                    image_list(idx).invisible = 1
                End If
            Next
        End If
    End Sub

    Private Sub 投稿者をNG登録ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 投稿者をNG登録ToolStripMenuItem.Click
        ' The tag's second field is the image_list index, not the picture box index, so it indexes
        ' image_list directly.
        Dim X = Split(ContextMenuStrip2.Tag.ToString, "_|-")
        If X.Length >= 3 Then
            If IsNumeric(X(1)) Then
                Dim UserID As String = image_list(Val(X(1))).userID
                ' The user is first recorded with the current Unix time, then their images are
                ' hidden, then the grid is rebuilt; this order is required because
                ' show_PictureBoxs reads the invisible flags.
                add_NGID(UserID, M_ライブラリ.time2unix(Now))
                NGID2invisible()
                show_PictureBoxs()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the WebRemocon server on its own thread so that Web_Start does not block the UI
    ''' thread.
    ''' </summary>
    Private Sub StartHttpServer()
        _worker = New WebRemocon(S_wwwroot, S_wwwport)
        _webThread = New Thread(AddressOf _worker.Web_Start)
        _webThread.Start()
    End Sub
    ''' <summary>
    ''' Fills every picture box with test data. When delete is 0, each box gets a pink bitmap with
    ''' its 1-based number; otherwise each image is cleared and the entry is hidden.
    ''' </summary>
    Public Sub make_dummy_image(delete As Integer)
        Dim nowunix As Integer = M_ライブラリ.time2unix(Now)
        ' ReDim without Preserve discards all previous entries, so image_list ends up exactly one
        ' entry per picture box.
        ReDim image_list(_PictureBox.Length() - 1)
        Modify_ImageBoxs()
        For i As Integer = 0 To _PictureBox.Length() - 1
            If delete = 0 Then
                Dim newBitmap As New System.Drawing.Bitmap(image_width, image_height)

                'ImageオブジェクトのGraphicsオブジェクトを作成
                Dim g As Graphics = Graphics.FromImage(newBitmap)
                '四角を描く
                g.FillRectangle(Brushes.DeepPink, g.VisibleClipBounds)
                'Bitmapに文字列を書く
                Dim f As New Font("MS Gothic", 16)
                g.DrawString((i + 1).ToString, f, Brushes.White, 0, 0)
                'リソースを解放する
                f.Dispose()
                g.Dispose()

                'Pictureboxに表示する
                Dim img As Image
                '変換前のイメージの解放
                img = _PictureBox(i).Image
                ' The new bitmap is assigned before the old image is disposed, so the box never
                ' holds a disposed image.
                _PictureBox(i).Image = newBitmap
                If Not img Is Nothing Then
                    img.Dispose()
                End If

                image_list(i).invisible = 0
            Else
                set_PictureBox_image(i, Nothing)
                image_list(i).invisible = 1
            End If

            Dim dummy_url As String = "http://127.0.0.1:" & S_wwwport.ToString() & "/dummy" & i.ToString() & ".jpg"
            ' Writes the Name in the same "image{box}_|-{list index}_|-{url}" form that the
            ' context-menu handlers and draw_rectangle split; in this case both indexes are i.
            _PictureBox(i).Name = "image" & i.ToString() & "_|-" & i.ToString() & "_|-" & dummy_url
            image_list(i).url = dummy_url
            image_list(i).movie_url = ""
            image_list(i).PictureBoxIndex = i
            ' Entries 0–2 and 6–8 share ResNumber 123 but have different userIDs, and entries 3–8
            ' all share user456. Every entry from index 9 up gets the same "user"+time ID.
            Select Case i
                Case 0 To 2
                    image_list(i).ResNumber = 123
                    image_list(i).utime = nowunix
                    image_list(i).userID = "user123"
                Case 3 To 5
                    image_list(i).ResNumber = 456
                    image_list(i).utime = nowunix - 100
                    image_list(i).userID = "user456"
                Case 6 To 8
                    image_list(i).ResNumber = 123
                    image_list(i).utime = nowunix - 200
                    image_list(i).userID = "user456"
                Case Else
                    image_list(i).ResNumber = i + 1
                    image_list(i).utime = nowunix - i
                    image_list(i).userID = "user" & nowunix.ToString
            End Select
            image_list(i).ResText = "【" & (i + 1).ToString & "】　　　user" & (i + 1).ToString & vbCrLf & "レス内容" & (i + 1).ToString
            image_list(i).thread_title = "スレッドタイトル" & (i + 1).ToString
            image_list(i).viewtime = nowunix - i
            image_list(i).viewtime4sort = nowunix - i

        Next

        show_PictureBoxs()
    End Sub

    Private Sub debug_image_list()

        If Not image_list Is Nothing Then
            For idx As Integer = 0 To image_list.Length() - 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws the selection border as four thin labels laid over the edges of the picture box. It
    ''' only draws when view1 is 1, the border width is positive, the entry is visible and its box
    ''' is visible; in every other case it hides all four labels.
    ''' </summary>
    Public Sub draw_rectangle(image_list_index As Integer, view1 As Integer)
        log1write("■枠線：image_list index=" & image_list_index)
        Dim view As Integer = 0
        If view1 = 1 And viewer_select_border_width > 0 Then
            If image_list(image_list_index).invisible = 0 Then
                Dim PictureBoxIndex As Integer = image_list(image_list_index).PictureBoxIndex
                If debug_mode > 0 Then log1write("■枠線：draw_rectangle() PictureBox index=" & PictureBoxIndex)
                ' A negative PictureBoxIndex is rebuilt by matching each picture box's URL field
                ' against image_list urls. The matching box's Name is rewritten with the list
                ' index it now maps to.
                If PictureBoxIndex < 0 Then
                    'image_listからのpictureboxインデックスが判別できないバグがあるので再生成(Index=-1などになっているため)
                    Dim i = 0
                    If Not _PictureBox Is Nothing Then
                        For pb_Index As Integer = 0 To _PictureBox.Length() - 1
                            Dim X = Split(_PictureBox(pb_Index).Name, "_|-")
                            If X.Length >= 3 Then
                                If X(2).Trim.Length() > 0 Then
                                    For il_Index As Integer = 0 To image_list.Length() - 1
                                        'IDのURLを比較して更新
                                        If image_list(il_Index).url.Trim() = X(2) Then
                                            image_list(il_Index).PictureBoxIndex = pb_Index
                                            _PictureBox(pb_Index).Name = X(0) & "_|-" & il_Index.ToString & "_|-" & X(2)
                                            i += 1
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                    PictureBoxIndex = image_list(image_list_index).PictureBoxIndex
                End If
                If PictureBoxIndex >= 0 Then
                    If _PictureBox(PictureBoxIndex).Visible Then
                        If debug_mode > 0 Then log1write("■枠線描画")
                        Dim x As Integer = _PictureBox(PictureBoxIndex).Left()
                        Dim y As Integer = _PictureBox(PictureBoxIndex).Top()
                        Dim w As Integer = _PictureBox(PictureBoxIndex).Width()
                        Dim h As Integer = _PictureBox(PictureBoxIndex).Height()

                        LabelBorderTop.Left = x : LabelBorderTop.Top = y : LabelBorderTop.Width = w : LabelBorderTop.Height = viewer_select_border_width
                        LabelBorderLeft.Left = x : LabelBorderLeft.Top = y : LabelBorderLeft.Width = viewer_select_border_width : LabelBorderLeft.Height = h
                        ' The right and bottom labels are inset by the border width so the frame
                        ' stays inside the box. For example, x=10, w=100 and width 3 give
                        ' Left=107, covering columns 107–109.
                        LabelBorderRight.Left = x + w - viewer_select_border_width : LabelBorderRight.Top = y : LabelBorderRight.Width = viewer_select_border_width : LabelBorderRight.Height = h
                        LabelBorderBottom.Left = x : LabelBorderBottom.Top = y + h - viewer_select_border_width : LabelBorderBottom.Width = w : LabelBorderBottom.Height = viewer_select_border_width

                        LabelBorderTop.BackColor = color_border
                        LabelBorderLeft.BackColor = color_border
                        LabelBorderRight.BackColor = color_border
                        LabelBorderBottom.BackColor = color_border

                        LabelBorderTop.Visible = True
                        LabelBorderLeft.Visible = True
                        LabelBorderRight.Visible = True
                        LabelBorderBottom.Visible = True

                        ' BringToFront keeps the border above the picture box, which would
                        ' otherwise hide it.
                        LabelBorderTop.BringToFront()
                        LabelBorderLeft.BringToFront()
                        LabelBorderRight.BringToFront()
                        LabelBorderBottom.BringToFront()

                        view = 1
                    Else
                        log1write("【エラー】枠線：Me._PictureBox(" & PictureBoxIndex & ").Visible=Falseになっています")
                    End If
                Else
                    log1write("【エラー】枠線：該当するPictureBoxが判別出来ませんでした")
                End If
            End If
        End If
        If view = 0 Then
            '枠線を見えなくする
            LabelBorderTop.Visible = False
            LabelBorderLeft.Visible = False
            LabelBorderRight.Visible = False
            LabelBorderBottom.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Asks Form3 which image_list entry it is showing and redraws the border only when something
    ''' changed. That means the index differs from draw_rectangle_idx_last, a valid index has a
    ''' hidden border, or force is 1.
    ''' </summary>
    Private Sub draw_rectangle_check(force As Integer)
        If form3_start_ok = 1 Then
            Dim image_list_idx As Integer = -1

            If Form3 IsNot Nothing And Form3.IsDisposed = False Then
                If Form3.WindowState <> FormWindowState.Minimized Then
                    If Form3.Tag IsNot Nothing Then
                        ' A minimized viewer or one with no Tag leaves the index at -1, which
                        ' removes the border.
                        image_list_idx = Form3.search_Form3_image_list_index_and_Refresh_tag
                    End If
                End If
            End If
            If image_list_idx <> draw_rectangle_idx_last Or (image_list_idx >= 0 And (LabelBorderTop.Visible = False)) Or force = 1 Then
                If debug_mode > 0 Then log1write("■枠線：draw_rectangle_check() image_list index=" & image_list_idx)
                If image_list_idx < 0 Then
                    'Form3～を非表示か最小化にするとLabelBorderだけ残っていたのを消す
                    draw_rectangle(-1, 0)
                Else
                    draw_rectangle(image_list_idx, 1)
                End If
            End If
            ' Stored on every call, even when nothing was redrawn, so the next call compares
            ' against the current state.
            draw_rectangle_idx_last = image_list_idx

        End If
    End Sub

    ''' <summary>
    ''' Limits how fast the wheel changes the viewer image. A pause of more than 200 ms resets the
    ''' counter to 1, so the first notch of a new burst fires at once. After each firing the counter
    ''' is set to wheel_ignore_times. With a value of 3, notches 1, 4, 7 of a burst change the
    ''' image.
    ''' </summary>
    Private Sub MouseWheelMoved(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If wheel_do = 1 Then
            Dim jikan As DateTime = Now()
            ' Joins Unix seconds with zero-padded milliseconds, giving seconds*1000+ms; for
            ' example, second 1000 and 45 ms give 1000045. Differences are then in milliseconds.
            Dim now_longtime As Long = Long.Parse(time2unix(jikan).ToString & jikan.Millisecond.ToString("D3"))
            If (now_longtime - wheel_last_longtime) > 200 Then
                wheel_ignore_counter = 1
            End If
            wheel_last_longtime = now_longtime
            wheel_ignore_counter -= 1
            If wheel_ignore_counter <= 0 Then
                wheel_ignore_counter = wheel_ignore_times
                If form3_start_ok = 1 Then
                    If C_Win32_MouseKey.GetAsyncKeyState(Keys.ControlKey) = 0 Then
                        If Form3 IsNot Nothing And Form3.IsDisposed = False Then
                            Form3.change_image_by_wheel(e.Delta)
                        End If
                    End If
                End If

            End If

            If form3_start_ok = 1 Then
                ' With Ctrl held, the wheel scrolls the response text on every notch, with no
                ' throttling, instead of changing the image.
                If C_Win32_MouseKey.GetAsyncKeyState(Keys.ControlKey) <> 0 Then
                    Form3.scroll_ResText_by_wheel(e.Delta)
                End If
            End If
        End If
    End Sub

    Private Sub 再読込ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 再読込ToolStripMenuItem.Click
        If Not ContextMenuStrip2.Tag Is Nothing Then
            Dim X = Split(ContextMenuStrip2.Tag, "_|-")
            If X.Length >= 3 Then
                ' The URL is added to the mosaic white list before the reload, so the reloaded
                ' image is fetched after the URL is on that list.
                add_MosaicWhiteURL(X(2))

            End If
            Call Reload_Image(ContextMenuStrip2.Tag.ToString)
        Else
            log1write("【エラー】tagが設定されていません")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Reloads one picture box from the URL stored in its image_list entry. It first checks that
    ''' the box index in the tag equals the entry's PictureBoxIndex, so that the download is not
    ''' written into another image's box.
    ''' </summary>
    Public Sub Reload_Image(tag_str As String)
        Dim get_i_Index As String
        get_i_Index = Instr_pickup(tag_str, "image", "_|-", 0, Integer.MaxValue)
        If IsNumeric(get_i_Index) Then
            Dim X = Split(tag_str, "_|-")
            If X.Length >= 3 Then
                If Val(X(1)) >= 0 Then '画像一覧のimage_listインデックス
                    Dim img_url As String = image_list(Val(X(1))).url
                    Dim movie_url As String = image_list(Val(X(1))).movie_url
                    If Val(get_i_Index) = image_list(Val(X(1))).PictureBoxIndex Then
                        Try
                            ' The loading image is shown first so the box changes at once while
                            ' the download runs.
                            set_PictureBox_image(Val(get_i_Index), My.Resources.video_loading) '一度読込中画像を代入
                            download_image_PictureBox_by_multi(Val(get_i_Index), img_url, UserAgent_default, tag_str, movie_url)
                            log1write("ダウンロードします。j=" & Val(get_i_Index) & " url=" & img_url)

                        Catch ex As Exception
                            show_warning("【エラー】" & img_url & "の取得に失敗しました。" & ex.Message, 0)
                            log1write("【エラー】" & img_url & "の取得に失敗しました。" & ex.Message)
                            '別スレッドでエラー画像を更新するのではなく、今更新することで致命的なエラーを防ぐ
                            Try
                                ' A clone is used so the shared error image itself is never handed
                                ' to the picture box.
                                set_PictureBox_image(Val(get_i_Index), CType(image_error_jpg.Clone(), Image))
                            Catch ex2 As Exception
                                log1write("【エラー】Reload_Image内エラー画像表示に失敗しました。" & ex2.Message)
                            End Try
                        End Try
                    Else
                        log1write("【エラー】Pictureインデックスが異なります")
                    End If
                Else
                    log1write("【エラー】image_listインデックスが不明です。" & ContextMenuStrip2.Tag.ToString)
                    Exit Sub
                End If
            Else
                log1write("【エラー】不正なtagです。" & ContextMenuStrip2.Tag.ToString)
                Exit Sub
            End If
        Else
            log1write("【エラー】PictureBoxインデックスが不明です。" & ContextMenuStrip2.Tag.ToString)
            Exit Sub
        End If

    End Sub
    Private Sub ScrollWindow(scX As Integer, scY As Integer)
        'スクロール処理
        M_ウィンドウ関連.ScrollWindowEx(Me.Handle, scX, scY, 0, Nothing, Nothing, Nothing, 1)
        'Win32APIでのスクロール処理では、オートスクロールバーが表示されないので
        'OnScrollメソッドをオーバーライドした場合、再描画する
        Me.Refresh()
    End Sub

    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Drag-scrolling and window-dragging both run only while the left button is down.
        ' mousePoint holds the previous cursor position.
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            '左ボタンが下……ボタンを押していてマウスポインタが移動しているときの処理
            If wheel_do = 1 Then
                '値は倍率　設定値多めにしてレスポンスを改善(小さい数字の方が鈍い。しかし大きくすればいいってもんでもない)
                Dim multiby As Double = 1
                Try
                    ' drag_scroll_multiby is a string setting, and any value that fails to parse
                    ' falls back to 1. Int floors the product, so small moves with a multiplier
                    ' below 1 give 0 and are ignored.
                    multiby = Double.Parse(drag_scroll_multiby)
                Catch ex As Exception
                    multiby = 1
                End Try
                Dim scrol_y As Integer = Int((e.Y - mousePoint.Y) * multiby)
                If scrol_y <> 0 Then
                    Dim cs As Size = Me.ClientSize()
                    Call Calc_ColumnRow_count()
                    Dim max_cnt As Integer = 0
                    If image_list IsNot Nothing Then
                        For idx As Integer = 0 To image_list.Length() - 1
                            If image_list(idx).invisible = 0 Then
                                max_cnt += 1
                            End If
                        Next
                    End If
                    ' Content height is rows*imagebox_height plus top and bottom margins, and
                    ' default_min_y is how far it may scroll up. For example, 10 visible images in
                    ' 4 columns give 3 rows; at height 200, margin 10 and client height 500, the
                    ' limit is -120.
                    Dim max_row As Integer = Math.Ceiling(max_cnt / column_count)
                    Dim default_min_y As Integer = -(max_row * imagebox_height + margin_top * 2 - cs.Height)

                    If default_min_y < 0 Then '画面を分割しない設定の時にはスクロールさせない
                        Dim now_showy As Integer = screenPoint.Y + scrol_y
                        ' A step that would cross either limit is dropped entirely rather than
                        ' clamped, so screenPoint.Y always stays between default_min_y and 0.
                        If now_showy > 0 Then scrol_y = 0
                        If now_showy < default_min_y Then scrol_y = 0
                        If scrol_y <> 0 Then
                            screenPoint.Y += scrol_y
                            ScrollWindow(0, scrol_y)
                        End If
                    End If
                End If
                ' Updated after every move, so each scroll step uses only the movement since the
                ' last event.
                mousePoint = New Point(e.X, e.Y)
            ElseIf form1_drag_on = 1 Then
                ' mousePoint is not updated here, because moving the form by the delta brings the
                ' cursor back to the same client position.
                Me.Left += e.X - mousePoint.X
                Me.Top += e.Y - mousePoint.Y
            End If


        End If
    End Sub

    Private Sub 画像情報をクリップボードへコピーコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 画像情報をクリップボードへコピーコピーToolStripMenuItem.Click
        If Not ContextMenuStrip2.Tag Is Nothing Then
            Dim clipstr As String = ""

            Dim X = Split(ContextMenuStrip2.Tag.ToString, "_|-")
            If X.Length >= 3 Then
                If IsNumeric(X(1)) Then
                    If Val(X(1)) >= 0 Then
                        If image_list(Val(X(1))).movie_url.Length > 0 Then
                            clipstr = image_list(Val(X(1))).movie_url
                        Else
                            clipstr = image_list(Val(X(1))).url
                        End If
                        Clipboard.SetText(clipstr)
                        show_warning("クリップボードへコピーしました", 0)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns a mouse-down on a child control into a mouse-down on the form, in form client
    ''' coordinates. The name test excludes the form itself, which ends the re-entry when
    ''' OnMouseDown raises this event again, and it also excludes the border labels.
    ''' </summary>
    Private Sub RedirectMouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If wheel_do = 1 Then
            Dim fm As Control = CType(sender, Control)
            If fm.Name <> "Form1" And fm.Name.IndexOf("LabelBorder") < 0 Then
                ' コントロールのクライアント座標をスクリーン座標に変換
                Dim screenPos As Point = fm.PointToScreen(New Point(e.X, e.Y))
                ' スクリーン座標を元のFormのクライアント座標に
                Dim pos2 As Point = Me.PointToClient(screenPos)

                ' MouseEventArgsを作成
                Dim target As New MouseEventArgs(
                                    e.Button, e.Clicks, pos2.X, pos2.Y, e.Delta)
                Me.OnMouseDown(target)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does the same for mouse moves when PictureDragScroll is 1, so dragging over a picture box
    ''' reaches Form1_MouseMove and scrolls the grid.
    ''' </summary>
    Private Sub RedirectMouseMove(sender As Object, e As MouseEventArgs)
        'drag_scroll
        If wheel_do = 1 And PictureDragScroll = 1 Then
            Dim fm As Control = CType(sender, Control)
            If fm.Name <> "Form1" And fm.Name.IndexOf("LabelBorder") < 0 Then
                Dim screenPos As Point = fm.PointToScreen(New Point(e.X, e.Y))
                Dim clientPos As Point = Me.PointToClient(screenPos)
                Dim target As New MouseEventArgs(e.Button, e.Clicks, clientPos.X, clientPos.Y, e.Delta)
                Me.OnMouseMove(target)
            End If
        End If
    End Sub
    Private Sub 同一レスの画像消去ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 同一レスの画像消去ToolStripMenuItem.Click
        img_to_ng(ContextMenuStrip2.Tag.ToString, 1)
    End Sub

    Private Sub 直前に消去した画像の復元ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 直前に消去した画像の復元ToolStripMenuItem.Click
        ' Un-hides every hidden entry with a non-empty url, not only the last one erased, and
        ' removes each one's url from NG_urls.
        Dim count As Integer = 0
        If Not image_list Is Nothing Then
            For ri = 0 To image_list.Length - 1
                If image_list(ri).invisible = 1 AndAlso image_list(ri).url.Length > 0 Then
                    image_list(ri).invisible = 0
                    NG_urls_remove(image_list(ri).url)
                    count += 1
                End If
            Next
            If count > 0 Then
                show_PictureBoxs()
                show_warning("消去した画像を" & count.ToString & "件復元しました", 0)
            Else
                show_warning("復元された画像はありませんでした", 0)
            End If
        Else
            show_warning("画像データがありません", 0)
        End If
    End Sub

    Private Sub 消去した画像URLリストをクリアToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 消去した画像URLリストをクリアToolStripMenuItem.Click
        ' Setting NG_urls to Nothing clears the list; the images already hidden stay hidden until
        ' a restore.
        NG_urls = Nothing
        show_warning("消去画像URLリストをクリアしました", 0)
    End Sub

    Private Sub NGユーザーリストをクリアToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NGユーザーリストをクリアToolStripMenuItem.Click
        ' Once NGID is Nothing, the next add_NGID call starts a new one-element array.
        NGID = Nothing
        show_warning("NGユーザーリストをクリアしました", 0)
    End Sub

    Private Sub 内蔵ビューアを閉じるToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 内蔵ビューアを閉じるToolStripMenuItem.Click
        Form3.Close()
    End Sub

    Private Sub 全画像消去ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 全画像消去ToolStripMenuItem.Click
        If Not image_list Is Nothing Then
            ' Each URL is also added to NG_urls, so the restore handler can later remove it.
            For i As Integer = 0 To image_list.Length - 1
                image_list(i).invisible = 1
                NG_urls_add(image_list(i).url, 0)
            Next
            show_PictureBoxs()
            log1write("全画像を消去しました")
        End If
    End Sub
End Class
