' Lays out a grid of image tiles and caption labels from image_list. PictureBoxes whose names
' already hold an entry's URL are reused, and a free box is handed to each new URL, which then
' starts a background download. Each PictureBox name has the form "image{box}_|-{list
' index}_|-{url}" and acts as shared state between passes: the first pass reads the URL part, the
' second resets the list index to -1, and the layout pass writes it again. cut_thread_title
' shortens thread titles for the labels.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    Public Sub show_PictureBoxs()

        Dim scroll_point As Point
        ' AutoScrollPosition is negative when the form is scrolled down, so adding its Y to every
        ' Top below places the controls at their position in the scrolled content.
        scroll_point = Me.AutoScrollPosition

        ' Guard against re-entry: a call made while a layout is running does nothing, and the flag
        ' is cleared again at the end.
        If now_show_PictureBoxs = 0 Then
            now_show_PictureBoxs = 1

            Me.ForeColor = color_font
            Me.BackColor = color_background

            ' Without the startup flag and both arrays, only the colours, the Form3 tag correction
            ' and draw_rectangle_check run.
            If start_ok = 1 And _PictureBox IsNot Nothing And image_list IsNot Nothing Then
                ' Marks the boxes claimed during this call: 1 means the box already holds, or is
                ' about to receive, a current entry's image.
                Dim array_enable_PictureBox(_PictureBox.Length - 1) As Integer
                For i = 0 To image_list.Length - 1
                    If String.IsNullOrEmpty(image_list(i).url) = False Then

                        '前回表示済みのPictureBoxの名前を探す
                        Dim before_url As Integer = -1
                        ' VB Split treats "_|-" as one delimiter, so "image3_|-5_|-u" gives
                        ' "image3", "5", "u". The first box whose URL part matches the entry wins,
                        ' and the length check stops empty URLs from matching.
                        For j = 0 To _PictureBox.Length - 1
                            Dim TagStr() As String = Split(_PictureBox(j).Name, "_|-")
                            If TagStr.Length >= 3 Then
                                If TagStr(2).Trim = image_list(i).url.Trim And TagStr(2).Trim.Length > 0 Then
                                    before_url = j
                                    Exit For
                                End If
                            Else
                                log1write("【エラー】不正な名前です。PictureBox(" & j.ToString & ")=" & _PictureBox(j).Name)
                            End If
                        Next

                        ' A matched box keeps its downloaded image. It is claimed even for an
                        ' invisible entry, so it is neither reset to the loading image nor handed
                        ' to another URL.
                        If before_url >= 0 Then
                            image_list(i).PictureBoxIndex = before_url
                            array_enable_PictureBox(before_url) = 1
                            If image_list(i).invisible = 0 Then
                                log1write("image_list(" & i.ToString & ")" & image_list(i).url & "はすでにPictureBox(" & before_url & ")がダウンロード済です")
                            Else
                                log1write("消去済画像です")
                            End If
                        Else
                            image_list(i).PictureBoxIndex = -1
                            log1write("ダウンロード済のPictureBoxは見つかりませんでした")
                        End If
                    End If
                Next
                '新しいデータを入れる場所に仮データ
                For j = 0 To _PictureBox.Length - 1
                    ' Every name keeps its URL but gets list index -1, so a box that the layout
                    ' pass does not place again refers to no entry. Unclaimed boxes show the
                    ' loading picture until they are reassigned.
                    Dim TagStr() As String = Split(_PictureBox(j).Name, "_|-")
                    If TagStr.Length >= 3 Then
                        _PictureBox(j).Name = "image" & j.ToString & "_|--1_|-" & TagStr(2)
                    Else
                        log1write("【エラー】不正なPictureBox名です。" & _PictureBox(j).Name)
                    End If
                    If array_enable_PictureBox(j) = 0 Then
                        set_PictureBox_image(j, My.Resources.video_loading)
                    End If
                Next

                Dim image_x As Integer = 0
                Dim image_line As Integer = 0
                Dim X_count As Integer = 0
                ' Indexes both image_list(i) and _Label(i) up to image_count_limit - 1, so both
                ' arrays must be at least that long.
                For i = 0 To image_count_limit - 1
                    image_line = Int(X_count / column_count)

                    If image_line > 0 Then
                        image_x = X_count Mod (image_line * column_count)
                    Else
                        image_x = X_count
                    End If

                    If String.IsNullOrEmpty(image_list(i).url) = False And image_list(i).invisible = 0 Then

                        '出力するツールチップの内容を決める
                        Dim tooltip_content As String = ""
                        '1:スレッドのタイトル
                        '2:レス番号
                        '3:レス番号+IDナンバー
                        '4:ファイル名
                        Select Case TooltipContents
                            ' Any other TooltipContents value leaves the tooltip empty.
                            Case 1
                                tooltip_content = image_list(i).ResText
                            Case 2
                                tooltip_content = "【" & image_list(i).ResNumber & "】"
                            Case 3
                                tooltip_content = "【" & image_list(i).ResNumber & "】" & vbCrLf & image_list(i).userID
                            Case 4
                                tooltip_content = "【" & image_list(i).ResNumber & "】" & vbCrLf & Path.GetFileName(image_list(i).url)
                        End Select
                        ' Drops the "[1000+]" marker and any trailing space it leaves behind.
                        tooltip_content = tooltip_content.Replace("[1000+]", "").TrimEnd

                        ' A reused box is only moved and renamed with the new list index; no new
                        ' download starts and its size is not reset.
                        If image_list(i).PictureBoxIndex >= 0 Then
                            'すでに表示している場合
                            _PictureBox(image_list(i).PictureBoxIndex).Location = New Point(image_x * imagebox_width + margin_left, image_line * imagebox_height + margin_top + scroll_point.Y)
                            _PictureBox(image_list(i).PictureBoxIndex).Name = "image" & image_list(i).PictureBoxIndex & "_|-" & i.ToString & "_|-" & image_list(i).url
                            _PictureBox(image_list(i).PictureBoxIndex).Visible = True
                            _ToolTip(image_list(i).PictureBoxIndex).SetToolTip(_PictureBox(image_list(i).PictureBoxIndex), tooltip_content)
                            If debug_mode > 0 Then
                                Dim line_debug As String = tooltip_content
                                If line_debug.Length > 20 Then line_debug = line_debug.Substring(0, 20)
                                log1write("■■_tooltip移動 PictureBox(" & image_list(i).PictureBoxIndex.ToString & ")=" & line_debug)
                            End If
                            log1write("PictureBox(" & image_list(i).PictureBoxIndex.ToString & ")を移動しました")
                        Else
                            '空いているPictureBoxに新しい画像を割り当てる
                            For j = 0 To array_enable_PictureBox.Length - 1
                                If array_enable_PictureBox(j) = 0 Then
                                    array_enable_PictureBox(j) = 1
                                    _PictureBox(j).Location = New Point(image_x * imagebox_width + margin_left, image_line * imagebox_height + margin_top + scroll_point.Y)
                                    _PictureBox(j).Size = New Size(image_width, image_height)
                                    _PictureBox(j).Name = "image" & j.ToString & "_|-" & i.ToString & "_|-" & image_list(i).url
                                    _PictureBox(j).Visible = True
                                    Try
                                        Dim tag_str As String = "image" & j.ToString & "_|-" & i.ToString & "_|-" & image_list(i).url
                                        ' The download runs on a new thread, so this Catch only
                                        ' sees failures while starting it, not failures of the
                                        ' download itself. tag_str is the same string as the Name
                                        ' just set.
                                        download_image_PictureBox_by_multi(j, image_list(i).url, UserAgent_default, tag_str, image_list(i).movie_url)
                                        log1write("ダウンロードします。j=" & j & " url=" & image_list(i).url)
                                    Catch ex As Exception
                                        log1write("【エラー】" & image_list(i).url & "の取得に失敗しました。" & ex.Message)
                                        Try
                                            ' Shows a clone of the error image, so the box does
                                            ' not share the image_error_jpg instance.
                                            set_PictureBox_image(j, CType(image_error_jpg.Clone, Image))
                                        Catch ex2 As Exception
                                            log1write("【エラー】show_PictureBoxs内 エラー画像表示に失敗しました。" & ex2.Message)
                                        End Try
                                    End Try
                                    ' Stored so that the hide branch of later passes can find this
                                    ' box through the entry.
                                    image_list(i).PictureBoxIndex = j

                                    _ToolTip(j).SetToolTip(_PictureBox(j), tooltip_content)
                                    If debug_mode > 0 Then
                                        Dim line_debug As String = tooltip_content
                                        If line_debug.Length > 20 Then line_debug = line_debug.Substring(0, 20)
                                        log1write("■■_tooltip新規 PictureBox(" & j.ToString & ")=" & line_debug)
                                    End If
                                    log1write("PictureBox(" & j.ToString & ")の画像を設定しました。(" & _PictureBox(j).Location.ToString & ") " & _PictureBox(j).Size.ToString & " visible=" & _PictureBox(j).Visible)

                                    Exit For
                                End If
                            Next
                        End If

                        'Labelの表示
                        Dim show_text As String = ""
                        ' break_line is the separator put before the next piece of text. Mode 5
                        ' sets it to two spaces, so the user ID or file name follows the number on
                        ' the same line.
                        Dim break_line As String = ""
                        If label_show_ResNumber = 1 Then
                            show_text = show_text & break_line & "【" & image_list(i).ResNumber.ToString & "】"
                            break_line = vbCrLf
                        ElseIf label_show_ResNumber = 2 Then
                            show_text = show_text & break_line & image_list(i).ResNumber.ToString
                            break_line = vbCrLf
                        ElseIf label_show_ResNumber = 3 Then
                            show_text = show_text & break_line & cut_thread_title(image_list(i).thread_title) & vbCrLf & image_list(i).ResNumber.ToString
                            break_line = vbCrLf
                        ElseIf label_show_ResNumber = 4 Then
                            show_text = show_text & break_line & cut_thread_title(image_list(i).thread_title) & "  " & image_list(i).ResNumber.ToString
                            break_line = vbCrLf
                        ElseIf label_show_ResNumber = 5 Then
                            show_text = show_text & break_line & cut_thread_title(image_list(i).thread_title) & vbCrLf & image_list(i).ResNumber.ToString
                            break_line = "  "
                        End If
                        If label_show_UserID = 1 Then
                            show_text = show_text & break_line & image_list(i).userID
                            break_line = vbCrLf
                        End If
                        If label_show_Filename = 1 Then
                            show_text = show_text & break_line & Path.GetFileName(image_list(i).url)
                            break_line = vbCrLf
                        End If
                        ' Labels are indexed by list position i, not by box index.
                        _Label(i).Text = show_text
                        _Label(i).Top = image_height + imagebox_height * image_line + margin_top + scroll_point.Y
                        _Label(i).Height = imagebox_height - image_height
                        _Label(i).Left = imagebox_width * image_x + margin_left
                        _Label(i).Visible = True

                        X_count = X_count + 1

                    Else
                        ' Reached for an empty URL or an invisible entry. An invisible entry's box
                        ' is hidden but keeps its image; in the other case the box is also reset
                        ' to the loading picture.
                        If image_list(i).PictureBoxIndex >= 0 Then
                            '表示しない画像のPictureBoxを隠す
                            _PictureBox(image_list(i).PictureBoxIndex).Visible = False
                            If String.IsNullOrEmpty(image_list(i).url) = False And image_list(i).invisible = 1 Then
                                '該当ファイルが消去済画像の場合
                            Else
                                set_PictureBox_image(image_list(i).PictureBoxIndex, My.Resources.video_loading)
                            End If
                        End If
                        _Label(i).Visible = False
                    End If
                Next 'i

            End If

            ' Runs after every call that passes the guard, even when the arrays were missing.
            If form3_start_ok = 1 Then Form3.correct_me_tag()
            draw_rectangle_check(1)

            now_show_PictureBoxs = 0
        End If

    End Sub

    ''' <summary>
    ''' Strips leading mark characters and the word prefix, removes leading bracketed groups,
    ''' shortens a fixed set of channel names, and then cuts the result to the length set by
    ''' thread_title_len_str.
    ''' </summary>
    Private Function cut_thread_title(title As String) As String

        'thread_title_len_str 全文か数字の文字数
        Dim cut_length As Integer = 1000000
        ' Restored if stripping empties the title. The name shortening and the length cut still
        ' apply to the restored text.
        Dim title_backup As String = title

        title = Regex.Replace(title, "^[★◆]+", "").Trim
        title = Regex.Replace(title, "^実況[\s]*?◆", "").Trim
        title = Regex.Replace(title, "^実況", "").Trim
        ' Repeats until no leading bracketed group remains. The lazy .*? stops at the first
        ' closing character of any kind, which need not match the opener. For example, "【A】(B)
        ' Title" becomes "Title".
        Do Until Regex.IsMatch(title, "^[【≪『\[（\(＜\<\{＼].*?[】≫』\]）\)＞\>\}／]") = False
            title = Regex.Replace(title, "^[【≪『\[（\(＜\<\{＼].*?[】≫』\]）\)＞\>\}／]", "")
            title = title.Trim
        Loop
        If title.Length = 0 Then title = title_backup
        'NHK総合→NHK
        title = title.Replace("NHK総合", "NHK").Replace("ＮＨＫ総合", "NHK")
        'NHK教育→Eテレ
        title = title.Replace("NHK教育", "Eテレ").Replace("ＮＨＫ教育", "Eテレ")
        '日本テレビ→日テレ
        title = title.Replace("日本テレビ", "日テレ")
        'TBSテレビ→TBS
        title = title.Replace("TBSテレビ", "TBS").Replace("ＴＢＳテレビ", "TBS")
        'フジテレビ→フジ
        title = title.Replace("フジテレビ", "フジ")
        'テレビ朝日→朝日
        title = title.Replace("テレビ朝日", "朝日")
        'テレビ東京→テレ東
        title = title.Replace("テレビ東京", "テレ東")
        'TOKYO MX→MX
        title = title.Replace("TOKYO MX", "MX").Replace("ＴＯＫＹＯ ＭＸ", "MX").Replace("ＴＯＫＹＯ" & ChrW(&H3000) & "ＭＸ", "MX")
        'NHK BS
        title = title.Replace("NHK BS", "BS").Replace("NHKBS", "BS")

        ' Val reads the leading number: "8chars" gives 8. "全文", text with no number, or 0 all mean
        ' no practical limit.
        If thread_title_len_str = "全文" Or Val(thread_title_len_str) = 0 Then
            cut_length = 1000000
        Else
            cut_length = CInt(Val(thread_title_len_str))
        End If

        If title.Length > cut_length Then
            title = title.Substring(0, cut_length)
        End If

        ' And binds tighter than Or, so the last character is dropped when a digit follows a
        ' space, or when the last character is "を". For example, "AB 1" becomes "AB ", and the
        ' trim below then turns it into "AB".
        If cut_length = 4 AndAlso title.Length = 4 Then
            '文字数が4文字固定の場合
            '末尾の一文字が空白に続く数値文字、または「を」の場合は、末尾の一文字を削る
            Dim tail As String = title.Substring(title.Length - 1, 1)
            If title.Substring(title.Length - 2, 1) = " " And IsNumeric(tail) Or tail = "を" Then
                title = title.Substring(0, 3)
            End If
        End If

        ' Removes full-width spaces (U+3000) from both ends, then ordinary whitespace.
        title = title.Trim(ChrW(&H3000)).Trim

        Return title

    End Function

    ''' <summary>
    ''' Each call starts its own non-background thread, so there is no limit on how many downloads
    ''' run at once. The fields are joined with "_|_" in the order index, URL, user agent, tag,
    ''' movie URL, and that order must match how download_image splits its string argument. Because
    ''' "_|_" differs from the "_|-" inside tag_str, the name separators stay intact.
    ''' </summary>
    Private Sub download_image_PictureBox_by_multi(PictureBox_index As Integer, url As String, user_agent As String, tag_str As String, movie_url As String)
        Dim thread_param As String = PictureBox_index.ToString & "_|_" & url
        thread_param = thread_param & "_|_" & user_agent & "_|_" & tag_str & "_|_" & movie_url
        Dim thread_get_image1 As New Thread(New ParameterizedThreadStart(AddressOf download_image))
        thread_get_image1.Start(thread_param)

    End Sub

End Class
