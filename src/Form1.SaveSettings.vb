' Saves the window's position and size, plus a long list of user settings, to window_status.txt as
' Shift JIS text with one key and value per line. The window is found by its title, and its screen
' rectangle is read and checked. If the rectangle is rejected, the window_location value already
' in the file is reused, so a bad rectangle never replaces a good one. The other settings are then
' appended in a fixed order. The file is written only if a window_location line was obtained in
' one of these two ways, and nothing happens at all unless start_ok is 1.
Partial Public Class Form1
    Inherits Form

    Friend Sub F_window_location_write()
        If start_ok = 1 Then
            ' err_flg is 0 when str1 holds a usable window_location line and the file may be
            ' written. Any check that fails sets it to 1.
            Dim err_flg As Integer = 0

            Dim str1 As String = ""
            Dim w1 As Integer = 0
            Dim h1 As Integer = 0

            ' The window is looked up by its exact title, not by this form's handle. If the title
            ' differs, no window is found and the fallback path runs.
            Dim hWnd2 As IntPtr = FindWindow(Nothing, "ImageInClip")
            Dim sw As RECT

            If hWnd2 <> 0 Then
                ' GetWindowRect is treated as a success only when it returns exactly 1. Any other
                ' result counts as a failure.
                If GetWindowRect(hWnd2, sw) = 1 Then
                    ' Any state other than Normal, such as minimized or maximized, is rejected so
                    ' those bounds never become the saved position.
                    If WindowState <> FormWindowState.Normal Then
                        err_flg = 1
                    End If
                    ' Rejects a rectangle that sits far above the screen or that is too short. For
                    ' example, Top=100 and Bottom=140 gives 140-100+1 = 41, which is under 50, so
                    ' it is rejected.
                    If sw.Top < -10000 Or sw.Bottom - sw.Top + 1 < 50 Then
                        err_flg = 1
                    End If
                    ' Width and height are stored as Right-Left and Bottom-Top. A rectangle from
                    ' Left=10, Top=20 to Right=810, Bottom=620 is saved as "window_location =
                    ' 10,20,800,600".
                    w1 = sw.Right - sw.Left
                    h1 = sw.Bottom - sw.Top
                Else
                    err_flg = 1
                End If
            Else
                err_flg = 1
            End If

            ' A zero or negative width or height is rejected here, even when err_flg is still 0.
            If err_flg = 0 And w1 > 0 And h1 > 0 Then
                str1 = "window_location = " & sw.Left & "," & sw.Top & "," & w1 & "," & h1 & vbCrLf
                log1write("ウィンドウサイズを正常に保存しました")
            Else
                'ゴミが残っている可能性があることを考慮
                Dim str1p = file2str("window_status.txt", "shift_jis")
                Dim strx As String = Instr_pickup(str1p, "window_location = ", vbCrLf, 0, Integer.MaxValue)
                If strx.Length = 0 Then
                    ' The spaced form "window_location = " is tried first, then the unspaced form,
                    ' so a value saved in either spelling can be carried over.
                    strx = Instr_pickup(str1p, "window_location=", vbCrLf, 0, Integer.MaxValue)
                End If
                If strx.Length > 0 Then
                    log1write("ウィンドウサイズが不正でしたので前の設定を引き継ぎました")
                    str1 = "window_location = " & strx & vbCrLf
                    ' Clearing err_flg here is what lets the file still be written at the end with
                    ' the old bounds.
                    err_flg = 0
                Else
                    ' err_flg stays 1 here, so the settings collected below are built but never
                    ' written, and the existing file is left unchanged.
                    log1write("【エラー】前回のウィンドウサイズを取得出来ませんでした。今回は設定保存を行いません")
                End If
            End If

            ' Settings are written as key=value with no spaces around "=", unlike the
            ' window_location line. A key's text is exactly what goes into the file, so renaming a
            ' key here changes the file's content.
            str1 = str1 & "show_titlebar" & "=" & show_titlebar & vbCrLf
            str1 = str1 & "hidden_by_TvtComment" & "=" & hidden_by_TvtComment & vbCrLf
            str1 = str1 & "ImageDoubleClicked_do" & "=" & ImageDoubleClicked_do & vbCrLf
            str1 = str1 & "ImageSingleClicked_do" & "=" & ImageSingleClicked_do & vbCrLf
            str1 = str1 & "ImageMiddleClicked_do" & "=" & ImageMiddleClicked_do & vbCrLf
            str1 = str1 & "ImageXButton1Clicked_do" & "=" & ImageXButton1Clicked_do & vbCrLf
            str1 = str1 & "ImageXButton2Clicked_do" & "=" & ImageXButton2Clicked_do & vbCrLf
            str1 = str1 & "show_titlebar_form3" & "=" & show_titlebar_form3 & vbCrLf
            ' The color keys are written from the *_str fields, so the file holds the color as
            ' text, not as a Color value.
            str1 = str1 & "color_font" & "=" & color_font_str & vbCrLf
            str1 = str1 & "color_background" & "=" & color_background_str & vbCrLf
            str1 = str1 & "color_border" & "=" & color_border_str & vbCrLf
            str1 = str1 & "color_anchored" & "=" & color_anchored_str & vbCrLf
            str1 = str1 & "color_anchored_seconds" & "=" & color_anchored_seconds & vbCrLf
            ' A pending image_count_limit_update greater than 0 takes precedence over the current
            ' image_count_limit. If it is 0 or negative, the current limit is written instead.
            If image_count_limit_update > 0 Then
                str1 = str1 & "image_count_limit" & "=" & image_count_limit_update & vbCrLf
            Else
                str1 = str1 & "image_count_limit" & "=" & image_count_limit & vbCrLf
            End If
            str1 = str1 & "form1_drag_on" & "=" & form1_drag_on & vbCrLf
            str1 = str1 & "form3_drag_on" & "=" & form3_drag_on & vbCrLf
            str1 = str1 & "SaveFolder_path" & "=" & SaveFolder_path & vbCrLf
            str1 = str1 & "SaveFolderAs_path" & "=" & SaveFolderAs_path & vbCrLf
            str1 = str1 & "form3LeftClicked_do" & "=" & form3LeftClicked_do & vbCrLf
            str1 = str1 & "form3RightClicked_do" & "=" & form3RightClicked_do & vbCrLf
            str1 = str1 & "delete_after_minutes" & "=" & delete_after_minutes & vbCrLf
            str1 = str1 & "delete_from" & "=" & delete_from.ToString & vbCrLf
            str1 = str1 & "label_show_ResNumber" & "=" & label_show_ResNumber & vbCrLf
            str1 = str1 & "thread_title_len_str" & "=" & thread_title_len_str & vbCrLf
            str1 = str1 & "label_show_UserID" & "=" & label_show_UserID & vbCrLf
            str1 = str1 & "label_show_Filename" & "=" & label_show_Filename & vbCrLf
            str1 = str1 & "image_width" & "=" & image_width & vbCrLf
            str1 = str1 & "image_height" & "=" & image_height & vbCrLf
            str1 = str1 & "imagebox_width" & "=" & imagebox_width & vbCrLf
            str1 = str1 & "imagebox_height" & "=" & imagebox_height & vbCrLf
            str1 = str1 & "TooltipContents" & "=" & TooltipContents & vbCrLf
            str1 = str1 & "form3DoubleClicked_do" & "=" & form3DoubleClicked_do & vbCrLf
            str1 = str1 & "form3MiddleClicked_do" & "=" & form3MiddleClicked_do & vbCrLf
            str1 = str1 & "form3XButton1Clicked_do" & "=" & form3XButton1Clicked_do & vbCrLf
            str1 = str1 & "form3XButton2Clicked_do" & "=" & form3XButton2Clicked_do & vbCrLf
            str1 = str1 & "margin_top" & "=" & margin_top & vbCrLf
            str1 = str1 & "margin_left" & "=" & margin_left & vbCrLf
            str1 = str1 & "always_mostTop" & "=" & always_mostTop & vbCrLf
            ' The key user_agent_default is written from UserAgent_default. The key and the field
            ' are spelled differently.
            str1 = str1 & "user_agent_default" & "=" & UserAgent_default & vbCrLf
            str1 = str1 & "Form4_ComboBoxUserAgent_index" & "=" & Form4_ComboBoxUserAgent_index.ToString & vbCrLf
            str1 = str1 & "singleClick_ms" & "=" & singleClick_ms.ToString & vbCrLf
            str1 = str1 & "S_wwwport" & "=" & S_wwwport.ToString & vbCrLf
            str1 = str1 & "viewer_select_border_width" & "=" & viewer_select_border_width.ToString & vbCrLf
            str1 = str1 & "wheel_ignore_times" & "=" & wheel_ignore_times.ToString & vbCrLf
            str1 = str1 & "wheel_do" & "=" & wheel_do.ToString & vbCrLf
            str1 = str1 & "wheel_isLoop" & "=" & wheel_isLoop.ToString & vbCrLf
            str1 = str1 & "form3TooltipContents" & "=" & form3TooltipContents.ToString & vbCrLf
            str1 = str1 & "form3CloseSec" & "=" & form3CloseSec.ToString & vbCrLf
            str1 = str1 & "font_size" & "=" & font_size.ToString & vbCrLf
            str1 = str1 & "show_movie" & "=" & show_movie.ToString & vbCrLf
            str1 = str1 & "drag_scroll_multiby" & "=" & drag_scroll_multiby & vbCrLf
            str1 = str1 & "get_anchor" & "=" & get_anchor.ToString & vbCrLf
            str1 = str1 & "form3_ResText_ON" & "=" & form3_ResText_ON.ToString & vbCrLf
            str1 = str1 & "form3_ResText_font" & "=" & form3_ResText_font & vbCrLf
            str1 = str1 & "color_form3_ResTextHighLight_str" & "=" & color_form3_ResTextHighLight_str & vbCrLf
            str1 = str1 & "color_form3_ResText_str" & "=" & color_form3_ResText_str & vbCrLf
            str1 = str1 & "color_form3_ResText_shadow_str" & "=" & color_form3_ResText_shadow_str & vbCrLf
            str1 = str1 & "ResTextHighLight_ON" & "=" & ResTextHighLight_ON.ToString & vbCrLf
            str1 = str1 & "movieLogo_on_thumbnail" & "=" & movieLogo_on_thumbnail.ToString & vbCrLf
            str1 = str1 & "movieLogo_margin_division" & "=" & movieLogo_margin_division.ToString & vbCrLf
            str1 = str1 & "movieLogo_height_division" & "=" & movieLogo_height_division.ToString & vbCrLf
            str1 = str1 & "movieLogo_opacity" & "=" & movieLogo_opacity.ToString & vbCrLf
            str1 = str1 & "view_sssp" & "=" & view_sssp.ToString & vbCrLf
            str1 = str1 & "view_movie_by_app" & "=" & view_movie_by_app.ToString & vbCrLf
            str1 = str1 & "PictureDragScroll" & "=" & PictureDragScroll.ToString & vbCrLf
            str1 = str1 & "BB_thumbnail_buffer_KB" & "=" & BB_thumbnail_buffer_KB.ToString & vbCrLf
            str1 = str1 & "BB_thumbnail_mp4" & "=" & BB_thumbnail_mp4.ToString & vbCrLf
            str1 = str1 & "BB_thumbnail_sec" & "=" & BB_thumbnail_sec.ToString & vbCrLf
            str1 = str1 & "Mosaic_URLs_ON" & "=" & Mosaic_URLs_ON.ToString & vbCrLf
            ' The key Mosaic_URLs is written from Mosaic_URLs_str. The key drops the _str suffix.
            str1 = str1 & "Mosaic_URLs" & "=" & Mosaic_URLs_str.ToString & vbCrLf
            str1 = str1 & "Mosaic_divide" & "=" & Mosaic_divide.ToString & vbCrLf
            If err_flg = 0 Then
                ' The file is written only when err_flg is 0. That means either a valid current
                ' rectangle or a carried-over window_location line is present in str1.
                str2file("window_status.txt", str1, "shift_jis", 1)
            End If
        End If
    End Sub

End Class
