' Backs the main form's context menus and tray icon. Check marks mirror integer flag fields, and
' the log and settings windows are raised on demand. A thumbnail is saved either by re-encoding
' its displayed image as JPEG or by downloading its URL asynchronously. Images are hidden through
' an NG list, and each click action is dispatched by a numeric code. A thumbnail is identified by
' a tag string whose fields are split on "_|-". One lazily created WebClient, with a single
' completion handler, is shared by every save path. That handler reports using
' downloadClient_filename and downloadClient_url, which hold only the most recent request.
Imports System.IO
Imports System.Net

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'コンテキストメニュー開いた時に
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' Each option is stored as an Integer flag, so opening the menu copies the flags onto the
        ' check marks. Only the value 1 shows a check; 0 or any other value clears it.
        If show_titlebar = 1 Then
            ShowTitleBar.Checked = True
        Else
            ShowTitleBar.Checked = False
        End If
        If hidden_by_TvtComment = 1 Then
            HiddenByTvtComment.Checked = True
        Else
            HiddenByTvtComment.Checked = False
        End If
        If show_titlebar_form3 = 1 Then
            ShowTitleBar_Form3.Checked = True
        Else
            ShowTitleBar_Form3.Checked = False
        End If

        If always_mostTop = 1 Then
            常に最前面に表示ToolStripMenuItem.Checked = True
        Else
            常に最前面に表示ToolStripMenuItem.Checked = False
        End If

    End Sub

    'ログ表示
    Private Sub ログToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ログToolStripMenuItem.Click

        ' Show alone does not raise a window that is already open behind others, so BringToFront
        ' follows it.
        Form2.Show()
        Form2.BringToFront()
    End Sub

    '設定
    Private Sub 設定ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 設定ToolStripMenuItem.Click

        Form4.Show()
        Form4.BringToFront()
    End Sub


    ' タスクトレイアイコンをダブルクリックすると、ウィンドウを表示する
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        ' The window is restored only when it is minimized or hidden. A window that is already
        ' visible in Normal or Maximized state is left untouched, and so is the counter reset
        ' below.
        Dim visible_flag As Boolean = False
        If Me.WindowState = FormWindowState.Minimized Then
            visible_flag = True
        End If
        If visible_flag = True Or Me.Visible = False Then
            Me.Visible = True
            Me.Show()
            ' Forcing Normal brings a minimized window back, and it also means a hidden window
            ' that had been maximized returns in Normal size.
            Me.WindowState = FormWindowState.Normal

            Me.BringToFront()

            Me.Focus()

            ' The missing counter is cleared only when the window was actually brought back by the
            ' user.
            TvtCommentProcess_missing_count = 0
        End If
    End Sub

    '内蔵ビューア(Form3) のタイトルバー表示・非表示をトグルする
    Private Sub ShowTitleBar_Form3_Click(sender As Object, e As EventArgs) Handles ShowTitleBar_Form3.Click
        ' Clicks are ignored until start_ok is 1. The viewer's title bar is changed only while
        ' that window is in Normal state.
        If start_ok = 1 Then
            Form3.Show()
            If Form3.WindowState <> FormWindowState.Normal Then
                MsgBox("ビューアウィンドウ状態で無いときは変更できません")
            Else
                ' The check mark was synced from show_titlebar_form3 when the menu opened, so it
                ' is read as the current state. Checked means the bar is shown now, and this click
                ' hides it.
                If ShowTitleBar_Form3.Checked Then
                    show_titlebar_form3 = 0
                    Form3.F_hidden_titlebar()
                Else
                    show_titlebar_form3 = 1
                    Form3.F_show_titlebar()
                End If
            End If
        End If
    End Sub

    '警告欄にテキストを表示
    Public Sub show_warning(ByVal text As String, Optional ByVal duration_sec As Integer = 0)
        ' The label text changes at once. Only the recorded start time encodes how long the
        ' message should stay.
        Dim start_utime = time2unix(Now)
        LabelWarning.Text = text
        ' A positive duration shifts the start time by duration_sec minus labelWarningDuration. An
        ' elapsed-time test against labelWarningDuration then ends after duration_sec. For
        ' example, with labelWarningDuration 5 and duration_sec 20, the start becomes now+15, and
        ' 5 seconds of elapsed time are reached 20 seconds from now. Zero or a negative value
        ' keeps the default duration.
        If duration_sec > 0 Then
            start_utime = start_utime + (duration_sec - labelWarningDuration)
        End If
        labelWarning_start_utime = start_utime
    End Sub

    'ファイルを上書き保存
    Private Sub FileSave_Click(sender As Object, e As EventArgs) Handles FileSave.Click
        Try
            Dim puStrs() As String
            ' FileSave.Tag holds the PictureBox index, the file name and, optionally, the source
            ' URL. Split treats "_|-" as one whole delimiter. With fewer than two fields the click
            ' does nothing.
            puStrs = Split(FileSave.Tag.ToString, "_|-")
            If puStrs.Length >= 2 Then

                Dim savefolder As String = SaveFolder_path
                ' An empty SaveFolder_path falls back to a "savefiles" folder, which is created
                ' when folder_exist reports 0 or less. A configured folder that does not exist is
                ' not created; it is reported below instead.
                If savefolder.Length = 0 Then
                    savefolder = path_s2z("savefiles")
                    If folder_exist(savefolder) <= 0 Then
                        MkDir(savefolder)
                    End If
                End If

                If folder_exist(savefolder) = 1 Then
                    Dim Num As Integer = Val(puStrs(0))
                    Dim filename As String = puStrs(1)


                    ' Names containing "iconjpg_" mark video entries, which this menu refuses to
                    ' save.
                    If filename.IndexOf("iconjpg_") < 0 Then

                        ' Re-encoding as JPEG would keep only one frame, so a GIF with a URL field
                        ' is downloaded from its source instead. A GIF without a URL field falls
                        ' through to JPEG re-encoding.
                        If Path.GetExtension(puStrs(1)) = ".gif" And puStrs.Length >= 3 Then '元がアニメーションgif
                            ' The client and its handler are created once and reused. Adding the
                            ' handler on every save would make one completion fire several
                            ' reports.
                            If downloadClient Is Nothing Then
                                downloadClient = New WebClient
                                AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
                            End If
                            Dim uri As Uri = New Uri(puStrs(2))
                            log1write(savefolder & "\" & filename & "として保存します")
                            ' These fields are overwritten by each request, and the completion
                            ' handler reads them. WebClient refuses a second DownloadFileAsync
                            ' while one is running, and that exception reaches the outer Catch as
                            ' a message box.
                            downloadClient_filename = savefolder & "\" & filename
                            downloadClient_url = puStrs(2)
                            downloadClient.DownloadFileAsync(uri, savefolder & "\" & filename)
                        Else

                            ' A query-style name such as "photo?format=jpg&name=small" becomes
                            ' "photo.jpg". A "?" at position 0 does not qualify, because IndexOf
                            ' must be greater than 0.
                            If filename.IndexOf("?") > 0 And filename.IndexOf("format=jpg") > 0 Then
                                filename = filename.Substring(0, filename.IndexOf("?")) & ".jpg"
                            End If

                            Try
                                ' The image shown in the PictureBox is written as JPEG, whatever
                                ' extension the file name carries.
                                _PictureBox(Num).Image.Save(IO.Path.Combine(savefolder, filename), Imaging.ImageFormat.Jpeg)
                                show_warning(savefolder & "\" & filename & "を保存しました")
                                log1write(savefolder & "\" & filename & "を保存しました")
                            Catch ex As Exception
                                log1write("エラーが発生したためURLからダウンロードして保存を試みます。" & ex.Message)
                                ' A partly written file from the failed Save is removed before the
                                ' same path is reused as the download target.
                                If file_exist(savefolder & "\" & filename) = 1 Then DeleteFile(savefolder & "\" & filename)
                                If downloadClient Is Nothing Then
                                    downloadClient = New WebClient
                                    AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
                                End If
                                Dim uri As Uri = New Uri(puStrs(2))
                                log1write(savefolder & "\" & filename & "として保存します")
                                downloadClient_filename = savefolder & "\" & filename
                                downloadClient_url = puStrs(2)
                                downloadClient.DownloadFileAsync(uri, savefolder & "\" & filename)
                            End Try

                        End If
                    Else
                        MsgBox("動画の保存には対応していません")
                    End If

                Else
                    MsgBox("【エラー】フォルダ " & savefolder & "が存在しません")
                End If
            End If

        Catch ex As Exception
            MsgBox("【エラー】FileSave_Clickでエラーが発生しました。" & ex.Message)
        End Try


    End Sub

    'ファイルに名前を付けて保存
    Private Sub FileSaveAs_Click(sender As Object, e As EventArgs) Handles FileSaveAs.Click
        Try
            Dim puStrs() As String
            ' Save As reads the same FileSave.Tag, so both menu items act on whichever thumbnail
            ' last set that tag.
            puStrs = Split(FileSave.Tag.ToString, "_|-")
            If puStrs.Length >= 2 Then
                Dim Num As Integer = Val(puStrs(0))
                Dim filename As String = puStrs(1)

                If filename.IndexOf("iconjpg_") < 0 Then
                    If filename.IndexOf("?") > 0 And filename.IndexOf("format=jpg") > 0 Then
                        filename = filename.Substring(0, filename.IndexOf("?")) & ".jpg"
                    End If
                    Dim sfd As New System.Windows.Forms.SaveFileDialog()
                    sfd.FileName = filename

                    ' The starting folder is chosen in order: the last Save As folder, then
                    ' SaveFolder_path, then C:\.
                    If SaveFolderAs_path.Length > 0 Then
                        sfd.InitialDirectory = SaveFolderAs_path
                    Else
                        If SaveFolder_path.Length > 0 Then
                            sfd.InitialDirectory = SaveFolder_path
                        Else
                            sfd.InitialDirectory = "C:\"
                        End If
                    End If
                    'ファイルフィルタリング
                    sfd.Filter = "すべてのファイル(*.*)|*.*"
                    sfd.FilterIndex = 2

                    'タイトルを設定する
                    sfd.Title = "保存先のファイルを選択してください"
                    'ダイアログボックスを閲覧するときに、古いフォルダを復元する
                    sfd.RestoreDirectory = True
                    '既に存在するファイル名を指定したとき警告する
                    sfd.OverwritePrompt = True
                    '存在しないパスが指定されたとき警告を表示する
                    sfd.CheckPathExists = True
                    If sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        ' The chosen folder is remembered, so the next Save As dialog opens there.
                        SaveFolderAs_path = Path.GetDirectoryName(sfd.FileName)
                        ' If the folder check fails, the remembered folder is cleared so the next
                        ' dialog falls back to SaveFolder_path or C:\.
                        If folder_exist(SaveFolderAs_path) = 1 Then
                            ' The GIF test looks at the tag's original name, not the name typed
                            ' into the dialog, so a GIF is still downloaded even if it is renamed.
                            If Path.GetExtension(puStrs(1)) = ".gif" And puStrs.Length >= 3 Then
                                '元がアニメーションgif
                                If downloadClient Is Nothing Then
                                    downloadClient = New WebClient
                                    AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
                                End If
                                Dim uri As Uri = New Uri(puStrs(2))
                                log1write(sfd.FileName & "として保存します")
                                downloadClient_filename = sfd.FileName
                                downloadClient_url = puStrs(2)
                                downloadClient.DownloadFileAsync(uri, sfd.FileName)
                            Else
                                Dim sfd_filename As String = sfd.FileName
                                ' The dialog path is cleaned of the query pattern again, because
                                ' the user may have typed or kept such a name.
                                If sfd_filename.IndexOf("?") > 0 And sfd_filename.IndexOf("format=jpg") > 0 Then
                                    sfd_filename = sfd_filename.Substring(0, sfd_filename.IndexOf("?")) & ".jpg"
                                End If
                                Try
                                    ' JPEG data goes to the cleaned path, while the messages below
                                    ' show the path exactly as chosen in the dialog.
                                    _PictureBox(Num).Image.Save(sfd_filename, Imaging.ImageFormat.Jpeg)
                                    show_warning(sfd.FileName & "を保存しました")
                                    log1write(sfd.FileName & "を保存しました")
                                Catch ex As Exception
                                    log1write("エラーが発生したためURLからダウンロードして保存を試みます。" & ex.Message)
                                    ' Any partial output from the failed Save is removed before
                                    ' the download writes to the same path.
                                    If file_exist(sfd.FileName) = 1 Then DeleteFile(sfd.FileName)
                                    If downloadClient Is Nothing Then
                                        downloadClient = New WebClient
                                        AddHandler downloadClient.DownloadFileCompleted, AddressOf downloadClient_DownloadFileCompleted
                                    End If
                                    Dim uri As Uri = New Uri(puStrs(2))
                                    log1write(sfd.FileName & "として保存します")
                                    downloadClient_filename = sfd.FileName
                                    downloadClient_url = puStrs(2)
                                    downloadClient.DownloadFileAsync(uri, sfd.FileName)
                                End Try
                            End If
                        Else
                            MsgBox("【エラー】フォルダ " & SaveFolderAs_path & "が存在しません")
                            SaveFolderAs_path = ""
                        End If

                    End If
                Else
                    MsgBox("動画の保存には対応していません")
                End If
            End If

        Catch ex As Exception
            MsgBox("【エラー】FileSaveAs_Clickでエラーが発生しました。" & ex.Message)
        End Try
    End Sub

    'gif画像保存 ダウンロードメソッドの完了時の処理
    Private Sub downloadClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        'ファイルのダウンロードが完了した時に呼び出される
        'キャンセルされたか調べる
        If e.Cancelled Then
            ' WebClient raises this event through the synchronization context captured when the
            ' download started, so in a form it runs on the UI thread and can touch the label.
            ' Cancel and error clear the recorded request, while success keeps it until the next
            ' save overwrites it.
            show_warning("【エラー】" & downloadClient_url & "のダウンロードがキャンセルされました")
            log1write("【エラー】" & downloadClient_url & "のダウンロードがキャンセルされました")
            downloadClient_filename = ""
            downloadClient_url = ""
        ElseIf e.Error IsNot Nothing Then
            '例外が発生したか調べる
            '例外が発生した時は、e.Errorに例外が渡される
            show_warning("【エラー】" & downloadClient_url & "のダウンロードでエラーが発生しました。" & e.Error.Message)
            log1write("【エラー】" & downloadClient_url & "のダウンロードでエラーが発生しました。" & e.Error.Message)
            downloadClient_filename = ""
            downloadClient_url = ""
        Else
            '成功した時の処理
            show_warning(downloadClient_filename & "を保存しました")
            log1write(downloadClient_filename & "を保存しました")
        End If
    End Sub

    'pictureBox 削除 
    Private Sub 削除ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 削除ToolStripMenuItem.Click
        ' ContextMenuStrip2.Tag holds the name of the PictureBox the menu was opened on. Mode 0
        ' hides only that one image.
        img_to_ng(ContextMenuStrip2.Tag.ToString, 0)
    End Sub

    'img_to_ng 削除メソッド 
    '第一引数 PictureBoxの Tag、第二引数 1=2つ以上の場合一括で非表示
    'Form3を開いている場合は次の画像を表示する
    Public Sub img_to_ng(ByVal name As String, Optional ByVal all_in_res As Integer = 0)
        ' Field 1 of the tag is an index into image_list and field 2 is the image URL. Both must
        ' be present and valid, or the call only logs the bad tag.
        Dim puStrs() As String
        '消去するレス番号
        Dim img_to_ng_resnumber As Integer = -1
        Dim img_to_ng_url As String = ""
        puStrs = Split(name, "_|-")
        If puStrs.Length >= 3 Then
            '消去するレス番号
            If IsNumeric(puStrs(1)) Then
                img_to_ng_resnumber = Val(puStrs(1))
                img_to_ng_url = puStrs(2)
            End If
        End If

        If (img_to_ng_resnumber >= 0) And (img_to_ng_url.Length > 0) Then


            'メニューを開いた時点の form3 に表示していた画像。Form3.Tag
            Dim name_form3 As String = ""
            Dim resnumber_form3 As Integer = -1
            Dim utime_form3 As Integer = 0
            Dim UserID_form3 As String = ""
            ' The viewer's current image is captured before image_list changes. That lets the code
            ' decide afterwards whether the viewer is showing something that has just been hidden.
            If form3_start_ok = 1 Then
                If Form3.Tag IsNot Nothing Then
                    name_form3 = Form3.correct_me_tag()
                    puStrs = Split(name_form3, "_|-")
                    If puStrs.Length >= 3 Then
                        If IsNumeric(puStrs(1)) Then
                            If Val(puStrs(1)) >= 0 Then
                                ' The viewer tag's field 1 is also an image_list index. Its
                                ' ResNumber, utime and UserID together identify the post the image
                                ' came from.
                                resnumber_form3 = image_list(Val(puStrs(1))).ResNumber
                                utime_form3 = image_list(Val(puStrs(1))).utime
                                UserID_form3 = image_list(Val(puStrs(1))).UserID
                            End If
                        End If
                    End If
                End If
            End If


            '該当するレス番号のレス番号リストの .invisible を 1 にする
            'falseではなく数値なのは trueの場合-1になるため、「全てのtrueを取得する」処理が常に失敗してしまう為。
            '「指定レス番号を除くをtrue」等の処理はやりようがある
            Dim resnumber_temp As Integer = -1
            Dim utime_temp As Integer = 0
            Dim UserID_temp As String = ""
            ' Mode 0 hides a single entry and adds its URL to the NG list. Any other mode hides
            ' every entry whose ResNumber, utime and UserID all match, meaning every image of the
            ' same post.
            If all_in_res = 0 Then
                image_list(img_to_ng_resnumber).invisible = 1
                NG_urls_add(img_to_ng_url, 0)
                log1write("【NG処理】" & img_to_ng_url & "を表示しないようにしました")
            Else
                resnumber_temp = image_list(img_to_ng_resnumber).ResNumber
                utime_temp = image_list(img_to_ng_resnumber).utime
                UserID_temp = image_list(img_to_ng_resnumber).UserID
                ' Without a non-negative ResNumber and a positive utime, nothing is hidden, but
                ' the thumbnails are still refreshed.
                If (resnumber_temp >= 0) And (utime_temp > 0) Then
                    For i As Integer = 0 To image_list.Length - 1
                        If image_list(i).ResNumber = resnumber_temp And image_list(i).utime = utime_temp And image_list(i).UserID = UserID_temp Then
                            image_list(i).invisible = 1
                            NG_urls_add(image_list(i).url, 0)
                            log1write("【NG処理】" & image_list(i).url & "を表示しないようにしました")
                        End If
                    Next

                End If
            End If

            '画面の表示を更新。
            show_PictureBoxs()

            ' The viewer reacts only if it shows an affected image. Mode 0 compares the whole tag
            ' strings, and group mode compares the identity of the post.
            Dim flag_ng As Integer = 0

            If all_in_res = 0 Then
                If name_form3 = name Then
                    flag_ng = 1
                End If
            Else
                If resnumber_form3 = resnumber_temp And resnumber_form3 >= 0 And UserID_form3 = UserID_temp And utime_form3 = utime_temp Then
                    flag_ng = 1
                End If
            End If


            If flag_ng = 1 Then
                If form3_start_ok = 1 Then
                    If (Not Form3 Is Nothing) And Form3.IsDisposed = False Then
                        ' A minimized viewer is left as it is. Otherwise it is told which
                        ' image_list index was removed.
                        If Form3.WindowState <> FormWindowState.Minimized Then
                            Form3.deleted_now_Picture(img_to_ng_resnumber)
                        End If
                    End If
                End If
            End If

        Else
            '不正な引数が渡された場合
            log1write("消去に必要なパラメータが不正です。" & name)
        End If

    End Sub

    'データを関連付けされたアプリで開く
    Private Sub データを関連付けアプリで開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles データを関連付けアプリで開くToolStripMenuItem.Click
        ' Codes 1, 2 and 3 select opening the file, opening it in the viewer, and opening its URL,
        ' as dispatched by MouceClickedSelect.
        MouceClickedSelect(ContextMenuStrip2.Tag.ToString, 1)
    End Sub

    '内蔵ビューアーで開く
    Private Sub データをビューアーで開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles データをビューアーで開くToolStripMenuItem.Click
        MouceClickedSelect(ContextMenuStrip2.Tag.ToString, 2)
    End Sub

    '表示されているリンクURLを関連付けされたアプリで開く
    Private Sub URLを関連付けされたアプリで開くToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles URLを関連付けされたアプリで開くToolStripMenuItem.Click
        MouceClickedSelect(ContextMenuStrip2.Tag.ToString, 3)
    End Sub

    'クリックされた時にアプリを開いたり、ビューアーを開く
    'param1=クリックされた PictureBoxの name = Tag
    'param2=処理番号 1=ファイルを関連付けされたアプリで開く, 2=内蔵ビューアーでファイルを開く, 3=URLを関連付けされたアプリで開く, 
    Public Sub MouceClickedSelect(ByVal name As String, ByVal do1 As Integer)

        ' puNum is the image_list index from tag field 1. Num, parsed separately below, is the
        ' PictureBox index, and the two need not be equal.
        Dim puNum As Integer = -1
        Dim nowTime As DateTime = Now
        Dim unix As Integer = time2unix(nowTime)

        Dim puStrs() As String
        ' The tag is split on the first entry of M_共通変数.puStrs. Names with fewer than three fields
        ' are only logged.
        puStrs = Split(name, M_共通変数.puStrs(0))
        If puStrs.Length >= 3 Then
            If IsNumeric(puStrs(1)) Then
                puNum = Val(puStrs(1))
            End If
            If debug_mode > 0 Then
                log1write("■■MouseClickedSelect tag=" & name)
            End If

            ' An empty URL field is filled from image_list, but only in this local array; the name
            ' passed on stays unchanged.
            If puStrs(2).Length = 0 And puNum >= 0 Then
                puStrs(2) = image_list(puNum).url
                If debug_mode > 0 Then
                    log1write("■■MouseClickedSelect tagを修正しました。url=d(2)=" & puStrs(2))
                End If
            End If

            ' Num is the text between "image" and the next "_|-" in the name. If it is not
            ' numeric, no action runs and nothing is logged.
            Dim Num As String = Instr_pickup(name, "image", "_|-", 0, Integer.MaxValue)
            If IsNumeric(Num) Then
                If puNum >= 0 Then
                    If If(image_list(puNum).movie_url, "").Length > 0 Then
                        ' For entries with a movie URL, codes 1 and 3 are redirected to code 80,
                        ' which plays the movie.
                        If do1 = 1 Or do1 = 3 Then
                            do1 = 80
                        ElseIf do1 = 2 And view_movie_by_app = 1 Then
                            ' The Unix seconds and the milliseconds padded to three digits are
                            ' concatenated into a millisecond count. For example, 1000 seconds and
                            ' 7 ms give "1000"&"007", which is 1000007.
                            Dim start_longtime As Long = Long.Parse(time2unix(nowTime).ToString & nowTime.Millisecond.ToString("D3"))
                            ' Code 2 also becomes playback during auto scrolling, or in wheel mode
                            ' once 500 ms or more have passed since the last wheel time in the
                            ' same units.
                            If AutoScroll Or (wheel_do = 1 And (start_longtime - wheel_last_longtime >= 500)) Then
                                do1 = 80
                            End If
                        End If
                    End If
                End If

                Select Case do1
                    Case 1
                        '動画ならmovie_auto_playが 1 の時動画をダウンロードして自動再生
                        'それ以外はファイルを関連付けされたアプリで開く
                        Try
                            ' The extension comes from the URL path, or from a format= query value
                            ' when the path has none.
                            Dim filename As String = Path.GetExtension(puStrs(2))
                            If filename.Length = 0 Then
                                If puStrs(2).IndexOf("format=jpg") > 0 Then
                                    filename = ".jpg"
                                ElseIf puStrs(2).IndexOf("format=gif") > 0 Then
                                    filename = ".gif"
                                ElseIf puStrs(2).IndexOf("format=png") > 0 Then
                                    filename = ".png"
                                End If
                            End If
                            Select Case filename
                                Case ".jpg"
                                    ' The saved file is re-encoded from the displayed image and
                                    ' written to a relative "temp" path, so it lands in the
                                    ' current working directory.
                                    _PictureBox(Val(Num)).Image.Save("temp" & filename, Imaging.ImageFormat.Jpeg)
                                Case ".jpeg"
                                    _PictureBox(Val(Num)).Image.Save("temp" & filename, Imaging.ImageFormat.Jpeg)
                                Case ".gif"
                                    _PictureBox(Val(Num)).Image.Save("temp" & filename, Imaging.ImageFormat.Gif)
                                Case ".png"
                                    _PictureBox(Val(Num)).Image.Save("temp" & filename, Imaging.ImageFormat.Png)
                            End Select

                            ' Passing a file name opens it with the application associated with
                            ' its extension.
                            Process.Start("temp" & filename)
                        Catch ex As Exception
                            log1write("【エラー】データを関連付けされたアプリでのオープン中にエラーが発生しました。" & "name=" & name & " " & ex.Message)
                            show_warning("関連付けされたアプリでのオープンに失敗しました")
                            If debug_mode = 1 Then
                                ' In debug mode 1, the red background flags the failure visibly.
                                Me.BackColor = Color.Red
                            End If
                        End Try

                    Case 2
                        'form3がstartすでに終わっていて使える状態であれば内蔵ビューア起動。
                        If debug_mode > 0 Then
                            log1write("■MouseClickedSelect内蔵ビューア表示" & " tag=" & name)
                        End If

                        ' The viewer is shown first and brought out of a minimized state, so the
                        ' image swap below happens in a visible window.
                        Form3.Show()
                        If Form3.WindowState = FormWindowState.Minimized Then
                            Form3.WindowState = FormWindowState.Normal
                        End If

                        Try
                            Dim extension As String = Path.GetExtension(puStrs(2))
                            If extension.Length = 0 Then
                                If puStrs(2).IndexOf("format=jpg") > 0 Then
                                    extension = ".jpg"
                                ElseIf puStrs(2).IndexOf("format=gif") > 0 Then
                                    extension = ".gif"
                                ElseIf puStrs(2).IndexOf("format=png") > 0 Then
                                    extension = ".png"
                                End If
                            End If

                            ' Image.FromFile keeps its file locked until the image is disposed.
                            ' The previous viewer image, which may hold temp_anime.gif, is
                            ' therefore disposed before the file is overwritten.
                            If extension = ".gif" Then
                                Dim tempImage As Image = Form3.PictureBox1.Image
                                Form3.PictureBox1.Image = Nothing
                                If Not (tempImage Is Nothing) Then
                                    tempImage.Dispose()
                                End If

                                Try
                                    _PictureBox(Val(Num)).Image.Save("temp_anime" & extension, Imaging.ImageFormat.Gif)
                                    Dim tempImage_new As Image = Image.FromFile("temp_anime" & extension)
                                    Dim tempImage_old As Image = Form3.PictureBox1.Image
                                    Form3.PictureBox1.Image = tempImage_new

                                    If tempImage_old IsNot Nothing Then
                                        tempImage_old.Dispose()
                                    End If
                                    ' The response text label returns to its starting top position
                                    ' whenever a new image is shown.
                                    Form3.LabelResTextShadow6.Top = Form3.LabelResText_start_top

                                Catch ex As Exception
                                    show_warning("【エラー】gif表示でエラーが発生しました。" & ex.Message)
                                    log1write("【エラー】gif表示でエラーが発生しました。" & ex.Message)
                                End Try
                            ElseIf extension.Length > 0 Then
                                Try
                                    Dim tempImage As Image = Form3.PictureBox1.Image
                                    ' The viewer gets its own clone, so disposing the viewer's
                                    ' image later cannot destroy the thumbnail. A PictureBox
                                    ' without an image shows a clone of image_error_jpg instead.
                                    If _PictureBox(Val(Num)).Image IsNot Nothing Then
                                        Form3.PictureBox1.Image = _PictureBox(Val(Num)).Image.Clone
                                    Else
                                        Form3.PictureBox1.Image = image_error_jpg.Clone
                                    End If
                                    If tempImage IsNot Nothing Then
                                        tempImage.Dispose()
                                    End If
                                    Form3.LabelResTextShadow6.Top = Form3.LabelResText_start_top
                                Catch ex As Exception
                                    log1write("【エラー】MouseClickedSelect内 画像入れ替え＆解放に失敗しました。" & ex.Message)
                                End Try

                            End If
                            ' The tag is set before set_tooltip runs, because the tooltip is built
                            ' after the new tag is in place.
                            form3_tag_fromMouseClick_temp = name
                            Form3.Tag = name
                            Form3.set_tooltip()
                            '最前面に
                            Form3.BringToFront()
                            ' The viewer's timestamp restarts from this moment.
                            form3CloseSec_utime = time2unix(Now)

                            '表示中の中で被っているレス番号追加情報を削除
                            If puNum >= 0 And form3_ResText_ON = 1 Then
                                clear_add_anchored_info(puNum)
                            End If


                        Catch ex As Exception
                            log1write("【エラー】MouseClickedSelect内Case2でエラーが発生しました。" & "name=" & name & " " & ex.Message)
                            If debug_mode = 1 Then
                                Me.BackColor = Color.Red
                            End If
                        End Try
                    Case 3
                        'URLを関連付けされたアプリで開く
                        Try
                            Dim linkUri As Uri = Nothing
                            ' Only absolute http and https URLs are passed to the shell; any other
                            ' text or scheme is logged instead.
                            If Uri.TryCreate(puStrs(2), UriKind.Absolute, linkUri) AndAlso (linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps) Then
                                Process.Start(linkUri.AbsoluteUri)
                            Else
                                log1write("【エラー】URLとして開けないリンクです。" & "name=" & name)
                            End If
                        Catch ex As Exception
                            log1write("【エラー】MouseClickedSelect内Case3でエラーが発生しました。" & "name=" & name & " " & ex.Message)
                        End Try

                    ' Code 4 closes the viewer unless it is minimized.
                    Case 4
                        'From3.Visible = False としたい
                        If form3_start_ok = 1 Then
                            If (Not Form3 Is Nothing) And Form3.IsDisposed = False Then
                                If Form3.WindowState = FormWindowState.Minimized Then
                                    'nop
                                Else
                                    Form3.Close()
                                End If
                            End If
                        End If
                    ' Code 5 toggles between Normal and Maximized only while the viewer is
                    ' visible, and it never reopens a hidden viewer.
                    Case 5
                        '内蔵ビューアーを隠している場合再度表示せず、
                        '表示している場合最大化 or 元に戻す
                        If form3_start_ok = 1 Then
                            If (Not Form3 Is Nothing) And Form3.IsDisposed = False Then
                                If Form3.Visible = True Then
                                    If Form3.WindowState = FormWindowState.Normal Then
                                        Form3.WindowState = FormWindowState.Maximized
                                    ElseIf Form3.WindowState = FormWindowState.Maximized Then
                                        Form3.WindowState = FormWindowState.Normal
                                    End If
                                End If
                            End If
                        End If
                    Case 6
                        '削除
                        img_to_ng(name)
                    Case 7
                        '全画面表示
                        If form3_start_ok = 1 Then
                            If (Not Form3 Is Nothing) And Form3.IsDisposed = False Then
                                If Form3.Visible = True Then
                                    ' Maximized shows the image at natural size in the centre,
                                    ' while Normal scales it to fit with Zoom.
                                    If Form3.WindowState = FormWindowState.Normal Then
                                        Form3.WindowState = FormWindowState.Maximized
                                        Form3.PictureBox1.SizeMode = PictureBoxSizeMode.CenterImage
                                    ElseIf Form3.WindowState = FormWindowState.Maximized Then
                                        Form3.WindowState = FormWindowState.Normal
                                        Form3.PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                                    End If
                                End If
                            End If
                        End If
                    Case 8
                        '全てのウィンドウで全画面表示切替
                        If form3_start_ok = 1 Then
                            ' The viewer's own full-screen toggle is its code 6.
                            If Form3.Visible = True Then
                                Form3.MouceClickedSelect(6)
                            End If
                        End If

                    ' Code 80 is reached from the movie redirection above, which happens only with
                    ' a non-negative puNum.
                    Case 80
                        'index=puNum の動画をダウンロードして自動再生
                        play_movie(image_list(puNum).movie_url, name)
                    ' Code 9 adds the URL to the mosaic list, then reloads the image so the change
                    ' takes effect at once.
                    Case 9
                        'モザイク白消し追加
                        add_MosaicWhiteURL(puStrs(2))
                        Reload_Image(name)
                End Select
            End If
        Else
            ' Fewer than three fields means the name cannot be used, so it is logged.
            log1write("【エラー】不正なPictureBox名です。" & name)
        End If

    End Sub


    '常に最前面に表示 チェックボックス変更時
    Private Sub 常に最前面に表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 常に最前面に表示ToolStripMenuItem.Click
        ' The check mark is read as the state before the click, so a checked item turns top-most
        ' off. The viewer follows through From3_IsTopMost, while this form is changed directly.
        If 常に最前面に表示ToolStripMenuItem.Checked Then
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

    '背景画面の0,0地点との差分を取得し、window_sa_left, window_sa_top にセット
    Private Sub set_Window00_sa()

        ' PointToScreen of the client origin minus the window position gives the left border width
        ' and the height of the title bar plus the top border. For example, a window at (100,200)
        ' with its client origin at (108,231) gives left 8 and top 31.
        Dim P1 As Point = New Point(0, 0)
        Dim window_sa_left1 As Integer = Me.PointToScreen(P1).X - Me.Location.X
        Dim window_sa_top1 As Integer = Me.PointToScreen(P1).Y - Me.Location.Y
        ' A form without a border gives 0 here, so the previous values are kept and the failure is
        ' only logged.
        If (window_sa_left1 > 0) And (window_sa_top1 > 0) Then
            window_sa_left = window_sa_left1 ' タイトルバーの高さと枠の厚みの計算結果を加えた値をセット
            window_sa_top = window_sa_top1
            log1write("タイトルバーの高と枠線の幅を取得しました。top=" & window_sa_top & " left=" & window_sa_left)
        Else
            log1write("タイトルバーの高と枠線の幅の取得に失敗しました")
        End If

    End Sub


End Class
