' Loads user settings from a key=value text file into this form's class-level fields, then applies
' the title-bar and window-position settings. Each line is split on "=", any further parts are
' joined back into the value, and the trimmed key picks one branch of a Select Case. Numeric
' options go through Val, colors through ColorConverter with a fixed color if parsing fails, and a
' few decimals through Parse with defaults. The window_location text is only saved during the
' loop, so the title-bar change and the move happen once, after every line has been read.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''    設定ファイルによるウィンドウ設定。
    Friend Sub F_window_location_set()
        ' Holds the raw window_location text until after the loop; while it stays empty, the
        ' window is not moved.
        Dim location As String = ""
        Dim hWnd As IntPtr
        ' If this returns Nothing, the whole method is skipped and every field keeps the value it
        ' already had.
        Dim A_text() As String = file2line("window_status.txt", "shift_jis")

        If Not IsNothing(A_text) Then
            Dim i As Integer
            For i = 0 To A_text.Length - 1
                ' Splits on every "=", so a value that itself holds "=" ends up in several
                ' elements.
                Dim st() As String = A_text(i).Split("=")
                ' Lines without "=" give a single element and are skipped, so blank or free-text
                ' lines have no effect.
                If st.Length >= 2 Then
                    '   イコールを含む文字列を読む場合。
                    Dim ii As Integer
                    ' Rebuilds the value: "SaveFolder_path=C:\a=b" splits to
                    ' {"SaveFolder_path","C:\a","b"}, and this loop turns st(1) back into
                    ' "C:\a=b".
                    If st.Length >= 3 Then
                        For ii = 2 To st.Length - 1
                            st(1) &= "=" & st(ii)
                            st(ii) = ""
                        Next
                    End If

                    ' Only the key is trimmed; st(1) keeps any surrounding spaces. Unknown keys
                    ' match no branch and are ignored, and if a key appears twice the later line
                    ' wins.
                    Select Case trim8(st(0))
                        Case "window_location"
                            ' Stored as text here and parsed after the loop, so the file can list
                            ' this key before or after show_titlebar without changing the result.
                            location = st(1)

                        Case "hidden_by_TvtComment"
                            ' Val reads the leading number and stops at the first character it
                            ' cannot use, so "1abc" gives 1 and "abc" gives 0; a malformed numeric
                            ' setting becomes 0 rather than raising an error.
                            hidden_by_TvtComment = Val(st(1))
                        Case "show_titlebar"
                            show_titlebar = Val(st(1))

                        Case "ImageDoubleClicked_do"
                            ImageDoubleClicked_do = Val(st(1))
                        Case "ImageSingleClicked_do"
                            ImageSingleClicked_do = Val(st(1))
                        Case "ImageMiddleClicked_do"
                            ImageMiddleClicked_do = Val(st(1))
                        Case "ImageXButton1Clicked_do"
                            ImageXButton1Clicked_do = Val(st(1))
                        Case "ImageXButton2Clicked_do"
                            ImageXButton2Clicked_do = Val(st(1))
                        Case "show_titlebar_form3"
                            show_titlebar_form3 = Val(st(1))

                        Case "color_font"
                            ' An empty value leaves both the color and its string unchanged. A
                            ' name or code the converter rejects sets white instead. The _str
                            ' field keeps the text exactly as written, e.g. "Red" or "#FF0000".
                            If st(1).Length > 0 Then
                                Try
                                    color_font = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_font_str = st(1)
                                Catch ex As Exception
                                    color_font = Color.White
                                    color_font_str = "white"
                                End Try
                            End If
                        Case "color_background"
                            If st(1).Length > 0 Then
                                Try
                                    color_background = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_background_str = st(1)
                                Catch ex As Exception
                                    color_background = Color.Black
                                    color_background_str = "black"
                                End Try
                            End If
                        Case "color_border"
                            If st(1).Length > 0 Then
                                Try
                                    color_border = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_border_str = st(1)
                                Catch ex As Exception
                                    color_border = Color.Black
                                    color_border_str = "black"
                                End Try
                            End If

                        ' Same pattern as the other colors, but with orange as the fallback when
                        ' the text cannot be converted.
                        Case "color_anchored"
                            If st(1).Length > 0 Then
                                Try
                                    color_anchored = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_anchored_str = st(1)
                                Catch ex As Exception
                                    color_anchored = Color.Orange
                                    color_anchored_str = "orange"
                                End Try
                            End If
                        Case "color_anchored_seconds"
                            color_anchored_seconds = Val(st(1))

                        Case "image_count_limit"
                            image_count_limit = Val(st(1))
                        Case "form1_drag_on"
                            form1_drag_on = Val(st(1))
                        Case "form3_drag_on"
                            form3_drag_on = Val(st(1))

                        Case "SaveFolder_path"
                            ' Path values are copied verbatim, including any leading or trailing
                            ' spaces and any "=" restored above.
                            SaveFolder_path = st(1)

                        Case "SaveFolderAs_path"
                            SaveFolderAs_path = st(1)

                        Case "form3LeftClicked_do"
                            form3LeftClicked_do = Val(st(1))
                        Case "form3RightClicked_do"
                            form3RightClicked_do = Val(st(1))

                        Case "delete_after_minutes"
                            delete_after_minutes = Val(st(1))
                        Case "delete_from"
                            delete_from = Val(st(1))

                        Case "label_show_ResNumber"
                            label_show_ResNumber = Val(st(1))
                        Case "thread_title_len_str"
                            thread_title_len_str = st(1)
                        Case "label_show_UserID"
                            label_show_UserID = Val(st(1))
                        Case "label_show_Filename"
                            label_show_Filename = Val(st(1))

                        Case "image_width"
                            image_width = Val(st(1))
                        Case "image_height"
                            image_height = Val(st(1))
                        Case "imagebox_width"
                            imagebox_width = Val(st(1))
                        Case "imagebox_height"
                            imagebox_height = Val(st(1))

                        Case "TooltipContents"
                            TooltipContents = Val(st(1))

                        Case "form3DoubleClicked_do"
                            form3DoubleClicked_do = Val(st(1))
                        Case "form3MiddleClicked_do"
                            form3MiddleClicked_do = Val(st(1))
                        Case "form3XButton1Clicked_do"
                            form3XButton1Clicked_do = Val(st(1))
                        Case "form3XButton2Clicked_do"
                            form3XButton2Clicked_do = Val(st(1))

                        Case "margin_top"
                            margin_top = Val(st(1))
                        Case "margin_left"
                            margin_left = Val(st(1))

                        Case "always_mostTop"
                            always_mostTop = Val(st(1))

                        Case "user_agent_default"
                            UserAgent_default = st(1)
                            ' A value may hold tab-separated parts. If the second part is
                            ' non-blank it is used, otherwise the first part is used. Surrounding
                            ' double quotes are removed in both cases, e.g. Name<TAB>"abc" becomes
                            ' abc. With no tab, the value is kept as written, quotes included.
                            Dim st2() As String = Split(UserAgent_default, vbTab)
                            If st2.Length > 1 Then
                                If st2(1).Trim.Length > 0 Then
                                    ' Trimming before and after removing the quotes also drops
                                    ' spaces that sat just inside them.
                                    UserAgent_default = st2(1).Trim.Trim(Chr(34)).Trim ' """を外す。
                                Else
                                    UserAgent_default = st2(0).Trim.Trim(Chr(34)).Trim ' """を外す。
                                End If
                            End If
                            ' Logs the final agent string each time this key is read, so a
                            ' duplicate key writes two log entries.
                            log1write("標準UserAgentを設定しました。" & vbCrLf & "    " & UserAgent_default)
                        Case "Form4_ComboBoxUserAgent_index"
                            Form4_ComboBoxUserAgent_index = Val(st(1))

                        Case "singleClick_ms"
                            singleClick_ms = Val(st(1))

                        Case "S_wwwport"
                            S_wwwport = Val(st(1))

                        Case "viewer_select_border_width"
                            viewer_select_border_width = Val(st(1))

                        Case "wheel_ignore_times"
                            wheel_ignore_times = Val(st(1))
                        Case "wheel_do"
                            wheel_do = Val(st(1))
                        Case "wheel_isLoop"
                            wheel_isLoop = Val(st(1))

                        Case "form3TooltipContents"
                            form3TooltipContents = Val(st(1))

                        Case "form3CloseSec"
                            form3CloseSec = Val(st(1))

                        Case "font_size"
                            Try
                                ' Unlike the Val keys, the text is assigned directly, so any
                                ' exception from this assignment sets 9 instead.
                                font_size = st(1)
                            Catch ex As Exception
                                font_size = 9
                            End Try

                        Case "show_movie"
                            show_movie = Val(st(1))

                        Case "drag_scroll_multiby"
                            drag_scroll_multiby = st(1)

                        Case "get_anchor"
                            get_anchor = Val(st(1))

                        Case "form3_ResText_ON"
                            form3_ResText_ON = Val(st(1))
                        Case "form3_ResText_font"
                            form3_ResText_font = st(1)

                        Case "color_form3_ResTextHighLight_str"
                            If st(1).Length > 0 Then
                                Try
                                    color_form3_ResTextHighLight = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_form3_ResTextHighLight_str = st(1)
                                Catch ex As Exception
                                    color_form3_ResTextHighLight = Color.LimeGreen
                                    color_form3_ResTextHighLight_str = "limegreen"
                                End Try
                            End If
                        Case "color_form3_ResText_str"
                            If st(1).Length > 0 Then
                                Try
                                    color_form3_ResText = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_form3_ResText_str = st(1)
                                Catch ex As Exception
                                    color_form3_ResText = Color.White
                                    color_form3_ResText_str = "white"
                                End Try
                            End If
                        Case "color_form3_ResText_shadow_str"
                            If st(1).Length > 0 Then
                                Try
                                    color_form3_ResText_shadow = New System.Drawing.ColorConverter().ConvertFromString(st(1))
                                    color_form3_ResText_shadow_str = st(1)
                                Catch ex As Exception
                                    color_form3_ResText_shadow = Color.Black
                                    color_form3_ResText_shadow_str = "black"
                                End Try
                            End If
                        Case "ResTextHighLight_ON"
                            ResTextHighLight_ON = Val(st(1))

                        Case "movieLogo_on_thumbnail"
                            movieLogo_on_thumbnail = Val(st(1))
                        Case "movieLogo_height_division"
                            Try
                                ' Double.Parse follows the current culture's number format and
                                ' throws on empty or malformed text, which sets the default of 1
                                ' here. The next two keys do the same with defaults 0 and 0.7.
                                movieLogo_height_division = Double.Parse(st(1))
                            Catch ex As Exception
                                movieLogo_height_division = 1
                            End Try
                        Case "movieLogo_margin_division"
                            Try
                                movieLogo_margin_division = Double.Parse(st(1))
                            Catch ex As Exception
                                movieLogo_margin_division = 0
                            End Try
                        Case "movieLogo_opacity"
                            Try
                                movieLogo_opacity = Single.Parse(st(1))
                            Catch ex As Exception
                                movieLogo_opacity = 0.7
                            End Try

                        Case "view_sssp"
                            view_sssp = Val(st(1))
                        Case "view_movie_by_app"
                            view_movie_by_app = Val(st(1))

                        Case "PictureDragScroll"
                            PictureDragScroll = Val(st(1))

                        Case "BB_thumbnail_buffer_KB"
                            BB_thumbnail_buffer_KB = Val(st(1))
                        Case "BB_thumbnail_mp4"
                            BB_thumbnail_mp4 = Val(st(1))
                        Case "BB_thumbnail_sec"
                            BB_thumbnail_sec = Val(st(1))

                        Case "Mosaic_URLs_ON"
                            Mosaic_URLs_ON = Val(st(1))
                        Case "Mosaic_URLs"
                            Mosaic_URLs_str = st(1)
                            ' Keeps both the raw text and the result of passing it to
                            ' set_string_array with a comma separator.
                            Mosaic_URLs = set_string_array(st(1), ",")
                        Case "Mosaic_divide"
                            Mosaic_divide = Val(st(1))

                    End Select
                End If
            Next

            ' Checked after the loop, so it uses the last show_titlebar value in the file. If the
            ' key is absent, it uses whatever value the field already held.
            If show_titlebar = 0 Then
                ' タイトルバー非表示にする
                F_hidden_titlebar()
            End If

            If location.Length > 0 Then
                ' Expects exactly four comma-separated values, used in MoveWindow's order of left,
                ' top, width and height. For example, "100, 200, 640, 480" places the window at
                ' (100,200) with size 640x480. Any other count leaves the window where it is.
                Dim st() As String = trim8(location).Split(",")
                If st.Length = 4 Then
                    ' With a null class name, FindWindow matches a top-level window by its title
                    ' alone and returns zero when none is found.
                    hWnd = FindWindow(Nothing, "ImageInClip")
                    ' A saved top of -10000 or less is not restored. This covers -32000, the
                    ' coordinate Windows reports for a minimized window.
                    If hWnd <> 0 AndAlso Val(trim8(st(1))) > -10000 Then
                        Try
                            ' The final argument asks for a repaint. Any exception is swallowed,
                            ' so a bad position setting leaves the window where it was.
                            MoveWindow(hWnd, Val(trim8(st(0))), Val(trim8(st(1))), Val(trim8(st(2))), Val(trim8(st(3))), 1)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

End Class
