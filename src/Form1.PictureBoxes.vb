' Lays out a grid of picture boxes, with a caption label and tooltip for each, on the form, and
' recomputes that grid when its dimensions change. It also turns raw mouse presses into single,
' double and other-button clicks, using millisecond timestamps and the Timer2 tick, and puts
' images queued by other threads into the boxes. For each entry of image_list it refreshes reply
' text by polling a local HTTP endpoint. The _PictureBox, _Label and _ToolTip arrays are indexed
' by box position and image_list entries refer to them through PictureBoxIndex. init_PictureBoxs
' must run before any other routine here touches those arrays.
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the trimmed input cut just before its first space or first character that takes two
    ''' bytes in code page 932. For example, "abc def" gives "abc". If the cut part ends in "=", "?"
    ''' or "/", the whole trimmed string is returned instead. Input with no such character is
    ''' returned trimmed.
    ''' </summary>
    Public Function pickup_until_first_zenkaku(ByVal s As String) As String
        Dim Buffer As String = s.Trim
        s = s.Trim
        Dim ret_idx As Integer = -1
        Dim ss As String = ""
        If s.Length > 0 Then
            For ii As Integer = 0 To s.Length - 1
                ss = s.Substring(ii, 1)
                If ss = " " Then
                    ret_idx = ii
                    Exit For
                End If
                ' Code page 932 is the Japanese double-byte encoding, so a count of 2 marks a
                ' full-width character.
                If System.Text.Encoding.GetEncoding(932).GetByteCount(ss) = 2 Then
                    ret_idx = ii
                    Exit For
                End If
            Next
        End If
        ' When the very first character stops the scan, ret_idx is 0, so Buffer becomes empty and
        ' is returned empty.
        If ret_idx >= 0 Then
            Buffer = s.Substring(0, ret_idx).Trim
            If Buffer.Length > 0 Then
                Dim seikei2 As String = Buffer.Substring(Buffer.Length - 1, 1)
                ' A cut ending in one of these characters looks like an unfinished URL query or
                ' path, so the full text is kept rather than truncated.
                If seikei2 = "=" Or seikei2 = "?" Or seikei2 = "/" Then
                    Buffer = s
                End If
            End If
        End If
        Return Buffer
    End Function

    ''' <summary>
    ''' Assigns ForeColor only when it differs, so repeated calls with the same color leave the
    ''' label untouched.
    ''' </summary>
    Private Sub set_label_color(ByVal image_list_idx As Integer, ByVal color1 As Color)
        If _Label(image_list_idx).ForeColor <> color1 Then
            _Label(image_list_idx).ForeColor = color1
        End If
    End Sub

    ''' <summary>
    ''' Resets ResText_utime to 0 for every image_list entry that shares the thread and reply number
    ''' of the given entry, and restores the normal font color on those labels. An index of -1 does
    ''' nothing.
    ''' </summary>
    Private Sub clear_add_anchored_info(ByVal image_list_idx As Integer)
        Dim utime As Integer = time2unix(Now)
        If image_list IsNot Nothing Then
            If image_list_idx >= 0 Then
                Dim ThreadNumber_str As String = image_list(image_list_idx).ThreadNumber_str
                Dim ResNumber As Integer = image_list(image_list_idx).ResNumber
                For ii As Integer = 0 To image_list.Length - 1
                    ' The loop index ii is an image_list index, and it is passed as is to
                    ' set_label_color as the _Label index.
                    If image_list(ii).ThreadNumber_str = ThreadNumber_str And image_list(ii).ResNumber = ResNumber Then
                        image_list(ii).ResText_utime = 0
                        Call set_label_color(ii, color_font)
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' refresh_anchor_doing is 1 while this runs and is set back to 0 at the end, including after a
    ''' caught exception. Each visible entry with a URL, Anchor_Search = 1, a thread string and a
    ''' positive reply number is refreshed from the local endpoint, with a 10 ms pause after each
    ''' one.
    ''' </summary>
    Private Sub refresh_anchor()
        refresh_anchor_doing = 1
        Dim utime As Integer = time2unix(Now)
        Try
            If image_list IsNot Nothing Then
                Dim read_html As String
                Dim ThreadNumber_str As String = ""
                Dim ResNumber As Integer = 0
                Dim ResText As String = ""
                Dim ResText_utime As Integer = 0
                Dim Anchor_Search As Integer = 1
                For ii As Integer = 0 To image_list.Length - 1
                    If image_list(ii).invisible = 0 And image_list(ii).url.Length > 0 And _
                        image_list(ii).Anchor_Search = 1 Then
                        If image_list(ii).ThreadNumber_str.Length > 0 And image_list(ii).ResNumber > 0 Then
                            ' If this entry has the same thread and reply as the last entry
                            ' handled, its cached text, flag and time are copied and no request is
                            ' made. Entries that fail the filters do not change the cache.
                            If image_list(ii).ThreadNumber_str = ThreadNumber_str And image_list(ii).ResNumber = ResNumber And image_list(ii).ResText.Length > 0 Then
                                image_list(ii).ResText = ResText
                                image_list(ii).Anchor_Search = Anchor_Search
                                image_list(ii).ResText_utime = ResText_utime
                                GoTo next_refresh_anchor
                            Else
                                ' The request returns plain text, or "failed" on failure. An empty
                                ' or "failed" reply leaves the entry unchanged.
                                read_html = get_html_by_webclient("http://127.0.0.1:40033/WI_search_anchor.html?temp=" + image_list(ii).ThreadNumber_str + "," + image_list(ii).ResNumber.ToString + "," + (get_anchor - 1).ToString + ",1,1", "UTF-8", "", 0)
                                Dim checked_range As Integer = 0
                                ' The "[1000+]" marker is stripped from the text, but it is
                                ' remembered so that searching stops for this entry further down.
                                If read_html.IndexOf("[1000+]") >= 0 Then
                                    checked_range = 1
                                    read_html = read_html.Replace("[1000+]", "").TrimEnd
                                End If
                                log1write("アンカーチェック " + image_list(ii).ThreadNumber_str + "-" + image_list(ii).ResNumber.ToString)
                                If read_html.Trim.Length > 0 And read_html.Trim <> "failed" Then
                                    ' The text counts as changed when its length without spaces
                                    ' grows by more than 15, or when it differs at all.
                                    If ((read_html.Replace(" ", "").Trim.Length - image_list(ii).ResText.Replace(" ", "").Trim.Length) > 15) Or image_list(ii).ResText <> read_html Then
                                        If debug_mode > 0 Then
                                            log1write("■image_list index=" + ii.ToString)
                                            log1write("■PictureBoxIndex=" & image_list(ii).PictureBoxIndex)
                                            log1write("1--------" + vbCrLf + image_list(ii).ResText)
                                            log1write("2--------" + vbCrLf + read_html)
                                        End If
                                        log1write("【アンカー】" + image_list(ii).ThreadNumber_str _
                                            + " 【" + image_list(ii).ResNumber.ToString _
                                            + "】のアンカーを更新しました")
                                        ' Keeps the old title, taken from between "■ " and
                                        ' ".\r\n", in place of the placeholder title line when the
                                        ' new text has only the placeholder.
                                        Dim newThreadTitle As String = Instr_pickup(image_list(ii).ResText, "■ ", "." + vbCrLf, 0, Integer.MaxValue).trim
                                        If newThreadTitle.Length > 0 And read_html.IndexOf("■ スレタイ不明.") >= 0 Then
                                            read_html = read_html.Replace("■ スレタイ不明." + vbCrLf, "■ " + newThreadTitle + "." + vbCrLf)
                                        End If
                                        Dim update_anchor_info As Integer = 0
                                        Dim check_resText As String = image_list(ii).ResText
                                        ' This comparison runs after the title substitution, so a
                                        ' change that is only the placeholder does not by itself
                                        ' count as an update.
                                        If image_list(ii).ResText <> read_html Then
                                            update_anchor_info = 1
                                        End If
                                        image_list(ii).ResText = read_html
                                        ' When the old text held more than 5 non-space characters,
                                        ' a ">>" after the "=======" separator in the new text
                                        ' also counts as an update.
                                        If check_resText.Replace(" ", "").Trim.Length > 5 Then
                                            Dim p As Integer
                                            p = image_list(ii).ResText.IndexOf("=======================")
                                            If p > 0 Then
                                                p = image_list(ii).ResText.IndexOf(">>", p)
                                            End If
                                            If p > 0 Then
                                                update_anchor_info = 1
                                            End If
                                        End If
                                        If update_anchor_info = 1 Then
                                            ' A nonzero ResText_utime marks when new reply text
                                            ' arrived; clear_add_anchored_info resets it to 0.
                                            image_list(ii).ResText_utime = utime
                                            If debug_mode > 0 Then
                                                log1write("■アンカー情報を更新しました")
                                            End If
                                        End If
                                    ElseIf (utime - image_list(ii).ResText_utime) > 43200 And image_list(ii).ResText_utime > 0 Then
                                        ' An unchanged text whose last update is more than 43200
                                        ' seconds (12 hours) old stops further searching. Entries
                                        ' with ResText_utime 0 are never stopped by this rule.
                                        image_list(ii).Anchor_Search = 0
                                    End If
                                    If checked_range = 1 And read_html <> "failed" Then
                                        image_list(ii).Anchor_Search = 0
                                    End If
                                End If
                            End If
                            ' Caches this entry's result so that the next matching entry can reuse
                            ' it at the check above.
                            ThreadNumber_str = image_list(ii).ThreadNumber_str
                            ResNumber = image_list(ii).ResNumber
                            ResText = image_list(ii).ResText
                            Anchor_Search = image_list(ii).Anchor_Search
                            ResText_utime = image_list(ii).ResText_utime
                            System.Threading.Thread.Sleep(10)
                        End If
                    End If
next_refresh_anchor:
                Next
            End If
        Catch ex As Exception
            log1write("【エラー】refresh_anchor内でエラーが発生しました。" + ex.Message)
        End Try
        refresh_anchor_doing = 0
    End Sub

    Private Function make_ResText(ByVal ResNumber As Integer, ByVal userID As String, ByVal ResText As String) As String
        Dim seikei As String = "【" + ResNumber.ToString + "】" + "　　　" + userID + vbCrLf + ResText
        If ResText.IndexOf("[<<]" + vbCrLf) > 0 Then
            Dim spl() As String = Split(ResText, "[<<]" + vbCrLf)
            If spl.Length = 2 Then
                seikei = spl(0) + vbCrLf + "--------------------------------------------------" + vbCrLf + vbCrLf
                seikei = seikei + "【" + ResNumber.ToString + "】" + "　　　" + userID + vbCrLf + spl(1)
            End If
        End If
        Return seikei
    End Function

    ''' <summary>
    ''' Creates image_count_limit boxes, labels and tooltips and wires their events. Each call adds
    ''' new controls and adds the redirect handlers again to all controls, so it is meant to run
    ''' once.
    ''' </summary>
    Private Sub init_PictureBoxs()

        ReDim _PictureBox(image_count_limit - 1)
        ReDim _Label(image_count_limit - 1)

        ReDim _ToolTip(image_count_limit - 1)

        ReDim _PictureBox_imageURL(image_count_limit - 1)

        Dim x As Integer = 0
        Dim y As Integer = 0

        Dim yy As Integer = 0
        For ii As Integer = 0 To image_count_limit - 1
            _PictureBox_imageURL(ii) = ""
            ' Row is the floor of ii/column_count and x is the column. With column_count 4 and ii
            ' 9, yy = 2 and 9 Mod 8 = 1, so x = 1.
            yy = Int(ii / column_count)
            If yy > 0 Then
                x = (ii Mod (yy * column_count))
            Else
                x = ii
            End If
            _PictureBox(ii) = New PictureBox
            ' MouseClicked reads the box index from the digits between "image" and the first "_|-"
            ' of this name.
            _PictureBox(ii).Name = "image" + ii.ToString + "_|--1_|-"
            _PictureBox(ii).Visible = False
            _PictureBox(ii).Enabled = True
            _PictureBox(ii).Location = New Point((x * imagebox_width) + margin_left, (yy * imagebox_height) + margin_top)
            _PictureBox(ii).Size = New Size(image_width, image_height)
            _PictureBox(ii).SizeMode = PictureBoxSizeMode.Zoom
            _PictureBox(ii).WaitOnLoad = False
            Me.Controls.Add(_PictureBox(ii))

            AddHandler _PictureBox(ii).MouseDown, AddressOf MouseDownPicture
            AddHandler _PictureBox(ii).MouseUp, AddressOf MouseUpPicture

            ' ラベル配置
            _Label(ii) = New Label
            _Label(ii).Name = "image" + ii.ToString
            _Label(ii).AutoSize = False
            _Label(ii).Font = New Font(_Label(ii).Font.Name, font_size)
            _Label(ii).ForeColor = color_font
            ' The label fills the part of each grid cell below the image, so its height is
            ' imagebox_height minus image_height.
            _Label(ii).Size = New Size(image_width, imagebox_height - image_height)
            _Label(ii).Location = New Point((imagebox_width * x) + margin_left, image_height + (imagebox_height * yy) + margin_top)
            _Label(ii).TextAlign = ContentAlignment.TopCenter
            _Label(ii).BringToFront()
            _Label(ii).Visible = False
            Me.Controls.Add(_Label(ii))

            _ToolTip(ii) = New ToolTip
            _ToolTip(ii).InitialDelay = 500
            _ToolTip(ii).ReshowDelay = 500
            _ToolTip(ii).AutoPopDelay = 10000
            _ToolTip(ii).ShowAlways = True
            ' The tag holds the box index so that ToolTip_popup can find the matching image_list
            ' entry.
            _ToolTip(ii).Tag = ii.ToString
            AddHandler _ToolTip(ii).Popup, AddressOf ToolTip_popup
        Next

        ' Runs over every control on the form at this point, including the boxes and labels just
        ' added, except those named "Form1" or containing "LabelBorder".
        For Each objcontrol As Control In Me.Controls
            If objcontrol.Name <> "Form1" And objcontrol.Name.IndexOf("LabelBorder") < 0 Then
                AddHandler objcontrol.MouseMove, AddressOf RedirectMouseMove
                AddHandler objcontrol.MouseDown, AddressOf RedirectMouseDown
            End If
        Next

    End Sub

    ''' <summary>
    ''' Clears the new-reply state of the image whose box raised the tooltip. A box with no
    ''' image_list entry gives -1, which clear_add_anchored_info ignores.
    ''' </summary>
    Private Sub ToolTip_popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs)
        Dim strTag As String = CType(sender, ToolTip).Tag & ""
        Dim image_list_idx As Integer
        If strTag.Length > 0 Then
            Dim idx As Integer = Val(strTag)
            image_list_idx = -1
            If image_list IsNot Nothing Then
                For ii As Integer = 0 To image_list.Length - 1
                    If image_list(ii).PictureBoxIndex = idx Then
                        image_list_idx = ii
                        Exit For
                    End If
                Next
            End If
            Call clear_add_anchored_info(image_list_idx)
        End If
    End Sub

    ''' <summary>
    ''' A left press does not act at once. If it comes within singleClick_ms of the last press and
    ''' within 15 pixels on both axes, it is a double click. Otherwise it is stored as a pending
    ''' single click for Timer2_Tick to fire. Other buttons cancel any pending click and are handled
    ''' at once.
    ''' </summary>
    Private Sub MouseDownPicture(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim dd As DateTime = Now
            ' Appends the zero-padded milliseconds to the Unix seconds, which equals seconds*1000
            ' + ms. For example, 100 s and 7 ms give "100007", that is 100007.
            Dim utm As Long = Long.Parse(time2unix(dd).ToString + dd.Millisecond.ToString("D3"))
            Dim x As Integer = System.Windows.Forms.Cursor.Position.X
            Dim y As Integer = System.Windows.Forms.Cursor.Position.Y
            If utm - last_click_utm < singleClick_ms Then
                Dim s As Integer = 1
                If Math.Abs(x - last_click_x) > 15 Then
                    s = 0
                End If
                If Math.Abs(y - last_click_y) > 15 Then
                    s = 0
                End If
                If s = 1 Then
                    last_click_do = 0
                    MouseDoubleClicked(sender, e)
                Else
                    ' A fast second press too far from the first starts a new pending click
                    ' instead of forming a double click.
                    last_click_utm = utm
                    last_click_sender = sender
                    last_click_e = e
                    last_click_do = 1
                End If
                last_click_x = x
                last_click_y = y
            Else
                last_click_utm = utm
                last_click_sender = sender
                last_click_e = e
                last_click_x = x
                last_click_y = y
                last_click_do = 1
            End If
        Else
            last_click_do = 0
            If e.Button = Windows.Forms.MouseButtons.Right Then
                MouseClicked(sender, e)
            ElseIf e.Button = Windows.Forms.MouseButtons.Middle Then
                MouseClicked(sender, e)
            ElseIf e.Button = Windows.Forms.MouseButtons.XButton1 Then
                MouseClicked(sender, e)
            ElseIf e.Button = Windows.Forms.MouseButtons.XButton2 Then
                MouseClicked(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records when the button is released, unless the press is older than the window plus a
    ''' margin. In that case the press counts as a hold and the pending click is dropped.
    ''' </summary>
    Private Sub MouseUpPicture(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim dd As DateTime = Now
        Dim utm As Long = Long.Parse(time2unix(dd).ToString + dd.Millisecond.ToString("D3"))
        ' The margin is a tenth of the window, with a minimum of 25. A window of 300 gives 330 ms;
        ' a window of 200 gives 20, raised to 25, so 225 ms.
        Dim t As Long = singleClick_ms \ 10
        If t < 25 Then
            t = 25
        End If
        If utm - last_click_utm > singleClick_ms + t Then
            last_click_do = 0
        Else
            last_clickUp_utm = utm
        End If
    End Sub


    ''' <summary>
    ''' Fires the pending single click only after the double-click window has passed without a
    ''' second press, and only if a release was recorded after the press. The tick then applies
    ''' queued images.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer2.Tick
        Dim dd As DateTime
        Dim utm As Long
        Dim ii As Integer
        If last_click_do = 1 Then
            dd = Now
            utm = Long.Parse(time2unix(dd).ToString + dd.Millisecond.ToString("D3"))
            If utm - last_click_utm > singleClick_ms Then
                ' If no release has come yet, the click stays pending. MouseUpPicture then either
                ' records a late release, within the margin, for a later tick, or cancels the
                ' click.
                If last_clickUp_utm > last_click_utm Then
                    last_click_do = 0
                    MouseClicked(last_click_sender, last_click_e)
                End If
            End If
        End If
        ' Timer2 takes from the queue that the download threads fill, under the same lock.
        SyncLock Me
            If PictureBox_exchange_cues IsNot Nothing Then
                For ii = 0 To PictureBox_exchange_cues.Length - 1
                    If PictureBox_exchange_cues(ii).deleted = 0 Then
                        If PictureBox_exchange_cues(ii).img IsNot Nothing Then
                            Try
                                ' The old image is disposed only after the box has been given the
                                ' new one, so the box never shows a disposed image.
                                Dim img2 As Image = _PictureBox(PictureBox_exchange_cues(ii).idx).Image
                                _PictureBox(PictureBox_exchange_cues(ii).idx).Image = PictureBox_exchange_cues(ii).img
                                If img2 IsNot Nothing Then
                                    img2.Dispose()
                                End If
                            Catch ex As Exception
                                log1write("【エラー】ダウンロード画像の表示に失敗しました。" + ex.Message)
                            End Try
                        End If
                        TvtComment_running = 1
                        ' Handled entries are only flagged, not removed, and flagged entries are
                        ' skipped on later ticks.
                        PictureBox_exchange_cues(ii).deleted = 1
                    End If
                Next
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Parses the sending box's name into its index and its third field. A name with fewer than
    ''' three fields, or a non-numeric index, is ignored. The right button opens the context menu;
    ''' the other buttons run the action configured for them.
    ''' </summary>
    Private Sub MouseClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim s As String = CType(sender, PictureBox).Name
        '["image" + idx.tostring, sourceURL,additional_search_words.tostring,raw_URL]
        Dim s2() As String = Split(s, puStrs(0))
        If s2.Length >= 3 Then
            Dim s3 As String = Instr_pickup(s, "image", "_|-", 0, Integer.MaxValue)
            If IsNumeric(s3) Then
                Dim idx As Integer = Val(s3)
                Dim fname As String = Path.GetFileName(s2(2))
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    ContextMenuStrip2.Show()
                    Dim pos As Point = System.Windows.Forms.Control.MousePosition
                    ContextMenuStrip2.Top = pos.Y
                    ContextMenuStrip2.Left = pos.X
                    ContextMenuStrip2.Tag = s
                    ' The save menu items get "index_|-file name_|-third field", with the file
                    ' name taken from the third field as a path.
                    FileSave.Tag = idx & "_|-" & fname & "_|-" & s2(2)
                    FileSaveAs.Tag = idx & "_|-" & fname & "_|-" & s2(2)
                ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                    log1write(s + "がシングルクリックされました")
                    MouceClickedSelect(s, ImageSingleClicked_do)
                ElseIf e.Button = Windows.Forms.MouseButtons.Middle Then
                    MouceClickedSelect(s, ImageMiddleClicked_do)
                ElseIf e.Button = Windows.Forms.MouseButtons.XButton1 Then
                    MouceClickedSelect(s, ImageXButton1Clicked_do)
                ElseIf e.Button = Windows.Forms.MouseButtons.XButton2 Then
                    MouceClickedSelect(s, ImageXButton2Clicked_do)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Skips the name parsing that MouseClicked does and passes the raw box name with the
    ''' double-click action.
    ''' </summary>
    Private Sub MouseDoubleClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim s As String = CType(sender, PictureBox).Name
        log1write(s + "がダブルクリックされました")
        MouceClickedSelect(s, ImageDoubleClicked_do)
    End Sub

    ''' <summary>
    ''' Recomputes the grid dimensions and moves and resizes the existing boxes and labels with the
    ''' same cell formula as init_PictureBoxs. It needs those arrays to already hold
    ''' image_count_limit controls.
    ''' </summary>
    Public Sub Modify_ImageBoxs()
        Call Calc_ColumnRow_count()

        Dim x As Integer = 0
        Dim y As Integer = 0

        Dim yy As Integer = 0
        For ii As Integer = 0 To image_count_limit - 1
            yy = Int(ii / column_count)
            If yy > 0 Then
                x = (ii Mod (yy * column_count))
            Else
                x = ii
            End If
            _PictureBox(ii).Location = New Point((x * imagebox_width) + margin_left, (yy * imagebox_height) + margin_top)
            _PictureBox(ii).Size = New Size(image_width, image_height)

            ' ラベル配置
            _Label(ii).Font = New Font(_Label(ii).Font.Name, font_size)
            _Label(ii).Size = New Size(image_width, imagebox_height - image_height)
            _Label(ii).Location = New Point((imagebox_width * x) + margin_left, image_height + (imagebox_height * yy) + margin_top)
        Next

    End Sub


End Class
