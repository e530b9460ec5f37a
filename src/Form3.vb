' Shows one image in a viewer window and overlays the matching post text on it as a stack of eight
' nested transparent labels that together draw outlined, shadowed and highlighted text. The
' window's Tag holds the current item as "image<box>_|-<index>_|-<url>", and correct_me_tag
' re-checks the index against the shared image_list before most actions read it. Clicks, wheel
' turns and context-menu items route through MoucePictureClickedSelect and MouceClickedSelect to
' close, save, open, toggle the overlay or step to a neighbouring visible image found by
' search_Prev_Next_PictureBox. Form3_Shown sets form3_start_ok, which gates Tag refreshing and
' activity timestamps. The window rectangle is saved to a text file on close and restored from it
' on load.
Imports System.IO

Public Class Form3
    ''' <summary>
    ''' Client-space point of the last left-button press; the window-drag and text-scroll handlers
    ''' measure movement from it, so it only has meaning after a MouseDown.
    ''' </summary>
    Private mousePoint As Drawing.Point
    ''' <summary>
    ''' Lowest Top the outermost overlay label may take; both scroll paths refuse any move that
    ''' would put it above this value, and change_image_by_wheel resets the label back to it.
    ''' </summary>
    Public LabelResText_start_top As Integer = 0

    ''' <summary>
    ''' Remaining Timer1 ticks for which LabelWarning stays visible; save and copy actions set it to
    ''' labelWarningDuration, and zero or less, including the starting -1, hides and blanks the
    ''' label.
    ''' </summary>
    Private labelWarning_timer As Integer = -1
    Private debug_form3_last As Integer = 0


    ' F_window_location_set()内でForm3.show()をすると
    ' ビューア背景色がダーク系に変わりresizeが発生している  
    ' lastでresize()呼ぶと
    '呼ばなくてもいいタイミングやこれ以上呼んじゃいけない
    '   とのタイミングが有り一番不都合が無かった方法を採用
    Private wheel_ignore_counter As Integer = 1

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The wheel handler is attached here rather than through Handles, and MouseWheelMoved
        ' filters by cursor position itself, so only wheel turns over the picture or the top label
        ' act.
        AddHandler Me.MouseWheel, AddressOf MouseWheelMoved           'マウスホイール

        ' Runs before the colours and layout below; it may hide the title bar and move the window
        ' to the saved rectangle, finding the window by its default caption.
        F_window_location_set()
        ' The form background is a near-black of exactly 1 in each channel; check_Form3_backColor
        ' looks for that exact value on screen to tell when the picture area shows the form
        ' instead of the picture box.
        Me.BackColor = DirectCast(New Drawing.ColorConverter().ConvertFromString("#010101"), Drawing.Color)
        Me.LabelWarning.ForeColor = Color.White
        Me.LabelWarning.BackColor = Color.Black

        Dim client_size = Me.ClientSize
        PictureBox1.Top = 0
        PictureBox1.Left = 0
        PictureBox1.Width = client_size.Width
        PictureBox1.Height = client_size.Height

        PictureBox1.BackColor = color_background

        ' Each label becomes a child of the previous one, from LabelResTextShadow6 down to
        ' LabelResTextHighLight, because a Transparent WinForms control shows only its parent's
        ' drawing; nesting lets every layer show through the ones above it, and moving the
        ' outermost label moves the whole stack.
        PictureBox1.Controls.Add(Me.LabelResTextShadow6)                   'レスの部分文字色を一括反転(7)
        Me.LabelResTextShadow6.BackColor = Color.Transparent        'レスの部分文字色を一括反転

        Me.LabelResTextShadow6.Controls.Add(Me.LabelResTextShadow5)             '太線
        Me.LabelResTextShadow5.BackColor = Color.Transparent

        Me.LabelResTextShadow5.Controls.Add(Me.LabelResTextShadow4)             ' 太線
        Me.LabelResTextShadow4.BackColor = Color.Transparent

        Me.LabelResTextShadow4.Controls.Add(Me.LabelResTextShadow3)             ' 太線
        Me.LabelResTextShadow3.BackColor = Color.Transparent

        Me.LabelResTextShadow3.Controls.Add(Me.LabelResTextShadow2)             '影 色つきの太線
        Me.LabelResTextShadow2.BackColor = Color.Transparent

        Me.LabelResTextShadow2.Controls.Add(Me.LabelResTextShadow)              '影 黒の太線
        Me.LabelResTextShadow.BackColor = Color.Transparent

        Me.LabelResTextShadow.Controls.Add(Me.LabelResText)                     'レスの部分文字色を一括変更(6)
        Me.LabelResText.BackColor = Color.Transparent                     'レスの部分文字色を一括変更


        Me.LabelResText.Controls.Add(Me.LabelResTextHighLight)                     'レスの部分文字色を一括変更(8)
        Me.LabelResTextHighLight.BackColor = Color.Transparent

        ' Captured after the chain is built, so the scroll floor is whatever Top the outermost
        ' label has when Load finishes.
        Me.LabelResText_start_top = Me.LabelResTextShadow6.Top
    End Sub

    Private Sub Form3_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' TopMost follows always_mostTop once at first show; later changes arrive through the
        ' From3_IsTopMost request handled in Timer1_Tick.
        If always_mostTop = 1 Then
            Me.TopMost = True
        Else
            Me.TopMost = False
        End If

        ' From here on Form3_Resize2 and Form3_Move refresh form3CloseSec_utime and
        ' search_Form3_image_list_index_and_Refresh_tag starts rewriting the Tag; the timer also
        ' starts only now.
        form3_start_ok = 1
        Me.Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Samples two screen pixels inside the picture box, at one third and two thirds of its width
    ''' and height, and returns 1 only when both read exactly RGB 1,1,1, the form's own BackColor;
    ''' when hidden, minimized or on any capture error it returns 0.
    ''' </summary>
    Private Function check_Form3_backColor() As Integer
        check_Form3_backColor = 0

        If Me.Visible And Me.WindowState <> FormWindowState.Minimized Then
            Dim client_point = Me.PictureBox1.ClientRectangle.Location
            Dim point_x_y = PictureBox1.PointToScreen(client_point)
            Dim x = point_x_y.X
            Dim y = point_x_y.Y

            Try
                '1/3地点のピクセルを取得
                Dim bmp1 As New Bitmap(1, 1)   '大きさ指定（横、縦）
                Dim g1 As Graphics = Graphics.FromImage(bmp1)
                ' For a picture box at screen position (100,200) sized 600x300, the first sample
                ' is taken at (300,300) and the second at (500,400).
                Dim p1_x As Integer = x + Int(PictureBox1.Width / 3)
                Dim p1_y As Integer = y + Int(PictureBox1.Height / 3)
                ' CopyFromScreen copies one screen pixel into the 1x1 bitmap, so the result
                ' reflects whatever window is topmost at that point, not just this form.
                g1.CopyFromScreen(New Drawing.Point(p1_x, p1_y), New Drawing.Point(0, 0), bmp1.Size)

                Dim p1_r As Integer = bmp1.GetPixel(0, 0).R
                Dim p1_g As Integer = bmp1.GetPixel(0, 0).G
                Dim p1_b As Integer = bmp1.GetPixel(0, 0).B
                Dim p1 As Integer = p1_r + p1_g + p1_b  'RBG0ならpictureboxのBackColor

                If debug_form3 > 0 Then
                    log1write("■p1=" & p1 & "( " & p1_x & "," & p1_y & ")   " & p1_r & " " & p1_g & " " & p1_b)
                End If

                g1.Dispose()
                bmp1.Dispose()


                '2/3地点のピクセルを取得
                Dim bmp2 As New Bitmap(1, 1)   '大きさ指定（横、縦）
                Dim g2 As Graphics = Graphics.FromImage(bmp2)
                Dim p2_x As Integer = x + Int(PictureBox1.Width / 3 * 2)
                Dim p2_y As Integer = y + Int(PictureBox1.Height / 3 * 2)
                g2.CopyFromScreen(New System.Drawing.Point(p2_x, p2_y), New System.Drawing.Point(0, 0), bmp2.Size)

                Dim p2_r As Integer = bmp2.GetPixel(0, 0).R
                Dim p2_g As Integer = bmp2.GetPixel(0, 0).G
                Dim p2_b As Integer = bmp2.GetPixel(0, 0).B
                Dim p2 As Integer = p2_r + p2_g + p2_b 'RBG0ならpictureboxのBackColor

                If debug_form3 > 0 Then
                    log1write("■p2=" & p2 & "( " & p2_x & "," & p2_y & ")   " & p2_r & " " & p2_g & " " & p2_b)
                End If

                g2.Dispose()
                bmp2.Dispose()

                ' Only an exact match on all six channels counts; the sums p1 and p2 serve only
                ' the debug log.
                If p1_r = 1 And p1_g = 1 And p1_b = 1 And p2_r = 1 And p2_g = 1 And p2_b = 1 Then
                    check_Form3_backColor = 1
                End If
            Catch ex As Exception
                log1write("【エラー】check_Form3_backColor内でエラーが発生しました。" & ex.Message)
            End Try
        End If
    End Function

    Private Sub Form3_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Form3_Resize2()
    End Sub

    '編集が入った時は[Form3_Resize2]を半角修正
    Public Sub Form3_Resize2()
        ' Sizes the picture box to the client area, makes every overlay label as wide as it and
        ' 9000 pixels taller, then places each label at a small offset from its parent to form
        ' outline and shadow layers. It can be called without a Resize event.
        Dim client_size = Me.ClientSize
        PictureBox1.Top = 0
        PictureBox1.Left = 0
        PictureBox1.Width = client_size.Width
        PictureBox1.Height = client_size.Height

        ' The outermost label is placed 9000 pixels plus the upward nudge above the picture box,
        ' so before any scrolling only the lower part of each tall label overlaps the visible
        ' area.
        Dim ResTextShadow_Scroll = 9000
        LabelResTextHighLight.Width = PictureBox1.Width
        LabelResTextHighLight.Height = PictureBox1.Height + ResTextShadow_Scroll

        LabelResText.Width = LabelResTextHighLight.Width
        LabelResText.Height = LabelResTextHighLight.Height

        LabelResTextShadow.Width = LabelResText.Width
        LabelResTextShadow.Height = LabelResText.Height

        LabelResTextShadow2.Width = LabelResText.Width
        LabelResTextShadow2.Height = LabelResText.Height

        LabelResTextShadow3.Width = LabelResText.Width
        LabelResTextShadow3.Height = LabelResText.Height

        LabelResTextShadow4.Width = LabelResText.Width
        LabelResTextShadow4.Height = LabelResText.Height


        LabelResTextShadow5.Width = LabelResText.Width
        LabelResTextShadow5.Height = LabelResText.Height

        LabelResTextShadow6.Width = LabelResText.Width
        LabelResTextShadow6.Height = LabelResText.Height

        'ここから上で[Form3_Resize2]へコピー

        Dim ResText_moveright As Integer = 4
        Dim ResText_moveup As Integer = 4

        Dim bold_option As Integer = 0
        ' bold_option widens the outline offsets by one step for a bold font setting and one more
        ' above 16 points, giving 0, 1 or 2.
        If form3_ResText_font.ToLower.IndexOf("bold") >= 0 Then bold_option += 1

        If LabelResText.Font.Size > 16 Then bold_option += 1

        ' Offsets are relative to each label's parent, so they add up. With bold_option 0 the
        ' absolute left edges from outer to inner are 6, 7, 8, 6, 7, 8, 7, 7 and the tops -9004,
        ' -9004, -9004, -9002, -9002, -9002, -9003, -9003, which spreads the shadow layers a pixel
        ' or two around the main text.
        LabelResTextShadow6.Left = 2 + ResText_moveright
        LabelResTextShadow6.Top = 0 - ResTextShadow_Scroll - ResText_moveup

        LabelResTextShadow5.Left = 1 + bold_option
        LabelResTextShadow5.Top = 0

        LabelResTextShadow4.Left = 1 + bold_option
        LabelResTextShadow4.Top = 0

        LabelResTextShadow3.Left = -2 - bold_option * 2
        LabelResTextShadow3.Top = 2

        LabelResTextShadow2.Left = 1 + bold_option
        LabelResTextShadow2.Top = 0

        LabelResTextShadow.Left = 1 + bold_option
        LabelResTextShadow.Top = 0

        LabelResText.Left = -1 - bold_option
        LabelResText.Top = -1

        LabelResTextHighLight.Left = 0
        LabelResTextHighLight.Top = 0

        ' A resize counts as activity only after the first show, and only while the window is
        ' visible and not minimized.
        If form3_start_ok = 1 Then
            If Me.Visible And Me.WindowState <> FormWindowState.Minimized Then
                form3CloseSec_utime = time2unix(Now)
            End If
        End If
    End Sub

    '
    ' ウィンドウの位置とサイズ モニタ位置を保存する
    '
    Private Sub F_window_location_write()
        ' Saves the outer window rectangle as one line "window_location = left,top,width,height"
        ' to window3_status.txt; a window at 100,50 sized 640x480 gives "window_location =
        ' 100,50,640,480". Does nothing until start_ok is 1.
        Dim hWnd As IntPtr
        Dim r As RECT

        Dim warn As Integer
        Dim tmp_str As String

        If start_ok <> 1 Then Exit Sub

        warn = 0
        tmp_str = ""
        ' The handle is looked up by the current caption, which set_tooltip changes to the image's
        ' file name, so whatever window carries that caption is measured.
        hWnd = FindWindow(Nothing, Me.Text) 'ウインドウ(フォーム)のハンドル取得

        If hWnd <> 0 Then     'ハンドルの取得
            If GetWindowRect(hWnd, r) = 1 Then                     'ウインドウ自体のRECT構造体を取得
                ' A top below -10000 marks an off-screen rectangle and nothing is written; when no
                ' handle or rectangle is found, an empty string is written instead.
                If r.Top < -10000 Then warn = 1
                tmp_str = "window_location = " & r.Left & "," & r.Top & "," & (r.Right - r.Left) & "," & (r.Bottom - r.Top) & vbCrLf
            End If
        End If

        If warn = 0 Then
            str2file("window3_status.txt", tmp_str, "shift_jis", 1)
        End If
    End Sub

    '
    ' ウィンドウの位置とサイズ モニタ位置を調整する
    '
    Private Sub F_window_location_set()
        ' Hides the title bar first, since F_hidden_titlebar shifts the window by the frame
        ' offsets; a saved rectangle applied afterwards then sets the final absolute position.
        Dim hWnd As IntPtr
        Dim i As Integer


        If show_titlebar_form3 = 0 Then
            Call F_hidden_titlebar()
        End If

        ' Each line is "key = value"; a line is used only when splitting on '=' gives exactly two
        ' parts, the trimmed key is window_location, and the value has four comma-separated
        ' fields.
        Dim ini_lines As String() = file2line("window3_status.txt", "shift_jis")

        'テキストファイル->ini_lines 行単位で表示する
        If ini_lines IsNot Nothing Then
            For i = 0 To ini_lines.Length - 1
                Dim itemlinedata = ini_lines(i).Split("=")
                If itemlinedata.Length = 2 Then
                    Select Case trim8(itemlinedata(0))                 'データの種類
                        Case "window_location"                     '     それに従う
                            Dim inidataitems() As String
                            inidataitems = trim8(itemlinedata(1)).Split(",")

                            If inidataitems.Length = 4 Then
                                ' The window is found by the default caption that set_tooltip also
                                ' falls back to, not by Me.Text; Val turns any non-numeric field
                                ' into 0.
                                hWnd = FindWindow(Nothing, "画像 ImageInClip") 'ウインドウ(フォーム)のハンドル取得

                                If hWnd <> 0 Then
                                    ' The saved top must be above -10000, matching the check in
                                    ' F_window_location_write; MoveWindow failures are ignored.
                                    If Val(trim8(inidataitems(1))) > -10000 Then
                                        Try
                                            MoveWindow(hWnd, Val(trim8(inidataitems(0))), Val(trim8(inidataitems(1))), Val(trim8(inidataitems(2))), Val(trim8(inidataitems(3))), 1)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                    End Select
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Disposes the displayed image before closing, then restores a visible normal window so
    ''' F_window_location_write records the restored rectangle and not a minimized one.
    ''' </summary>
    Private Sub Form3_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim img = PictureBox1.Image
        PictureBox1.Image = Nothing
        If img IsNot Nothing Then img.Dispose()

        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        System.Threading.Thread.Sleep(50)   'Formの2つ重なりを解消するため必須(50)
        F_window_location_write()
    End Sub

    '
    ' 画像を表示 Form1に対して公開
    '
    Public Sub View_Image(filepath As String)
        ' Shows the form and points the picture box at filepath, disposing the previous image only
        ' after the new location is set; set_tooltip then refreshes overlay and caption from the
        ' current Tag. An error is logged with the path and ends the call.
        Me.Show()

        Try
            Dim old_img As Drawing.Image = PictureBox1.Image
            PictureBox1.ImageLocation = filepath
            If old_img IsNot Nothing Then old_img.Dispose()
            Call set_tooltip()
        Catch ex As Exception
            log1write("ビューア：" & filepath & "のダウンロードに失敗しました。" & ex.Message)
            Return
        End Try
    End Sub

    Private Sub PictureBox1_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseClick
        Call Me.TopResText_MouseClick(sender, e)
    End Sub

    '
    ' クリックされたマウスボタンと設定に従った動作
    '     すべてのウィンドウ共通
    '
    Private Sub MoucePictureClickedSelect(do1 As Integer)
        ' Short action set for left and right clicks: 1 closes, 2 opens the context menu and then
        ' moves it to the cursor, 3 toggles the text overlay and redraws it through set_tooltip;
        ' any other code does nothing.
        Select Case do1
            Case 1
                Me.Close()
            Case 2
                Me.ContextMenuStrip1.Show()
                Dim cursor_point = Control.MousePosition
                Me.ContextMenuStrip1.Top = cursor_point.Y
                Me.ContextMenuStrip1.Left = cursor_point.X
            Case 3
                If form3_ResText_ON = 0 Then
                    form3_ResText_ON = 1
                Else
                    form3_ResText_ON = 0
                End If

                Call set_tooltip()
        End Select
    End Sub

    '
    ' ウィンドウ１・２専用
    '
    Private Sub Form3_MouseClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseClick
        ' Clicks on the bare form, outside the picture box, close the window on the right button
        ' regardless of the configured click actions.
        If e.Button = MouseButtons.Right Then
            Me.Close()
        End If
    End Sub

    '
    ' タイトルバーを非表示をする
    '
    ' タイトルバーは下0+枠サイズ 4
    ' ウィンドウの枠は+4 だけどセカンドモニタのシーク数は違う
    Public Sub F_hidden_titlebar()
        ' With the border already None, a second call does not shift the window again.
        If Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None Then Exit Sub

        ' Moving the window down and right by the caption and frame size keeps the client area at
        ' the same screen spot once the border disappears; window_sa_top and window_sa_left
        ' replace the computed offset whenever window_sa_top is 0 or more.
        If window_sa_top >= 0 Then
            Me.Top = Me.Top + window_sa_top
            Me.Left = Me.Left + window_sa_left
        Else
            Me.Top = Me.Top + SystemInformation.CaptionHeight + SystemInformation.FrameBorderSize.Height + 4
            Me.Left = Me.Left + SystemInformation.FrameBorderSize.Width + 3
        End If

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Refresh()
    End Sub

    '
    ' タイトルバーを表示をする
    '
    Public Sub F_show_titlebar()
        ' Returns at once unless the border is None, so repeated calls never shift the window
        ' twice; it inverts F_hidden_titlebar by restoring the border first and then moving up and
        ' left by the same offsets.
        If Me.FormBorderStyle <> Windows.Forms.FormBorderStyle.None Then Exit Sub
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Me.Refresh()


        If window_sa_top >= 0 Then
            Me.Top = Me.Top - window_sa_top
            Me.Left = Me.Left - window_sa_left
        Else
            Me.Top = Me.Top - (SystemInformation.CaptionHeight + SystemInformation.FrameBorderSize.Height + 4)
            Me.Left = Me.Left - (SystemInformation.FrameBorderSize.Width + 3)
        End If
    End Sub

    Private Sub PictureBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDown
        Call Me.TopResText_MouseDown(sender, e)
    End Sub

    Private Sub PictureBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseMove
        ' While dragging is enabled, a left-button move shifts the window by the distance from the
        ' press point recorded in TopResText_MouseDown.
        If form3_drag_on = 1 Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Me.Left = Me.Left + (e.X - mousePoint.X)
                Me.Top = Me.Top + (e.Y - mousePoint.Y)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the displayed image as JPEG into SaveFolder_path, or into a savefiles folder created
    ''' on demand, named after the last path segment of the Tag's URL.
    ''' </summary>
    Private Sub 保存ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 保存ToolStripMenuItem.Click
        Dim tmp_list As String() = Split(correct_me_tag, "_|-")

        If tmp_list.Length >= 3 Then
            Dim save_path = SaveFolder_path

            If save_path.Length = 0 Then
                save_path = path_s2z("savefiles")
                If folder_exist(save_path) <= 0 Then MkDir(save_path)
            End If

            If folder_exist(save_path) = 1 Then
                Dim filename = System.IO.Path.GetFileName(tmp_list(2))
                ' Names containing "iconjpg_" are refused with a message that videos cannot be
                ' saved.
                If filename.IndexOf("iconjpg_") >= 0 Then
                    MsgBox("動画の保存には対応していません")
                    Exit Sub
                End If

                ''拡張子 OUT（.jpg、.png、.gif）
                If filename.IndexOf("?") > 0 And filename.IndexOf("format=jpg") > 0 Then filename = filename.Substring(0, filename.IndexOf("?")) & ".jpg"

                ' A name such as "abc?format=jpg&name=large" has been cut to "abc.jpg" above; the
                ' data is always encoded as JPEG whatever the extension.
                PictureBox1.Image.Save(IO.Path.Combine(save_path, filename), System.Drawing.Imaging.ImageFormat.Jpeg)
                ' Success shows the full path in LabelWarning for labelWarningDuration ticks and
                ' records it for the open-save-folder menu item.
                labelWarning_timer = labelWarningDuration
                LabelWarning.Text = save_path & "\" & filename & "を保存しました"
                log1write(save_path & "\" & filename & "を保存しました")
                last_savePicture_path = save_path & "\" & filename
            Else
                MsgBox("【エラー】フォルダ " & save_path & "が存在しません")
                Exit Sub
            End If
        End If
    End Sub

    Private Sub 名前を付けて保存ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 名前を付けて保存ToolStripMenuItem.Click
        Dim tmp_list As String() = Split(correct_me_tag, "_|-")

        If tmp_list.Length >= 3 Then
            Dim filename = System.IO.Path.GetFileName(tmp_list(2))
            If filename.IndexOf("iconjpg_") >= 0 Then
                MsgBox("動画の保存には対応していません")
                Exit Sub
            End If

            '画像
            '拡張子 OUT（.jpg、.png、.gif）
            If filename.IndexOf("?") > 0 And filename.IndexOf("format=jpg") > 0 Then filename = filename.Substring(0, filename.IndexOf("?")) & ".jpg"

            Dim sfd = New System.Windows.Forms.SaveFileDialog()

            sfd.FileName = filename
            ' The dialog starts in the folder last chosen here, else the normal save folder, else
            ' the root of drive C.
            If SaveFolderAs_path.Length > 0 Then                                              '「名前を付けて保存」フォルダがあれば
                sfd.InitialDirectory = SaveFolderAs_path                                      '　初期のフォルダとする
            Else
                If SaveFolder_path.Length > 0 Then                                            '「名前を付けて保存」 フォルダが無く 通常の「保存」フォルダ指定があれば
                    sfd.InitialDirectory = SaveFolder_path                                    '　初期のフォルダとする 
                Else
                    sfd.InitialDirectory = "C:\"                                              'どちらも指定がない場合　ダイアログのデフォルト値（指定なし）
                End If
            End If
            sfd.Filter = "すべてのファイル(*.*)|*.*"
            sfd.FilterIndex = 2
            sfd.Title = "保存先のファイルを選択してください"
            sfd.RestoreDirectory = True
            sfd.OverwritePrompt = True
            sfd.CheckPathExists = True

            If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The chosen folder is remembered for the next dialog; if it does not exist it is
                ' cleared again and nothing is saved.
                SaveFolderAs_path = System.IO.Path.GetDirectoryName(sfd.FileName)

                If folder_exist(SaveFolderAs_path) = 1 Then
                    Dim outputfilepath As String = sfd.FileName

                    '拡張子 OUT（.jpg、.png、.gif）
                    If outputfilepath.IndexOf("?") > 0 And outputfilepath.IndexOf("format=jpg") > 0 Then outputfilepath = outputfilepath.Substring(0, outputfilepath.IndexOf("?")) & ".jpg"

                    ' Written as JPEG data even when the chosen name has another extension.
                    PictureBox1.Image.Save(outputfilepath, System.Drawing.Imaging.ImageFormat.Jpeg)
                    labelWarning_timer = labelWarningDuration
                    LabelWarning.Text = sfd.FileName & "を保存しました"
                    log1write(sfd.FileName & "を保存しました")
                    last_savePicture_path = sfd.FileName
                Else
                    MsgBox("【エラー】フォルダ " & SaveFolderAs_path & "が存在しません")
                    SaveFolderAs_path = ""
                End If
            End If
            sfd.Dispose()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' デバッグ用
        If 0 And debug_form3 > 0 And debug_form3 <> debug_form3_last Then
            debug_form3_last = debug_form3

            If debug_form3 >= 10 Then debug_form3 = 0
            Me.BackColor = Drawing.Color.DarkGray
            PictureBox1.BackColor = Drawing.Color.DarkBlue

            LabelResTextHighLight.ForeColor = Drawing.Color.LimeGreen
            LabelResText.ForeColor = Drawing.Color.White
            LabelResTextShadow.ForeColor = Drawing.Color.Red
            LabelResTextShadow2.ForeColor = Drawing.Color.Green
            LabelResTextShadow3.ForeColor = Drawing.Color.LightBlue
            LabelResTextShadow4.ForeColor = Drawing.Color.LightGreen

            LabelResTextShadow.Top = LabelResTextShadow.Top + (-3 * debug_form3)
            LabelResTextShadow2.Top = LabelResTextShadow2.Top + (-6 * debug_form3 - debug_form3 * 2)
            LabelResTextShadow3.Top = LabelResTextShadow3.Top + (-9 * debug_form3 - debug_form3 * 3)
            LabelResTextShadow4.Top = LabelResTextShadow4.Top + (-12 * debug_form3 - debug_form3 * 4)

            LabelResTextShadow.Left = LabelResTextShadow.Left + (3 * debug_form3)
            LabelResTextShadow2.Left = LabelResTextShadow2.Left + (6 * debug_form3 + debug_form3 * 2)
            LabelResTextShadow3.Left = LabelResTextShadow3.Left + (9 * debug_form3 + debug_form3 * 3)
            LabelResTextShadow4.Left = LabelResTextShadow4.Left + (12 * debug_form3 + debug_form3 * 4)

            Dim tmp1 = ""
            Dim tmp2 = ""
            Dim tmp3 = ""
            Dim tmp4 = ""
            Dim tmp5 = ""

            Dim i As Integer
            For i = 0 To 9
                LabelResText.Text = LabelResText.Text & "A A A A A A A A A A A A A A A A A A A A A A A"
                LabelResTextShadow.Text = LabelResTextShadow.Text & "1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1 1"
                LabelResTextShadow2.Text = LabelResTextShadow2.Text & "2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2 2"
                LabelResTextShadow3.Text = LabelResTextShadow3.Text & "3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3 3"
                LabelResTextShadow4.Text = LabelResTextShadow4.Text & "4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4 4"

            Next i
            LabelResText.Text = LabelResText.Text & tmp1
            LabelResTextShadow.Text = LabelResTextShadow.Text & tmp2
            LabelResTextShadow2.Text = LabelResTextShadow2.Text & tmp3
            LabelResTextShadow3.Text = LabelResTextShadow3.Text & tmp4
            LabelResTextShadow4.Text = LabelResTextShadow4.Text & tmp5
        End If


        If 0 And form3_reset = 0 Then
            If check_Form3_backColor() = 1 Then
                log1write("【エラー】内蔵ビューアーの初期化に失敗しているようです。内蔵ビューアーをリセットします")
                form3_reset_count = form3_reset_count + 1
                If form3_reset_count Mod 2 = 1 And form3_reset_count <= 5 Then
                    form3_reset = 1
                Else
                    log1write("【エラー】内蔵ビューアーのエラー状態を回復出来ませんでした")
                End If
            Else
                form3_reset_count = 0
            End If
        End If

        ' LabelWarning stays shown while labelWarning_timer counts down by one per tick, so it
        ' lasts labelWarningDuration timer intervals; at zero or below it is hidden and blanked.
        If labelWarning_timer > 0 Then
            Me.LabelWarning.Visible = True
            labelWarning_timer -= 1
        ElseIf labelWarning_timer <= 0 Then
            Me.LabelWarning.Visible = False
            Me.LabelWarning.Text = " "
        End If


        '表示中にカーソルが移動してきたり  画面を押した場合にslider_timer_sec更新
        If ContainsMouseCursor(PictureBox1) Or ContainsMouseCursor(LabelResTextHighLight) Then
            form3CloseSec_utime = time2unix(Now)
        End If

        '予約アクション
        If From3_IsTopMost = 1 Then
            Me.TopMost = True
            From3_IsTopMost = -1
        ElseIf From3_IsTopMost = 0 Then
            Me.TopMost = False
            From3_IsTopMost = -1
        End If
    End Sub

    Private Sub 閉じるToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 閉じるToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub データを関連付けアプリで開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles データを関連付けアプリで開くToolStripMenuItem.Click
        Call MouceClickedSelect(1)
    End Sub

    Private Sub URLを関連付けされたアプリで開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles URLを関連付けされたアプリで開くToolStripMenuItem.Click
        Call MouceClickedSelect(2)
    End Sub

    ''' <summary>
    ''' Full action set for the current item: 1 saves the image to a temp file and opens it with the
    ''' associated application, 2 opens its http or https URL, 3 closes, 4 and 6 toggle maximize, 5
    ''' passes the tag to Form1.img_to_ng, 7 toggles the overlay, 80 plays a video. Nothing runs
    ''' unless the tag has three fields and its image number is numeric.
    ''' </summary>
    Public Sub MouceClickedSelect(do1 As Integer)
        Dim tmp_tag As String = correct_me_tag()
        Dim tmp_list() As String = Split(tmp_tag, "_|-")
        Dim index As Integer = -1

        If tmp_list.Length >= 3 Then
            ' index stays -1 when the second field is not numeric, which skips the video check
            ' below.
            If IsNumeric(tmp_list(1)) Then index = Val(tmp_list(1))


            Dim pictname As String = Instr_pickup(tmp_tag, "image", "_|-", 0, Integer.MaxValue)
            If IsNumeric(pictname) Then
                If index >= 0 Then
                    ' Items with a movie_url turn actions 1 and 2 into 80, so opening such an item
                    ' plays the video instead.
                    If If(image_list(index).movie_url, "").Length > 0 Then
                        If do1 = 1 Or do1 = 2 Then
                            do1 = 80
                        End If
                    End If
                End If

                Try
                    Select Case do1
                        Case 1
                            Try
                                ' The extension comes from the URL; when it has none, a
                                ' format=jpg, gif or png query value supplies it, so a value
                                ' ending in "abc?format=png" gives ".png".
                                Dim extension = Path.GetExtension(tmp_list(2))                      'ファイル名の拡張子を取得

                                ' 拡張子判定
                                If extension.Length = 0 Then
                                    If tmp_list(2).IndexOf("format=jpg") > 0 Then
                                        extension = ".jpg"
                                    ElseIf tmp_list(2).IndexOf("format=gif") > 0 Then
                                        extension = ".gif"
                                    ElseIf tmp_list(2).IndexOf("format=png") > 0 Then
                                        extension = ".png"
                                    End If
                                End If

                                Select Case extension
                                    Case ".jpg"
                                        ' The temp file is written in the current working
                                        ' directory and then opened through the shell.
                                        PictureBox1.Image.Save("temp" & extension, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    Case ".jpeg"
                                        PictureBox1.Image.Save("temp" & extension, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    Case ".gif"
                                        PictureBox1.Image.Save("temp" & extension, System.Drawing.Imaging.ImageFormat.Gif)
                                    Case ".png"
                                        PictureBox1.Image.Save("temp" & extension, System.Drawing.Imaging.ImageFormat.Png)
                                End Select

                                Process.Start("temp" & extension)
                                Exit Try
                            Catch ex As Exception
                                log1write("【エラー】ビューアでデータを関連付けされたアプリ表示中にエラーが発生しました。name=" & tmp_tag & " " & ex.Message)
                                Form1.show_warning("関連付けされたアプリでのオープンに失敗しました", 0) ' 一時的に表示するだけ
                                labelWarning_timer = labelWarningDuration
                                LabelWarning.Text = "関連付けされたアプリでのオープンに失敗しました"

                                If debug_mode = 1 Then
                                    Me.BackColor = Drawing.Color.Red
                                End If
                            End Try

                        Case 2
                            Try
                                Dim open_uri As Uri = Nothing
                                ' Only absolute http or https URIs reach Process.Start; anything
                                ' else is logged and skipped.
                                If Not Uri.TryCreate(tmp_list(2), UriKind.Absolute, open_uri) OrElse (open_uri.Scheme <> Uri.UriSchemeHttp AndAlso open_uri.Scheme <> Uri.UriSchemeHttps) Then
                                    log1write("【エラー】関連付けされたアプリでのオープンに失敗しました。name=" & tmp_tag)
                                    Exit Select
                                End If
                                Process.Start(tmp_list(2))
                                Exit Try
                            Catch
                                log1write("【エラー】関連付けされたアプリでのオープンに失敗しました。name=" & tmp_tag)
                                Exit Select
                            End Try

                        Case 3
                            Me.Close()
                        Case 4
                            If Me.WindowState = FormWindowState.Normal Then
                                Me.WindowState = FormWindowState.Maximized
                                ' Actions 4 and 6 both toggle between normal and maximized; 6
                                ' shows the image at its own size, centred, while maximized, and
                                ' both return to Zoom when restored.
                                PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                            ElseIf Me.WindowState = FormWindowState.Maximized Then
                                Me.WindowState = FormWindowState.Normal
                                PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                            End If
                        Case 5
                            Form1.img_to_ng(correct_me_tag, 0)
                        Case 6
                            If Me.WindowState = FormWindowState.Normal Then
                                Me.WindowState = FormWindowState.Maximized
                                PictureBox1.SizeMode = PictureBoxSizeMode.CenterImage
                            ElseIf Me.WindowState = FormWindowState.Maximized Then
                                Me.WindowState = FormWindowState.Normal
                                PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                            End If

                        Case 7
                            If form3_ResText_ON = 1 Then
                                form3_ResText_ON = 0
                            Else
                                form3_ResText_ON = 1
                            End If

                            Call set_tooltip()
                        Case 80
                            Call play_movie(image_list(index).movie_url, tmp_tag)
                    End Select
                Catch
                    log1write("【エラー】PictureBox" & pictname & "の画像を開く処理に失敗しました")
                    Exit Sub
                End Try
            End If
        Else
            log1write("【エラー】不正なPictureBox名です。" & tmp_tag)
            Exit Sub
        End If
    End Sub

    Private Sub PictureBox1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDoubleClick
        Call Me.TopResText_MouseDoubleClick(sender, e)
    End Sub

    ''' <summary>
    ''' Converts the screen cursor position to the control's client coordinates and tests it against
    ''' the client rectangle, so it works for nested controls without tracking mouse-enter events.
    ''' </summary>
    Private Function ContainsMouseCursor(ctrl As Control) As Boolean
        Return ctrl.ClientRectangle.Contains(ctrl.PointToClient(Cursor.Position))
    End Function

    'マウススクロールイベント処理
    Private Sub MouseWheelMoved(sender As Object, e As MouseEventArgs)
        ' Acts only while the cursor is over the picture box or the top label.
        If ContainsMouseCursor(PictureBox1) Or ContainsMouseCursor(LabelResTextHighLight) Then
            Dim jikan As Date = Now
            ' Builds a millisecond count by appending the three-digit millisecond to the Unix
            ' seconds, so 12 s and 45 ms give 12045 and gaps compare in milliseconds.
            Dim now_longtime As Long = Long.Parse(time2unix(jikan).ToString & jikan.Millisecond.ToString("D3"))

            ' A pause over 200 ms resets the counter to 1, so the first notch after a pause always
            ' acts; within a burst only every wheel_ignore_times-th notch changes the image. With
            ' wheel_ignore_times 3, notches 1, 4 and 7 act.
            If now_longtime - wheel_last_longtime > 200 Then
                wheel_ignore_counter = 1
            End If
            wheel_last_longtime = now_longtime

            wheel_ignore_counter -= 1
            If wheel_ignore_counter <= 0 Then
                wheel_ignore_counter = wheel_ignore_times

                ' Holding Control swaps behaviour: the image stays and the overlay text scrolls
                ' instead, while the ignore counter still counts those notches.
                If C_Win32_MouseKey.GetAsyncKeyState(Keys.ControlKey) = 0 Then
                    change_image_by_wheel(e.Delta)
                End If
            End If

            If C_Win32_MouseKey.GetAsyncKeyState(Keys.ControlKey) Then
                scroll_ResText_by_wheel(e.Delta)
            End If
        End If
    End Sub

    Public Sub scroll_ResText_by_wheel(delta As Integer)

        '重なり回避コード 上下スクロール時の文字が重なり合う問題を回避
        If LabelResTextShadow6.Text.Length > 0 Then
            Call C_Win32_MouseKey.BeginControlUpdate(PictureBox1)            '重なり回避　pictureboxに対して実行で配下のコントロールへ効果
            Dim scroll_weight As Double = 1.0
            ' A standard notch of 120 moves the text stack 120 pixels; a move that would take the
            ' outermost label above LabelResText_start_top is dropped whole rather than clamped,
            ' and nothing scrolls while the overlay is empty.
            Dim up_down As Integer = Int(delta * scroll_weight)

            '20200515add
            If LabelResTextShadow6.Top + up_down < Me.LabelResText_start_top Then
            Else
                LabelResTextShadow6.Top = LabelResTextShadow6.Top + up_down
            End If

            Call C_Win32_MouseKey.EndControlUpdate(PictureBox1)              '重なり回避 描画回復
        End If
    End Sub

    ''' <summary>
    ''' Clears the overlay and its scroll, then steps to the previous visible item for a positive
    ''' delta or the next for a negative one and asks Form1 to show it, passing a tag of the same
    ''' three-field shape with action 2. When no neighbour exists the picture is cleared.
    ''' </summary>
    Public Sub change_image_by_wheel(delta As Integer)
        Me.LabelResTextHighLight.Text = ""
        Me.LabelResText.Text = ""
        Me.LabelResTextShadow.Text = ""
        Me.LabelResTextShadow2.Text = ""
        Me.LabelResTextShadow3.Text = ""
        Me.LabelResTextShadow4.Text = ""
        Me.LabelResTextShadow5.Text = ""
        Me.LabelResTextShadow6.Text = ""
        Me.LabelResTextShadow6.Top = Me.LabelResText_start_top

        Dim index As Integer = -1
        Dim tmp_tag As String = correct_me_tag()

        Dim pictname As String = Instr_pickup(tmp_tag, "image", "_|-", 0, Integer.MaxValue)
        Dim tmp_list() As String = Split(tmp_tag, "_|-")
        If IsNumeric(pictname) And tmp_list.Length >= 3 Then

            index = Val(tmp_list(1))
            ' A negative index, which search_Form3_image_list_index_and_Refresh_tag writes when
            ' the URL is no longer listed, is treated as the first slot.
            If index < 0 Then index = 0

            If index >= 0 Then
                Dim up = 0
                If delta > 0 Then
                    up = -1
                ElseIf delta < 0 Then
                    up = 1
                End If

                Dim next_image_index = search_Prev_Next_PictureBox(index, up)
                If next_image_index >= 0 Then
                    Dim PictureBoxIndex = image_list(next_image_index).PictureBoxIndex               '移動先を表示するpictureboxを取得
                    Dim url = image_list(next_image_index).url
                    If PictureBoxIndex >= 0 And url.Length > 0 Then
                        Call Form1.MouceClickedSelect("image" & PictureBoxIndex.ToString & "_|-" & next_image_index.ToString & "_|-" & url, 2)
                        Call set_tooltip()
                    End If
                Else
                    Dim img = PictureBox1.Image
                    PictureBox1.Image = Nothing
                    If img IsNot Nothing Then img.Dispose()
                    Call set_tooltip()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves to the next visible item after slot i, searching forward; if nothing visible remains,
    ''' the picture is emptied.
    ''' </summary>
    Public Sub deleted_now_Picture(i As Integer)
        Me.LabelResTextHighLight.Text = ""
        Me.LabelResText.Text = ""
        Me.LabelResTextShadow.Text = ""
        Me.LabelResTextShadow2.Text = ""
        Me.LabelResTextShadow3.Text = ""
        Me.LabelResTextShadow4.Text = ""
        Me.LabelResTextShadow5.Text = ""
        Me.LabelResTextShadow6.Text = ""

        Dim up As Integer = 1
        Dim next_image_index = search_Prev_Next_PictureBox(i, up)               '次の表示全ViewerImageを探す　　最終行の場合は自分～を探し再度自分
        If next_image_index >= 0 Then
            Dim PictureBoxIndex = image_list(next_image_index).PictureBoxIndex               '移動先を表示するpictureboxを取得
            Dim url = image_list(next_image_index).url
            If PictureBoxIndex >= 0 And url.Length > 0 Then
                Call Form1.MouceClickedSelect("image" & PictureBoxIndex.ToString & "_|-" & next_image_index.ToString & "_|-" & url, 2)

                Call set_tooltip()
            End If
        Else
            Dim img = PictureBox1.Image
            PictureBox1.Image = Nothing
            If img IsNot Nothing Then img.Dispose()

            Call set_tooltip()
        End If
    End Sub

    '前後のPictureBoxを探すリンク
    Public Function search_Prev_Next_PictureBox(i As Integer, up_down As Integer) As Integer
        ' Walks image_list from slot i in steps of up_down toward the nearest slot that is not
        ' invisible and has a URL, within 0 to image_count_limit - 1. With wheel_isLoop 0 it stops
        ' at either end; otherwise it wraps and stops on returning to i. Returns the slot, or -1
        ' when none qualifies.
        Dim ret As Integer = -1
        Dim first_i = i

        Dim next_i As Integer = i
        While next_i >= 0 And next_i <= image_count_limit - 1
            next_i = next_i + up_down
            If wheel_isLoop = 0 Then
                If next_i >= 0 And next_i <= image_count_limit - 1 Then
                Else
                    Exit While
                End If
            Else
                If next_i < 0 Then
                    next_i = image_count_limit - 1
                ElseIf next_i > image_count_limit - 1 Then
                    next_i = 0
                End If
                If next_i = first_i Then Exit While
            End If

            ' Without wrapping, an in-range index after the loop therefore means a match; with
            ' wrapping, returning to i also leaves an in-range index, so i itself comes back.
            If image_list(next_i).invisible = 0 And image_list(next_i).url.Length > 0 Then Exit While
        End While

        If next_i >= 0 And next_i <= image_count_limit - 1 Then
            ret = next_i
        Else
            ' After running off an end: stay on i if it is still visible, and if i is hidden
            ' search once in the opposite direction. For image_count_limit 5, no wrapping, hidden
            ' i = 3, up_down +1 and hidden slot 4, the first walk ends at 5 and the reverse walk
            ' returns 2 if that slot is shown.
            If image_list(first_i).invisible = 0 Then
                '一巡した結果最初の画像しか表示可能な画像が無い時
                '基準点
                ret = first_i
            ElseIf image_list(first_i).invisible = 1 Then
                '基準点 が非表示の時は上下を変えてもう一度
                next_i = first_i
                up_down = up_down * -1

                While next_i >= 0 And next_i <= image_count_limit - 1
                    next_i = next_i + up_down
                    If wheel_isLoop = 0 Then
                        If next_i >= 0 And next_i <= image_count_limit - 1 Then
                        Else
                            Exit While
                        End If
                    Else
                        If next_i < 0 Then
                            next_i = image_count_limit - 1
                        ElseIf next_i > image_count_limit - 1 Then
                            next_i = 0
                        End If
                        If next_i = first_i Then Exit While
                    End If
                    If image_list(next_i).invisible = 0 And image_list(next_i).url.Length > 0 Then Exit While
                End While

                If next_i >= 0 And next_i <= image_count_limit - 1 Then
                    If image_list(next_i).invisible = 0 Then
                        ret = next_i
                    End If
                End If
            End If
        End If

        Return ret
    End Function

    Private Sub 消去ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 消去ToolStripMenuItem.Click
        Call Form1.img_to_ng(correct_me_tag, 0)
    End Sub

    ''' <summary>
    ''' Returns the Tag after its index field is refreshed, or an empty string when Tag is missing
    ''' or has fewer than three "_|-" fields; callers splitting the empty result get one element and
    ''' skip their work.
    ''' </summary>
    Public Function correct_me_tag() As String
        Dim ret As String = ""
        If Me.Tag IsNot Nothing Then
            Dim List() As String = Split(Me.Tag.ToString, "_|-")
            If List.Length >= 3 Then

                Call search_Form3_image_list_index_and_Refresh_tag()

                ret = Me.Tag.ToString
            End If
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Makes the Tag's index match its URL: the stored index is kept if image_list at that slot
    ''' still has the same URL, else the first visible slot with that URL is used, else -1. The Tag
    ''' is rewritten either way, so "image2_|-7_|-U" becomes "image2_|-4_|-U" when slot 4 now holds
    ''' U. Before form3_start_ok is 1 the Tag is untouched and -1 returned.
    ''' </summary>
    Public Function search_Form3_image_list_index_and_Refresh_tag() As Integer
        Dim index As Integer = -1
        If form3_start_ok = 1 Then
            If Me.Tag IsNot Nothing Then
                Dim search_index As Integer = -1

                Dim List() As String = Split(Me.Tag.ToString, "_|-")
                If List.Length >= 3 Then
                    If IsNumeric(List(1)) Then
                        If Val(List(1)) >= 0 Then
                            search_index = Val(List(1))
                        End If
                    End If
                End If

                If search_index >= 0 Then
                    If List(2) <> image_list(search_index).url Then
                        search_index = -1
                    End If
                End If

                If search_index >= 0 Then
                    index = search_index
                Else
                    If image_list IsNot Nothing Then
                        For i = 0 To image_count_limit - 1
                            If image_list(i).url = List(2) And image_list(i).invisible = 0 Then
                                index = i
                                Exit For
                            End If
                        Next

                    End If
                End If
                Me.Tag = List(0) & "_|-" & index & "_|-" & List(2)
            End If
        End If
        Return index
    End Function

    ''' <summary>
    ''' Refreshes everything tied to the current item: the tooltip chosen by form3TooltipContents (1
    ''' post text, 2 number, 3 number and user ID, 4 number and file name), the eight overlay labels
    ''' when form3_ResText_ON is 1, and the caption. When the overlay is off or no item resolves,
    ''' all labels are emptied.
    ''' </summary>
    Public Sub set_tooltip()
        Dim title = ""
        Dim image_index As Integer = -1

        Dim html_foot As Integer = 0

        Try

            Dim tmp_list() As String
            Dim tmp_html As String = ""
            tmp_list = Split(correct_me_tag, "_|-")


            If tmp_list.Length >= 3 Then
                If IsNumeric(tmp_list(1)) Then
                    If Val(tmp_list(1)) >= 0 Then
                        image_index = Val(tmp_list(1))

                        Select Case form3TooltipContents
                            Case 1
                                tmp_html = image_list(image_index).ResText
                            Case 2
                                tmp_html = "【" & image_list(image_index).ResNumber & "】"
                            Case 3
                                tmp_html = "【" & image_list(image_index).ResNumber & "】" & vbCrLf & image_list(image_index).userID
                            Case 4
                                tmp_html = "【" & image_list(image_index).ResNumber & "】" & vbCrLf & Path.GetFileName(image_list(image_index).url)
                        End Select

                        tmp_html = tmp_html.Replace("[1000+]", "").TrimEnd

                        If form3_ResText_ON = 1 Then
                            Dim resText As String = image_list(Val(tmp_list(1))).ResText
                            ' Tabs become two full-width spaces and both CRLF and bare LF end up
                            ' as CRLF, so the line splitting in the highlight helpers sees a
                            ' single line-ending form.
                            resText = resText.Replace(vbTab, "　　")
                            resText = resText.Replace(vbCrLf, "[CRLF]").Replace(vbLf, "[CRLF]").Replace("[CRLF]", vbCrLf)
                            resText = resText.Replace("[1000+]", "").TrimEnd

                            ' A fixed bold gothic font is the fallback when form3_ResText_font
                            ' cannot be parsed; the failure is only logged.
                            Dim res_font = DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(System.Drawing.Font)).ConvertFromString("ＭＳ ゴシック, 10, style=Bold"), Drawing.Font)

                            Try
                                res_font = DirectCast(System.ComponentModel.TypeDescriptor.GetConverter(GetType(System.Drawing.Font)).ConvertFromString(form3_ResText_font), Drawing.Font)
                            Catch ex As Exception
                                log1write("【エラー】内蔵ビューアーに重ね合わせるフォント指定に失敗しました。" & ex.Message)
                            End Try

                            '画像パスをカット
                            resText = cut_image_url(resText)
                            ' All six shadow layers share one colour; only the main text and the
                            ' highlight layer differ.
                            LabelResTextHighLight.ForeColor = color_form3_ResTextHighLight
                            LabelResText.ForeColor = color_form3_ResText
                            LabelResTextShadow.ForeColor = color_form3_ResText_shadow
                            LabelResTextShadow2.ForeColor = color_form3_ResText_shadow
                            LabelResTextShadow3.ForeColor = color_form3_ResText_shadow
                            LabelResTextShadow4.ForeColor = color_form3_ResText_shadow
                            LabelResTextShadow5.ForeColor = color_form3_ResText_shadow
                            LabelResTextShadow6.ForeColor = color_form3_ResText_shadow

                            ' With highlighting on, the top label keeps the marked lines while the
                            ' main label blanks them to equal width, so the marked lines appear in
                            ' the highlight colour over the gap.
                            If ResTextHighLight_ON = 1 Then
                                LabelResTextHighLight.Text = edit_rtext_for_highlight(resText)
                            Else
                                LabelResTextHighLight.Text = ""
                            End If
                            LabelResTextHighLight.Font = res_font

                            LabelResText.Text = resText
                            LabelResText.Font = res_font
                            If ResTextHighLight_ON = 1 Then
                                LabelResText.Text = edit_rtext_for_highlight2(resText)
                            End If

                            LabelResTextShadow.Text = resText
                            LabelResTextShadow.Font = res_font
                            LabelResTextShadow2.Text = resText
                            LabelResTextShadow2.Font = res_font
                            LabelResTextShadow3.Text = resText
                            LabelResTextShadow3.Font = res_font
                            LabelResTextShadow4.Text = resText
                            LabelResTextShadow4.Font = res_font
                            LabelResTextShadow5.Text = resText
                            LabelResTextShadow5.Font = res_font
                            LabelResTextShadow6.Text = resText
                            LabelResTextShadow6.Font = res_font

                            html_foot = 1
                        End If

                        ' The caption becomes the URL's file name, or the whole URL when that is
                        ' empty; with no item it falls back to the default caption that
                        ' F_window_location_set searches for.
                        title = Path.GetFileName(image_list(Val(tmp_list(1))).url)
                        If title.Length = 0 Then
                            title = image_list(Val(tmp_list(1))).url
                        End If
                    End If
                End If
            End If

            If html_foot = 0 Then
                LabelResTextHighLight.Text = ""
                LabelResText.Text = ""
                LabelResTextShadow.Text = ""
                LabelResTextShadow2.Text = ""
                LabelResTextShadow3.Text = ""
                LabelResTextShadow4.Text = ""
                LabelResTextShadow5.Text = ""
                LabelResTextShadow6.Text = ""
            End If

            ToolTip1.SetToolTip(LabelResTextHighLight, tmp_html)
        Catch ex As Exception
            log1write("【エラー】set_tooltip内でエラーが発生しました。i=" & image_index.ToString & " " & ex.Message)
        End Try

        If title.Length > 0 Then
            Me.Text = title
        Else
            If Me.Text <> "画像 ImageInClip" Then
                Me.Text = "画像 ImageInClip"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the highlight label text from the same lines as the main text: lines before the first
    ''' one starting with "■ " and ending with "." become empty, and with a "========" block, lines
    ''' from the last separator line to the end become equal-width blanks. Returns "" when no marker
    ''' line exists or nothing visible remains; keeping every line keeps rows aligned with the main
    ''' label.
    ''' </summary>
    Private Function edit_rtext_for_highlight(html As String) As String
        Dim from_res As Integer = 0
        ' Both patterns must be found past position 0: a CRLF directly before "========", and
        ' "========" followed by an empty line.
        If html.IndexOf(vbCrLf & "========") > 0 And html.IndexOf("========" & vbCrLf & vbCrLf) > 0 Then
            from_res = 1
        End If

        Dim tmp_list() As String
        Dim tmp_str As String
        Dim img_flag As Integer
        Dim i As Integer

        img_flag = 0
        tmp_list = Split(html, vbCrLf)
        For i = 0 To tmp_list.Length - 1
            If tmp_list(i).IndexOf("■ ") = 0 And tmp_list(i).LastIndexOf(".") = tmp_list(i).Length - 1 Then
                img_flag = 1
                Exit For
            Else
                tmp_list(i) = ""
            End If
        Next
        If img_flag = 1 Then
            If from_res = 1 Then
                For i = tmp_list.Length - 1 To 0 Step -1
                    If tmp_list(i).IndexOf("========") = 0 Then
                        tmp_list(i) = LenB_replace(tmp_list(i))
                        Exit For
                    Else
                        tmp_list(i) = LenB_replace(tmp_list(i))
                    End If
                Next
            End If
            tmp_str = String.Join(vbCrLf, tmp_list)
            If tmp_str.Trim.Length > 0 Then
                html = tmp_str
            Else
                html = ""
            End If
        Else
            html = ""
        End If
        Return html
    End Function

    ''' <summary>
    ''' Builds the main label text: from the first "■ ... ." line up to, not including, the next
    ''' line starting with "========", each line becomes equal-width blanks, leaving room for the
    ''' highlight layer. Without a marker line the text comes back unchanged.
    ''' </summary>
    Private Function edit_rtext_for_highlight2(html As String) As String
        Dim i As Integer
        Dim tmp_list() As String
        Dim tmp_str As String
        Dim img_start As Integer

        img_start = -1
        tmp_list = Split(html, vbCrLf)
        For i = 0 To tmp_list.Length - 1
            If tmp_list(i).IndexOf("■ ") = 0 And tmp_list(i).LastIndexOf(".") = tmp_list(i).Length - 1 Then
                img_start = i
                Exit For
            End If
        Next
        If img_start >= 0 Then
            For i = img_start To tmp_list.Length - 1
                If tmp_list(i).IndexOf("========") = 0 Then
                    Exit For
                Else
                    tmp_list(i) = LenB_replace(tmp_list(i))
                End If
            Next
            tmp_str = String.Join(vbCrLf, tmp_list)
            html = tmp_str
        End If
        Return html
    End Function

    ''' <summary>
    ''' Returns blanks of the same display width: a character whose Asc value is 0 to 255 becomes a
    ''' half-width space and any other a full-width space, so "aあ" gives one half-width and one
    ''' full-width space.
    ''' </summary>
    Private Function LenB_replace(str As String) As String
        Dim ret = ""

        If str.Length > 0 Then
            Dim i As Integer
            For i = 0 To str.Length - 1
                Dim ch = str.Substring(i, 1)
                If 0 <= Asc(ch) And Asc(ch) <= 255 Then
                    ret = ret & " "
                Else
                    ret = ret & "　"
                End If
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Shortens the 50-character rule lines to suit the font size, normalises line endings, and
    ''' deletes each stretch of text from "ttp", with any leading h, to the end of its line,
    ''' dropping lines that held only a link. On error the text processed so far is returned.
    ''' </summary>
    Private Function cut_image_url(html As String) As String

        Try

            ' The size is the second comma-separated field of form3_ResText_font; a missing or
            ' non-positive size leaves the rules as they are.
            Dim font_parts() = form3_ResText_font.Split(",")
            If font_parts.Length >= 2 Then
                If Val(font_parts(1)) > 0 Then
                    If html.IndexOf("--------------------------------------------------") >= 0 Or html.IndexOf("==================================================") >= 0 Then
                        Dim hasen As String = ""
                        Dim hassen As String = ""
                        Dim i As Integer

                        ' Shortens the 50-char rule lines as the font grows: rule_length =
                        ' 50 − size + 5, at least 10, giving rule_length − 1 characters. Size 10
                        ' gives 44 dashes, and size 60 gives 9.
                        Dim rule_length As Integer = 50 - Val(font_parts(1)) + 5
                        If rule_length < 10 Then rule_length = 10

                        For i = 1 To rule_length - 1
                            hasen = hasen & "-"
                            hassen = hassen & "="
                        Next

                        html = html.Replace("--------------------------------------------------", hasen)
                        html = html.Replace("==================================================", hassen)
                    End If
                End If
            End If

            html = html.Replace(vbCrLf, "[:CRLF:]").Replace(vbLf, vbCrLf).Replace("[:CRLF:]", vbCrLf)
            ' The leading "[" shields original leading whitespace from the Trim below and is
            ' removed again by Substring(1); the appended CRLF gives a link on the last line an
            ' ending to match.
            html = "[" & html & vbCrLf
            ' Each match stops at the first CR or LF, so on a CRLF line it takes the CR and leaves
            ' the LF after the marker. For "abc", CRLF, then a line holding only a link, the text
            ' becomes "[abc", CRLF, marker, LF; removing marker plus LF leaves "[abc" and CRLF,
            ' and trimming gives "abc".
            html = System.Text.RegularExpressions.Regex.Replace(html, "h*?ttp.*?[\r\n]", "[:URL:]")

            html = html.Replace("[:URL:]" & vbLf, "")
            ' A link following other text on its line is removed while that text and the line
            ' break stay.
            html = html.Replace("[:URL:]", "")               ' 一致する場合は行を削除

            If html.Length > 1 Then html = html.Trim.Substring(1)

        Catch ex As Exception
            log1write("【エラー】cut_image_url内でエラーが発生しました。" & ex.Message)
        End Try

        Return html
    End Function
    Private Sub 画像のURLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 画像のURLToolStripMenuItem.Click

        Dim url As String = ""
        Dim tmp_list() As String
        ' Reads the index straight from Me.Tag, without the refresh correct_me_tag performs, and
        ' copies the URL stored at that slot; a clipboard failure is logged.
        tmp_list = Split(Me.Tag.ToString, "_|-")

        If tmp_list.Length >= 3 Then
            If IsNumeric(tmp_list(1)) Then
                If Val(tmp_list(1)) >= 0 Then
                    url = image_list(Val(tmp_list(1))).url

                    Try
                        Clipboard.SetText(url)
                        Form1.show_warning("クリップボードへコピーしました", 0) ' 一時的に表示するだけ
                        labelWarning_timer = labelWarningDuration
                        LabelWarning.Text = "クリップボードへコピーしました"
                    Catch ex As Exception
                        log1write("【エラー】クリップボードへコピーに失敗しました。" & ex.Message)
                        Exit Sub
                    End Try
                End If
            End If
        End If

    End Sub

    Private Sub PictureBox1_MouseHover(sender As Object, e As EventArgs) Handles PictureBox1.MouseHover
        Call Me.TopResText_MouseHover(sender, e)
    End Sub

    ''' <summary>
    ''' Moving the window counts as activity under the same conditions as resizing.
    ''' </summary>
    Private Sub Form3_Move(sender As Object, e As EventArgs) Handles Me.Move
        If form3_start_ok = 1 Then
            If Me.Visible And Me.WindowState <> FormWindowState.Minimized Then
                form3CloseSec_utime = time2unix(Now)
            End If
        End If
    End Sub

    Private Sub 再読込ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 再読込ToolStripMenuItem.Click
        ' Re-checks the tag and asks Form1 to reload the item; nothing happens when correct_me_tag
        ' returns empty.
        Dim tmp_tag As String = correct_me_tag()
        If tmp_tag.Length > 0 Then
            Form1.Reload_Image(tmp_tag)
        End If
    End Sub

    Private Sub LabelResText_MouseClick(sender As Object, e As MouseEventArgs) Handles LabelResText.MouseClick
        Call Me.TopResText_MouseClick(sender, e)
    End Sub

    Private Sub LabelResText_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LabelResText.MouseDoubleClick
        Call Me.TopResText_MouseDoubleClick(sender, e)
    End Sub

    Private Sub LabelResText_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelResText.MouseDown
        Call Me.TopResText_MouseDown(sender, e)
    End Sub

    Private Sub LabelResText_MouseHover(sender As Object, e As EventArgs) Handles LabelResText.MouseHover
        Call Me.TopResText_MouseHover(sender, e)
    End Sub

    Private Sub LabelResText_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelResText.MouseMove
        Call Me.TopResText_MouseMove(sender, e)
    End Sub

    Private Sub 重なるレスを表示非表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 重なるレスを表示非表示ToolStripMenuItem.Click
        Call MouceClickedSelect(7)
    End Sub

    Private Sub レス内容をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles レス内容をコピーToolStripMenuItem.Click
        ' Copies the item's post text to the clipboard as stored, without the overlay processing.
        Dim tmp_list As String() = Split(correct_me_tag, "_|-")

        If tmp_list.Length >= 3 Then
            If IsNumeric(tmp_list(1)) AndAlso Val(tmp_list(1)) >= 0 Then
                Dim copy_text = image_list(Val(tmp_list(1))).ResText
                Try
                    Clipboard.SetText(copy_text)
                    Form1.show_warning("クリップボードへコピーしました", 0) ' 一時的に表示するだけ
                    labelWarning_timer = labelWarningDuration
                    LabelWarning.Text = "クリップボードへコピーしました"
                Catch ex As Exception
                    log1write("【エラー】クリップボードへコピーに失敗しました。" & ex.Message)
                    Exit Sub
                End Try
            End If
        End If
    End Sub

    Private Sub これにレスToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles これにレスToolStripMenuItem.Click
        ' Builds an anchor token from the item's post number and thread number, URL-encodes it and
        ' sends it as a query value to a web endpoint on the local machine through
        ' SendWEBRequestTextAsync3.
        Dim tmp_list As String() = Split(correct_me_tag, "_|-")
        If tmp_list.Length >= 3 Then
            If IsNumeric(tmp_list(1)) AndAlso Val(tmp_list(1)) >= 0 Then
                Dim thread_number = image_list(Val(tmp_list(1))).ThreadNumber_str
                Dim res_number = image_list(Val(tmp_list(1))).ResNumber
                Dim s = "[TvtComment_anchor_" & res_number.ToString & "_" & thread_number & "]"
                SendWEBRequestTextAsync3("http://127.0.0.1:40033/WI_AnchorNumber.html?temp=" & System.Web.HttpUtility.UrlEncode(s))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared click handler for the picture box and the two top labels: left and right buttons use
    ''' the short action set of MoucePictureClickedSelect, middle and the side buttons the full set
    ''' of MouceClickedSelect, each chosen by its own setting.
    ''' </summary>
    Private Sub TopResText_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            Call MoucePictureClickedSelect(form3RightClicked_do)
        ElseIf e.Button = MouseButtons.Left Then
            Call MoucePictureClickedSelect(form3LeftClicked_do)
        ElseIf e.Button = MouseButtons.Middle Then
            Call MouceClickedSelect(form3MiddleClicked_do)
        ElseIf e.Button = MouseButtons.XButton1 Then
            Call MouceClickedSelect(form3XButton1Clicked_do)
        ElseIf e.Button = MouseButtons.XButton2 Then
            Call MouceClickedSelect(form3XButton2Clicked_do)
        End If
    End Sub

    Private Sub TopResText_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' A double-click runs whichever MouceClickedSelect action form3DoubleClicked_do names.
        Call MouceClickedSelect(form3DoubleClicked_do)
    End Sub

    Private Sub TopResText_MouseDown(sender As Object, e As MouseEventArgs)
        ' Records the press point in the sender's client coordinates; both window dragging and
        ' text scrolling measure from it.
        If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            Me.mousePoint = New Drawing.Point(e.X, e.Y)
        End If
    End Sub

    Private Sub TopResText_MouseHover(sender As Object, e As EventArgs)
        ' Hovering counts as activity, like moving or resizing the window.
        form3CloseSec_utime = time2unix(Now)
    End Sub

    Private Sub TopResText_MouseMove(sender As Object, e As MouseEventArgs)
        ' With form3_drag_on 1 a left drag moves the window; otherwise it scrolls the overlay by
        ' the vertical distance from the press point, under the same floor as wheel scrolling.
        If form3_drag_on = 1 Then
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                Me.Left = Me.Left + (e.X - Me.mousePoint.X)
                Me.Top = Me.Top + (e.Y - Me.mousePoint.Y)
            End If
        Else
            If (e.Button And MouseButtons.Left) = MouseButtons.Left Then

                '重なり回避コード 上下スクロール時の文字が重なり合う問題を回避
                If LabelResTextShadow6.Text.Length > 0 Then
                    Call C_Win32_MouseKey.BeginControlUpdate(PictureBox1)            '重なり回避　pictureboxに対して実行で配下のコントロールへ効果
                    Dim scroll_weight As Double = 1.0
                    Dim up_down As Integer = Int((e.Y - mousePoint.Y) * scroll_weight)

                    '20200515add
                    If LabelResTextShadow6.Top + up_down < Me.LabelResText_start_top Then
                    Else
                        LabelResTextShadow6.Top = LabelResTextShadow6.Top + up_down

                    End If

                    Call C_Win32_MouseKey.EndControlUpdate(PictureBox1)              '重なり回避 描画回復
                End If
            End If
        End If
    End Sub

    Private Sub LabelResTextHighLight_MouseClick(sender As Object, e As MouseEventArgs) Handles LabelResTextHighLight.MouseClick
        Call Me.TopResText_MouseClick(sender, e)
    End Sub

    Private Sub LabelResTextHighLight_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LabelResTextHighLight.MouseDoubleClick
        Call Me.TopResText_MouseDoubleClick(sender, e)
    End Sub

    Private Sub LabelResTextHighLight_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelResTextHighLight.MouseDown
        Call Me.TopResText_MouseDown(sender, e)
    End Sub

    Private Sub LabelResTextHighLight_MouseHover(sender As Object, e As EventArgs) Handles LabelResTextHighLight.MouseHover
        Call Me.TopResText_MouseHover(sender, e)
    End Sub

    Private Sub LabelResTextHighLight_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelResTextHighLight.MouseMove
        Call Me.TopResText_MouseMove(sender, e)
    End Sub

    Private Sub タイトルバーの表示非表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles タイトルバーの表示非表示ToolStripMenuItem.Click
        ' Flips show_titlebar_form3 and applies it at once; F_window_location_set reads the same
        ' flag at load.
        If show_titlebar_form3 = 1 Then
            show_titlebar_form3 = 0
            Call F_hidden_titlebar()
        Else
            show_titlebar_form3 = 1
            Call F_show_titlebar()
        End If
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' Keeps the menu check mark in step with show_titlebar_form3 each time the menu opens.
        If show_titlebar_form3 = 1 Then
            タイトルバーの表示非表示ToolStripMenuItem.Checked = True
        Else
            タイトルバーの表示非表示ToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub 保存先を開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 保存先を開くToolStripMenuItem.Click
        ' Opens, through the shell, the folder of the last saved picture, or else the normal save
        ' folder, or else the savefiles folder, creating that one if missing.
        Dim save_path As String = ""

        If last_savePicture_path.Length = 0 Then
            '最後に保存した保存パスが無いならデフォルトの保存パスへ
            save_path = SaveFolder_path
            If save_path.Length = 0 Then
                save_path = path_s2z("savefiles")
                If folder_exist(save_path) <= 0 Then MkDir(save_path)
            End If
        Else
            '最後に保存した保存パスへ
            save_path = Path.GetDirectoryName(last_savePicture_path)
        End If

        Try
            Process.Start(save_path)
        Catch ex As Exception
            log1write("【エラー】保存先を開くでエラーが発生しました。" & save_path & " " & ex.Message)
            Exit Sub
        End Try

    End Sub

End Class
