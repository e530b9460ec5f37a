' Loads the application's ini settings and handles the Form1 actions around the picture boxes,
' context menus and window options. read_ini runs first and fills form-level fields such as
' BB_thumbnail_* and Browser4movie. Other code reads those fields later. The context-menu handlers
' recover an image_list index from ContextMenuStrip2.Tag. add_PictureBox_exchange_cues fills a
' slot array shared with the code that empties it, and set_PictureBox_image performs the actual
' swap. The remaining members load placeholder images, open the save folder, toggle title bar,
' visibility and topmost flags, and delete temporary files.
Option Strict Off
Option Explicit On

Imports System.Web

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "ファイル用関数"
    ''' <summary>
    ''' Always returns 0, since nothing else is assigned to read_ini. A missing ini is first created
    ''' by copying the default ini. If neither file exists, the function returns before parsing, so
    ''' every setting keeps its current value. Each line is then parsed as key=value and applied
    ''' through the Select Case below.
    ''' </summary>
    Public Function read_ini() As Integer
        read_ini = 0

        ' The check is "<= 0" rather than "= 0", so any non-positive file_exist result counts as
        ' missing. The copy branch runs only when file_exist returns exactly 1 for the default
        ' file.
        If file_exist(AppName & ".ini") <= 0 Then
            If file_exist(AppName & "_default.ini") = 1 Then
                Try
                    My.Computer.FileSystem.CopyFile(AppName & "_default.ini", AppName & ".ini")
                    log1write(AppName & ".iniを作成しました" & vbCrLf & AppName & ".iniを編集し設定を行ってください")
                Catch ex As Exception
                    MsgBox("【エラー】iniの作成に失敗しました。" & ex.Message)
                    Application.Exit()
                End Try
            Else
                Exit Function
            End If
        End If

        Dim lines() As String = Nothing
        If file_exist(AppName & ".ini") = 1 Then
            ' The file is read as Shift_JIS. If it still doesn't exist, lines stays Nothing and
            ' the whole parsing block is skipped.
            lines = file2line(AppName & ".ini", "shift_jis")
        End If

        Try
            If Not (lines Is Nothing) AndAlso lines.Length > 0 Then
                Dim i As Integer
                Dim j As Integer
                For i = 0 To lines.Length - 1
                    ' Every double quote in the line is removed, not just the ones at the ends.
                    ' For example, ` key = "a b" ` becomes `key = a b`. The second Trim drops
                    ' spaces that were inside the outer quotes.
                    lines(i) = lines(i).Trim.Replace(Chr(34), "").Trim '前後の"を削除するためもう一度トリム

                    ' Everything from the first semicolon onward is cut off, so no value can
                    ' contain a semicolon.
                    If lines(i).IndexOf(";") >= 0 Then
                        'コメントを削除する。半角セミコロンでコメント開始
                        lines(i) = lines(i).Substring(0, lines(i).IndexOf(";"))
                    End If

                    ' A line without "=" gives a single element and is skipped by the length check
                    ' below. Lines that are empty or only a comment are skipped the same way.
                    Dim tmp() As String = lines(i).Split("=")

                    If Not tmp Is Nothing AndAlso tmp.Length > 1 Then
                        ' When the value itself contains "=", Split breaks it into extra pieces.
                        ' tmp(1) is therefore rebuilt from all text after the first "=". For
                        ' example, "BB_thumbnail_ffmpeg_para=-a=b" yields tmp(1) = "-a=b". The
                        ' extra pieces are trimmed but never used.
                        If tmp.Length >= 3 Then
                            Dim idx As Integer
                            idx = (lines(i).IndexOf("="))
                            Try
                                tmp(1) = lines(i).Substring(idx + 1)
                            Catch ex As Exception
                                tmp(1) = ""
                            End Try
                        End If

                        For j = 0 To tmp.Length - 1
                            tmp(j) = tmp(j).Trim '前後の空白を削除
                        Next

                        ' f is set to 1 only for a recognised key whose value was accepted. Only
                        ' those entries are logged, and unknown keys are ignored silently.
                        Dim f As Integer = 0
                        Select Case tmp(0)
                            Case "debug_mode"
                                ' Val reads the leading number and ignores the rest: "3x" gives 3,
                                ' and "abc" or an empty value gives 0. Option Strict Off lets the
                                ' Double result be assigned without a cast.
                                debug_mode = Val(tmp(1).Trim)
                                f = 1
                            Case "movie_ON"
                                movie_ON = Val(tmp(1).Trim)
                                f = 1
                            ' Both spellings of the key set the same field.
                            Case "NG_urls_limit", "NG_URL_limit"
                                NG_urls_limit = Val(tmp(1).Trim)
                                f = 1
                            ' The value must hold exactly two tab-separated, non-empty parts:
                            ' sites, then exePath. Any other shape is dropped without logging. The
                            ' array is not cleared here, so each valid line appends another entry.
                            Case "Browser4movie"
                                Dim params() As String
                                params = Split(tmp(1), vbTab)
                                If params.Length = 2 Then
                                    params(0) = params(0).Trim
                                    params(1) = params(1).Trim
                                    If params(0).Length > 0 And params(1).Length > 0 Then
                                        Dim idxB4m As Integer = 0
                                        If Not Browser4movie Is Nothing Then
                                            idxB4m = Browser4movie.Length
                                        End If
                                        ' Grows the array by one. When it is Nothing, idxB4m is 0
                                        ' and the length becomes 1. With two entries, idxB4m is 2
                                        ' and the length becomes 3.
                                        ReDim Preserve Browser4movie(idxB4m)
                                        Browser4movie(idxB4m).sites = params(0)
                                        Browser4movie(idxB4m).exePath = params(1)
                                        f = 1
                                    End If
                                End If
                            ' The check is case-insensitive and needs ".jpg" after at least one
                            ' character. "mqdefault.JPG" passes, but a bare ".jpg" is rejected.
                            Case "YouTubeThumbnailJPG"
                                '中身をチェックする
                                If tmp(1).ToLower.IndexOf(".jpg") > 0 Then
                                    YouTubeThumbnailJPG = tmp(1)
                                    f = 1
                                Else
                                    log1write("【エラー】YouTubeThumbnailJPGの指定が不正です。mqdefault.jpgというようにjpgファイル名で指定してください")
                                End If
                            ' An empty value falls back to path_s2z("ffmpeg.exe"), and the key is
                            ' still logged as accepted.
                            Case "BB_thumbnail_ffmpeg_path"
                                BB_thumbnail_ffmpeg_path = tmp(1)
                                If BB_thumbnail_ffmpeg_path.Length = 0 Then
                                    BB_thumbnail_ffmpeg_path = path_s2z("ffmpeg.exe")
                                End If
                                f = 1
                            Case "BB_thumbnail_ffprobe_path"
                                BB_thumbnail_ffprobe_path = tmp(1)
                                If BB_thumbnail_ffprobe_path.Length = 0 Then
                                    BB_thumbnail_ffprobe_path = path_s2z("ffprobe.exe")
                                End If
                                f = 1
                            ' An empty value leaves BB_thumbnail_folder unchanged and is not
                            ' logged.
                            Case "BB_thumbnail_folder"
                                If tmp(1).Length > 0 Then
                                    BB_thumbnail_folder = path_s2z(tmp(1))
                                    f = 1
                                End If
                            ' An empty value falls back to this template. The placeholders %SEC%,
                            ' %TSPATH%, %WIDTH%, %HEIGHT% and %OUTPUT% are left for other code to
                            ' replace.
                            Case "BB_thumbnail_ffmpeg_para"
                                BB_thumbnail_ffmpeg_para = tmp(1)
                                If BB_thumbnail_ffmpeg_para.Length = 0 Then
                                    BB_thumbnail_ffmpeg_para = "-y -ss %SEC% -i %TSPATH% -vframes 1 -f image2 -s %WIDTH%x%HEIGHT% %OUTPUT%"
                                End If
                                f = 1
                            ' Val again: a non-numeric value gives 0 and is still logged as
                            ' accepted.
                            Case "BB_thumbnail_width"
                                BB_thumbnail_width = Val(tmp(1))
                                f = 1
                            Case "BB_thumbnail_height"
                                BB_thumbnail_height = Val(tmp(1))
                                f = 1
                            ' The value is not applied here, and f stays 0, so only this notice is
                            ' logged.
                            Case "BB_thumbnail_sec"
                                'ログに記載
                                log1write("BB_thumbnail_secは設定画面で保存されます")
                        End Select

                        If f = 1 Then
                            log1write("【初期設定】" & tmp(0) & "=" & tmp(1))
                        End If

                    End If
                Next

            End If
        Catch ex As Exception
            ' An exception on any line ends parsing of all remaining lines. Settings applied
            ' before that line stay in effect.
            log1write("ini読み込み中にエラーが発生しました。" & ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Acts only once form3_start_ok is 1 and Form3 is visible. It passes selector 7 to
    ''' Form3.MouceClickedSelect.
    ''' </summary>
    Private Sub 重なるレスを表示非表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 重なるレスを表示非表示ToolStripMenuItem.Click
        If form3_start_ok = 1 Then
            If Form3.Visible Then
                Form3.MouceClickedSelect(7)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Tag is split on "_|-" and needs at least three parts. The second part, if numeric, is
    ''' the image_list index. For example, a Tag of "a_|-5_|-b" copies image_list(5).ResText. A
    ''' clipboard failure is logged instead of raised.
    ''' </summary>
    Private Sub レス内容をコピーToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles レス内容をコピーToolStripMenuItem.Click
        If Not Me.ContextMenuStrip2.Tag Is Nothing Then
            Dim params() As String
            params = Split(Me.ContextMenuStrip2.Tag.ToString, "_|-")
            If params.Length >= 3 Then
                If IsNumeric(params(1)) Then
                    Dim idx As Integer
                    idx = Val(params(1))
                    Dim txt As String = ""
                    txt = image_list(idx).ResText
                    Try
                        Clipboard.SetText(txt)
                        show_warning("クリップボードへコピーしました", 0)
                    Catch ex As Exception
                        log1write("【エラー】クリップボードへコピーに失敗しました。" & ex.Message)
                    End Try
                End If
            End If
        Else
            log1write("【エラー】tagが設定されていません")
        End If
    End Sub

    ''' <summary>
    ''' Every swap also sets TvtComment_running to 1.
    ''' </summary>
    Public Sub set_PictureBox_image(idx As Integer, img As Image)
        ' The old image is taken before the new one is set and is disposed only afterwards, so
        ' the PictureBox never paints a disposed image.
        Dim target_img As Image = _PictureBox(idx).Image
        _PictureBox(idx).Image = img

        If Not target_img Is Nothing Then
            target_img.Dispose()
        End If
        TvtComment_running = 1
    End Sub

    ''' <summary>
    ''' Uses the same Tag layout as the copy handler. It builds an anchor marker from the response
    ''' number and thread string: ResNumber 12 with thread "abc" gives "[TvtComment_anchor_12_abc]".
    ''' The marker is URL-encoded and sent as the temp query to the local HTTP endpoint on port
    ''' 40033.
    ''' </summary>
    Private Sub これにレスToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles これにレスToolStripMenuItem.Click
        If Not Me.ContextMenuStrip2.Tag Is Nothing Then
            Dim params() As String
            params = Split(Me.ContextMenuStrip2.Tag.ToString, "_|-")
            If params.Length >= 3 Then
                If IsNumeric(params(1)) Then
                    Dim idx As Integer
                    idx = Val(params(1))
                    Dim txt As String = ""
                    Dim ThreadNumber_str As String
                    Dim resnum As Integer
                    ThreadNumber_str = image_list(idx).ThreadNumber_str
                    resnum = image_list(idx).ResNumber
                    txt = "[TvtComment_anchor_" & resnum.ToString() & "_" & ThreadNumber_str & "]"

                    SendWEBRequestTextAsync3("http://127.0.0.1:40033/WI_AnchorNumber.html?temp=" & HttpUtility.UrlEncode(txt))
                End If
            End If
        Else
            log1write("【エラー】tagが設定されていません")
        End If
    End Sub

    ''' <summary>
    ''' Each placeholder image is loaded from the html folder. If the file is missing or
    ''' Image.FromFile throws, the embedded resource is used instead. Image.FromFile keeps the file
    ''' locked while the Image is alive.
    ''' </summary>
    Private Sub refresh_images_error_jpg()
        '--------------------------------
        'リンク切れ
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "video_error.jpg")) = 1 Then
            Try
                image_error_jpg = Image.FromFile(IO.Path.Combine("html", "video_error.jpg"))
            Catch ex As Exception
                image_error_jpg = My.Resources.video_error
            End Try
        Else
            image_error_jpg = My.Resources.video_error
        End If
        '--------------------------------
        'youtube
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "image_youtube.jpg")) = 1 Then
            Try
                image_youtube_jpg = Image.FromFile(IO.Path.Combine("html", "image_youtube.jpg"))
            Catch ex As Exception
                image_youtube_jpg = My.Resources.video_youtube
            End Try
        Else
            image_youtube_jpg = My.Resources.video_youtube
        End If

        '--------------------------------
        'nnico
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "image_nico.jpg")) = 1 Then
            Try
                image_nico_jpg = Image.FromFile(IO.Path.Combine("html", "image_nico.jpg"))
            Catch ex As Exception
                image_nico_jpg = My.Resources.video_nico
            End Try
        Else
            image_nico_jpg = My.Resources.video_nico
        End If

        '--------------------------------
        'imgur
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "image_imgur.jpg")) = 1 Then
            Try
                image_imgur_jpg = Image.FromFile(IO.Path.Combine("html", "image_imgur.jpg"))
            Catch ex As Exception
                image_imgur_jpg = My.Resources.video_imgur
            End Try
        Else
            image_imgur_jpg = My.Resources.video_imgur
        End If

        '--------------------------------
        'img twi
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "image_tweet.jpg")) = 1 Then
            Try
                image_tweet_jpg = Image.FromFile(IO.Path.Combine("html", "image_tweet.jpg"))
            Catch ex As Exception
                image_tweet_jpg = My.Resources.video_tweet
            End Try
        Else
            image_tweet_jpg = My.Resources.video_tweet
        End If

        '--------------------------------
        'other
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "image_other.jpg")) = 1 Then
            Try
                image_other_jpg = Image.FromFile(IO.Path.Combine("html", "image_other.jpg"))
            Catch ex As Exception
                image_other_jpg = My.Resources.video_other
            End Try
        Else
            image_other_jpg = My.Resources.video_other
        End If

        'favi
        '--------------------------------
        'youtube
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "favi_youtube.jpg")) = 1 Then
            ' The favicon fallbacks reuse the image_* objects assigned above, so those must be set
            ' first. With a fallback, both fields point to the same Image object, and disposing
            ' one disposes the other.
            Try
                favi_youtube_jpg = Image.FromFile(IO.Path.Combine("html", "favi_youtube.jpg"))
            Catch ex As Exception
                favi_youtube_jpg = image_youtube_jpg
            End Try
        Else
            favi_youtube_jpg = image_youtube_jpg
        End If

        '--------------------------------
        'nnico
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "favi_nico.jpg")) = 1 Then
            Try
                favi_nico_jpg = Image.FromFile(IO.Path.Combine("html", "favi_nico.jpg"))
            Catch ex As Exception
                favi_nico_jpg = image_nico_jpg
            End Try
        Else
            favi_nico_jpg = image_nico_jpg
        End If

        '--------------------------------
        'imgur
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "favi_imgur.jpg")) = 1 Then
            Try
                favi_imgur_jpg = Image.FromFile(IO.Path.Combine("html", "favi_imgur.jpg"))
            Catch ex As Exception
                favi_imgur_jpg = image_imgur_jpg
            End Try
        Else
            favi_imgur_jpg = image_imgur_jpg
        End If

        '--------------------------------
        'tweet
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "favi_tweet.jpg")) = 1 Then
            Try
                favi_tweet_jpg = Image.FromFile(IO.Path.Combine("html", "favi_tweet.jpg"))
            Catch ex As Exception
                favi_tweet_jpg = image_tweet_jpg
            End Try
        Else
            favi_tweet_jpg = image_tweet_jpg
        End If

        '--------------------------------
        'other
        '--------------------------------
        If file_exist(IO.Path.Combine("html", "favi_other.jpg")) = 1 Then
            Try
                favi_other_jpg = Image.FromFile(IO.Path.Combine("html", "favi_other.jpg"))
            Catch ex As Exception
                favi_other_jpg = image_other_jpg
            End Try
        Else
            favi_other_jpg = image_other_jpg
        End If


    End Sub

    ''' <summary>
    ''' Reuses the first slot marked deleted = 1, otherwise appends a slot. For example, three slots
    ''' with slot 1 deleted puts the entry in slot 1. With no deleted slot, the array grows to four
    ''' and the entry goes in slot 3.
    ''' </summary>
    Private Sub add_PictureBox_exchange_cues(idx As Integer, img As Image)
        ' The download threads add here while Timer2 takes from the queue, so both hold the lock.
        SyncLock Me
            Dim target_idx As Integer = -1

            If Not PictureBox_exchange_cues Is Nothing Then
                For i As Integer = 0 To PictureBox_exchange_cues.Length - 1
                    If PictureBox_exchange_cues(i).deleted = 1 Then
                        target_idx = i
                        Exit For '空きを見つけた場所に入れる
                    End If
                Next
            End If
            If target_idx < 0 Then
                If PictureBox_exchange_cues Is Nothing Then
                    target_idx = 0
                Else
                    target_idx = PictureBox_exchange_cues.Length
                End If
                ReDim Preserve PictureBox_exchange_cues(target_idx)
            End If

            PictureBox_exchange_cues(target_idx).idx = idx
            PictureBox_exchange_cues(target_idx).img = img
            ' The slot is marked live only after idx and img are stored. The consumer also holds
            ' the lock, so it never sees a half-filled slot.
            PictureBox_exchange_cues(target_idx).deleted = 0
        End SyncLock

    End Sub


    ''' <summary>
    ''' On a right click, the checkmarks are refreshed from the three flags before ContextMenuStrip3
    ''' opens. The menu is then moved to the cursor position.
    ''' </summary>
    Private Sub Form1_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If e.Button = MouseButtons.Right Then
            If show_titlebar = 1 Then
                ShowTitleBar2.Checked = True
            Else
                ShowTitleBar2.Checked = False
            End If

            If hidden_by_TvtComment = 1 Then
                HiddenByTvtComment2.Checked = True
            Else
                HiddenByTvtComment2.Checked = False
            End If

            If always_mostTop = 1 Then
                AllwaysTop2.Checked = True
            Else
                AllwaysTop2.Checked = False
            End If

            ContextMenuStrip3.Show()
            Dim p As Point = Control.MousePosition
            ContextMenuStrip3.Top = p.Y
            ContextMenuStrip3.Left = p.X
        End If
    End Sub

    ''' <summary>
    ''' Checked is treated as the current setting, and the opposite is applied. Nothing changes
    ''' unless the window is in the Normal state.
    ''' </summary>
    Private Sub ShowTitleBar2_Click(sender As Object, e As EventArgs) Handles ShowTitleBar2.Click
        If Me.WindowState = FormWindowState.Normal Then
            If ShowTitleBar2.Checked = True Then
                show_titlebar = 0
                F_hidden_titlebar()
            Else
                show_titlebar = 1
                F_show_titlebar()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clearing the option also shows, restores, raises and focuses the form, so it reappears if it
    ''' had been hidden. Setting the option only changes the flag.
    ''' </summary>
    Private Sub HiddenByTvtComment2_Click(sender As Object, e As EventArgs) Handles HiddenByTvtComment2.Click
        If HiddenByTvtComment2.Checked = True Then
            hidden_by_TvtComment = 0
            Me.Visible = True
            Me.Show()

            Me.WindowState = FormWindowState.Normal
            Me.BringToFront()
            Me.Focus()
        Else
            hidden_by_TvtComment = 1
        End If
    End Sub

    ''' <summary>
    ''' From3_IsTopMost is set alongside Me.TopMost so that Form3 can follow the same topmost
    ''' setting.
    ''' </summary>
    Private Sub AllwaysTop2_Click(sender As Object, e As EventArgs) Handles AllwaysTop2.Click
        If AllwaysTop2.Checked = True Then
            always_mostTop = 0
            Me.TopMost = False
            From3_IsTopMost = 0
            log1write("常に最前面を解除しました")
        Else
            always_mostTop = 1
            Me.TopMost = True
            From3_IsTopMost = 1
            log1write("常に最前面に設定しました")
        End If
    End Sub

    Private Sub 保存先を開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 保存先を開くToolStripMenuItem.Click
        open_PictureSaveFolder()
    End Sub

    Private Sub 標準画像保存先フォルダを開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 標準画像保存先フォルダを開くToolStripMenuItem.Click
        open_PictureSaveFolder()
    End Sub

    ''' <summary>
    ''' The folder is chosen in this order: the directory of the last saved picture, then
    ''' SaveFolder_path, then path_s2z("savefiles"). The savefiles folder is created when
    ''' folder_exist reports it missing. Process.Start opens the folder through the shell, and
    ''' failures are only logged.
    ''' </summary>
    Private Sub open_PictureSaveFolder()
        Dim fn As String = ""

        If last_savePicture_path.Length = 0 Then
            fn = SaveFolder_path  'フォーム3で指定されているはず
            If fn.Length = 0 Then
                fn = path_s2z("savefiles")
                If folder_exist(fn) <= 0 Then
                    MkDir(fn)
                End If
            End If
        Else
            fn = System.IO.Path.GetDirectoryName(last_savePicture_path)
        End If

        Try
            System.Diagnostics.Process.Start(fn)
        Catch ex As Exception
            log1write("【エラー】保存先を開くでエラーが発生しました。" & fn & " " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every file named tmp_* in BB_thumbnail_folder, or in S_wwwroot when that folder
    ''' setting is empty. The search includes all subfolders. count counts deletefile calls, not
    ''' confirmed deletions.
    ''' </summary>
    Private Sub delete_mp4_tmp()
        Dim fn As String = S_wwwroot 'mp4一時保存先が指定されていない場合ルートフォルダを見る
        If BB_thumbnail_folder.Length > 0 Then
            fn = BB_thumbnail_folder
        End If

        Dim count As Integer = 0

        If fn.Length > 0 Then
            If folder_exist(fn) = 1 Then
                Try
                    Dim pic_list() As String
                    ' GetFiles with AllDirectories collects the whole list first. An access error
                    ' anywhere in the tree goes to the Catch before any file is deleted.
                    pic_list = System.IO.Directory.GetFiles(fn, "tmp_*", System.IO.SearchOption.AllDirectories)
                    If (Not pic_list Is Nothing) AndAlso pic_list.Length > 0 Then
                        For Each A As String In pic_list
                            deletefile(A)
                            count += 1
                        Next
                    End If
                Catch ex As Exception
                    log1write("【エラー】delete_mp4_tmp()内でエラーが発生しました。" & ex.Message)
                End Try
            Else
                log1write("【エラー】delete_mp4_tmp()内でエラーが発生しました。フォルダが存在しません。" & fn)
            End If
        Else
            log1write("【エラー】delete_mp4_tmp()内でエラーが発生しました。一時mp4用フォルダが指定されていません")
        End If

        If count > 0 Then
            log1write("必要無くなったmp4一時ファイルを削除しました。フォルダ " & fn)
        End If
    End Sub

    ''' <summary>
    ''' Components are released only when disposing is True. The Finally block ensures the base Form
    ''' is always disposed, even if components.Dispose throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
