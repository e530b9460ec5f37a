' Downloads thumbnail images on worker threads and posts them to the form's picture boxes, and
' handles closing, resizing and title-bar toggles of the main form. download_image parses one
' request string, picks a User-Agent through useragent_by_sites, and downloads the bytes,
' re-fetching gzip bodies through get_gzip_image. It then decodes them, optionally stamps a movie
' mark, blurs matching URLs through Mosaic, and hands the image to add_PictureBox_exchange_cues.
' _PictureBox_imageURL is shared state: each request writes its URL key first and checks it again
' before posting, so a request overtaken by a newer one for the same box is discarded. Closing is
' two-step: a user close only minimizes until force_close is set by quit_Click, and FormClosed
' releases the shared images last.
Imports System.Net
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expects o to be a String of up to five "_|_"-separated fields: box index, image URL,
    ''' User-Agent, viewer tag and movie URL. With fewer than two fields the method does nothing at
    ''' all. For example "3_|_&lt;url&gt;" loads that URL into box 3 with the default agent and no
    ''' tag.
    ''' </summary>
    Private Sub download_image(ByVal o As Object)
        Dim thread_param As String
        Dim user_agent As String = ""
        Dim tag As String = ""
        Dim movie_url As String = ""

        thread_param = CType(o, String)
        Dim arr() As String = Split(thread_param, "_|_")
        If arr.Length >= 2 Then
            Dim pb_number As Integer
            ' Val reads the leading number, so a non-numeric index becomes 0 and targets box 0.
            pb_number = Val(arr(0))
            ' Recording the URL before downloading marks this request as the box's current one;
            ' the key is compared with arr(1) & movie_url before any image is posted.
            _PictureBox_imageURL(pb_number) = arr(1)
            If arr.Length >= 3 Then
                If arr(2).Length > 0 Then
                    user_agent = arr(2).Trim
                End If
            End If

            If arr.Length >= 4 Then
                tag = arr(3)
            End If

            If arr.Length >= 5 Then
                movie_url = arr(4).Trim
                ' The key becomes image URL plus movie URL, the same concatenation used in every
                ' later staleness check; without a fifth field movie_url stays empty and the key
                ' is the image URL alone.
                _PictureBox_imageURL(pb_number) += arr(4).Trim
            End If

            ' A value holding tabs keeps only its second tab-separated field, so "T<TAB>X" becomes
            ' "X".
            If user_agent.IndexOf(vbTab) >= 0 Then
                user_agent = Split(user_agent, vbTab)(1).Trim
            End If

            ' A site rule matching the image URL replaces whatever agent was passed in.
            user_agent = useragent_by_sites(arr(1), user_agent)
            M_ログ.log1write("UserAgent=" & user_agent)

        Dim downloadClient As WebClient = Nothing
        Dim ms As System.IO.MemoryStream = Nothing
        Try

            Dim error_code As Integer = 0
            ' Created per call and disposed in Finally; the header set below applies to every
            ' DownloadData through it, including the local placeholder fetches.
            downloadClient = New WebClient()

            If user_agent.Length > 0 Then
                downloadClient.Headers.Add("User-Agent", user_agent)
            End If

            Dim b As Byte() = Nothing  ' ダウンロードデータ
            Dim check As Integer = 0

            ' Image URLs carrying the marker "iconjpg_nico_" are resolved through the movie URL:
            ' the id is taken from between "/watch/" and the "]" appended to movie_url, which
            ' gives Instr_pickup an end marker right after it.
            If arr(1).IndexOf("iconjpg_nico_") >= 0 Then
                ' Niconico動画UrL時の処理
                Dim nico_id As String
                nico_id = Instr_pickup(movie_url & "]", "/watch/", "]", 0, System.Int32.MaxValue)
                If nico_id.Length > 0 Then
                    Dim info_nico As String
                    ' The thumbnail info response is read as UTF-8 and the thumbnail URL taken
                    ' from its thumbnail_url element; an empty id or empty URL leaves check at 0.
                    info_nico = get_html_by_webclient("http://ext.nicovideo.jp/api/getthumbinfo/" & nico_id, "UTF-8", user_agent, 0)

                    Dim thumb_url As String = Instr_pickup(info_nico, "<thumbnail_url>", "</thumbnail_url>", 0, System.Int32.MaxValue).trim
                    If thumb_url.Length > 0 Then
                        Try
                            b = downloadClient.DownloadData(thumb_url)
                            ' check = 1 skips the direct download below; if the thumbnail fetch
                            ' throws, check stays 0 and arr(1) is tried instead, while error_code
                            ' remains 1.
                            check = 1
                        Catch ex As Exception
                            M_ログ.log1write("【エラー】" & thumb_url & "のダウンロード中にエラーが発生しました[A]。" & ex.Message)
                            b = Nothing
                            error_code = 1
                        End Try
                    End If
                End If
            End If

            If check = 0 Then
                Try
                    b = downloadClient.DownloadData(arr(1))
                Catch ex As Exception
                    M_ログ.log1write("【エラー】" & arr(1) & "のダウンロード中にエラーが発生しました[B]。" & ex.Message)
                    b = Nothing
                    error_code = 1
                End Try
            End If

            If (Not (b Is Nothing)) Then
                ' The bytes 1F 8B open a gzip stream; arr(1) is then requested again with
                ' automatic decompression, and a failed re-fetch yields Nothing without setting
                ' error_code.
                If b.Length > 2 AndAlso (b(0) = &H1F And b(1) = &H8B) Then
                    ' gzipファイルならば取得＆解凍を試みる
                    b = get_gzip_image(arr(1))
                End If
            End If

            If Not (b Is Nothing) Then
                ' An empty body counts as no data, so the fallbacks below apply to it.
                If b.Length = 0 Then
                    b = Nothing
                End If
            End If

            If b Is Nothing Then
                ' Fallback order: a movie URL containing "youtu" gets a placeholder from a local
                ' address, and the GoTo skips the error placeholder even if that fetch also fails.
                ' Otherwise the error placeholder is fetched only when a download threw. If b is
                ' still Nothing, the box gets image_error_jpg further down.
                If movie_url.IndexOf("youtu") >= 0 Then
                    Try
                        b = downloadClient.DownloadData("http://127.0.0.1:40034/iconjpg_youtube_id.jpg")
                    Catch ex As Exception
                        b = Nothing
                    End Try
                    GoTo exit_b_null
                End If
                If error_code = 1 Then
                    Try
                        b = downloadClient.DownloadData("http://127.0.0.1:40034/iconjpg_error_id.jpg")
                    Catch ex As Exception
                        b = Nothing
                    End Try
                End If
            End If
exit_b_null:

            If Not (b Is Nothing) Then

                ms = New System.IO.MemoryStream(b)

                'ImageオブジェクトをPictureBoxコントロールに表示する
                Dim img_drawimage As System.Drawing.Image
                ' FromStream throws on bytes that are not an image; the outer Catch then logs and
                ' posts the error image if the request still owns the box.
                img_drawimage = System.Drawing.Image.FromStream(ms)

                If Not (img_drawimage Is Nothing) Then
                    If movie_url.Length > 0 Then
                        ' Marks are drawn only for movie thumbnails. With movieLogo_on_thumbnail =
                        ' 1 a site icon is blended onto the picture; any other value draws a dark
                        ' box with a green triangle instead.
                        If movieLogo_on_thumbnail = 1 Then
                            ' アイコン型画像を重ね合わせ
                            Try
                                Dim favi_img As System.Drawing.Image = Nothing
                                ' The first substring that matches picks the icon, so a URL
                                ' containing both "youtu" and "nico" gets the first icon. Each is
                                ' a Clone, so disposing it at the end leaves the shared icon
                                ' intact.
                                If movie_url.IndexOf("youtu") >= 0 Then
                                    favi_img = favi_youtube_jpg.Clone
                                ElseIf movie_url.IndexOf("nico") >= 0 Then
                                    favi_img = favi_nico_jpg.Clone
                                ElseIf movie_url.IndexOf("twimg") >= 0 Then
                                    favi_img = favi_tweet_jpg.Clone
                                ElseIf movie_url.IndexOf("imgur") >= 0 Then
                                    favi_img = favi_imgur_jpg.Clone
                                Else
                                    favi_img = favi_other_jpg.Clone
                                End If

                                If Not (favi_img Is Nothing) Then
                                    Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img_drawimage)
                                    If favi_img.Height > 0 And img_drawimage.Height > 0 Then

                                        Dim top_space As Integer = 0
                                        ' top_space is both the left and top margin, a fraction of
                                        ' the image height; for height 90 and division 30 it is 3,
                                        ' and a division of 0 or less means no margin.
                                        If movieLogo_margin_division > 0 Then
                                            top_space = Int(img_drawimage.Height / movieLogo_margin_division)
                                        End If

                                        Dim fy As Integer = img_drawimage.Height
                                        Dim fx As Integer = img_drawimage.Width
                                        ' With division 1 and no margin the icon box is the whole
                                        ' image, fx by fy. Otherwise its height is the image
                                        ' height over the division and its width follows the
                                        ' icon's aspect: height 120, division 4 and a 64x48 icon
                                        ' give fy 30 and fx 40.
                                        If movieLogo_height_division <> 1 Or top_space > 0 Then
                                            If movieLogo_height_division > 0 Then
                                                Dim int_fy As Double = img_drawimage.Height / movieLogo_height_division
                                                fy = Int(int_fy)

                                                Dim fd As Double
                                                fd = favi_img.Width / favi_img.Height
                                                fx = Int(int_fy * fd)
                                            End If
                                        End If

                                        ' アイコンマークのサイズを決定
                                        Dim dstX As Integer = 0  '合成先の描画開始Ｘ位置
                                        Dim dstY As Integer = 0  '合成先の描画開始Ｙ位置
                                        Dim dstW As Integer = fx   '合成先の描画幅
                                        Dim dstH As Integer = fy   '合成先の描画高さ

                                        ' 縦横比を固定する長方形，正方形の場合
                                        Dim w As Double = CDbl(fx) / CDbl(fy)
                                        Dim f As Double = CDbl(favi_img.Width) / CDbl(favi_img.Height)
                                        ' The icon is fitted into fx by fy keeping its aspect
                                        ' ratio. For a full 160x90 box and a 64x64 icon, w 1.78
                                        ' exceeds f 1, so the icon is drawn 90x90. Because the box
                                        ' is the whole image with no margin, dstX = (160 - 90) / 2
                                        ' = 35 centres it; smaller boxes stay in the top-left
                                        ' corner.
                                        If w > f Then
                                            'fyがあふれている場合
                                            dstW = Int(favi_img.Width * (fy / favi_img.Height))
                                            dstH = fy
                                            If top_space = 0 And fy >= img_drawimage.Height And fx >= img_drawimage.Width Then
                                                dstX = Int((img_drawimage.Width - dstW) / 2)
                                            End If
                                        Else
                                            'fxがあふれている場合
                                            dstW = fx
                                            dstH = Int(favi_img.Height * (fx / favi_img.Width))
                                            If top_space = 0 And fy >= img_drawimage.Height And fx >= img_drawimage.Width Then
                                                dstY = Int((img_drawimage.Height - dstH) / 2)
                                            End If
                                        End If

                                        '透過マークの透明度を設定
                                        Dim attr As ImageAttributes = New ImageAttributes
                                        ' Matrix33 scales each pixel's alpha, so movieLogo_opacity
                                        ' 0.5 draws the icon at half its own opacity; the other
                                        ' diagonal entries leave colours unchanged.
                                        Dim cm As ColorMatrix = New ColorMatrix
                                        cm.Matrix00 = 1
                                        cm.Matrix11 = 1
                                        cm.Matrix22 = 1
                                        cm.Matrix33 = movieLogo_opacity
                                        cm.Matrix44 = 1
                                        attr.SetColorMatrix(cm)

                                        'favi_imgを必要なサイズに縮小しながら透かし文字をフォームに描画する
                                        Dim destRect As New Point(top_space + dstX, top_space + dstY)
                                        Dim destSize As New Size(dstW, dstH)
                                        g.DrawImage _
                                            (favi_img, _
                                             New Rectangle(destRect, destSize), _
                                             0, _
                                             0, _
                                             favi_img.Width, _
                                             favi_img.Height, _
                                             GraphicsUnit.Pixel, _
                                             attr)
                                    End If
                                    g.Dispose()
                                End If
                                favi_img.Dispose()
                            Catch eg As Exception
                                M_ログ.log1write("【エラー】画像への動画マーク合成に失敗しました。" & eg.Message)
                            End Try
                        Else

                            ' 動画マークを合成 暗色矢印
                            Try
                                'System.Drawing.Imageオブジェクトが参照する
                                'System.Drawing.Bitmapへの参照を取得
                                Dim bImg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img_drawimage)

                                ' All sizes follow the image height. For height 90: top_space 3,
                                ' no_like_width 33 and no_like_height 42. That gives a box 42 wide
                                ' by 33 tall at (3,3) and a right-pointing triangle with corners
                                ' (16,11), (32,19) and (16,27).
                                Dim top_space As Integer = Int(img_drawimage.Height / 30)
                                Dim no_like_width As Integer = Int(img_drawimage.Height / 3) + top_space
                                Dim no_like_height As Integer = Int(no_like_width * 1.2) + top_space

                                ' Alpha 200 of 255 keeps the underlying picture faintly visible
                                ' through the box.
                                Dim myBrush As New SolidBrush(System.Drawing.Color.FromArgb(200, 0, 0, 0))
                                Dim rec1 As System.Drawing.Rectangle = New System.Drawing.Rectangle(top_space, top_space, no_like_height, no_like_width)
                                bImg.FillRectangle(myBrush, rec1)
                                Dim array1 = New Point() {New Point(Int(no_like_height * 0.32) + top_space, Int(no_like_width * 0.25) + top_space), New Point(Int(no_like_height * 0.7) + top_space, Int(no_like_width * 0.5) + top_space), New Point(Int(no_like_height * 0.32) + top_space, Int(no_like_width * 0.75) + top_space)}
                                bImg.FillPolygon(Brushes.Green, array1)

                                myBrush.Dispose()
                                bImg.Dispose()
                            Catch eg As Exception
                                M_ログ.log1write("【エラー】動画マークの重ね合わせに失敗しました。" & movie_url & " " & eg.Message)
                            End Try
                        End If
                    End If

                    ' Extensions are compared exactly, so only these four lower-case forms are
                    ' blurred.
                    Dim f_ext As String = System.IO.Path.GetExtension(arr(1)) '入力されているファイル名から拡張子だけを取得する
                    ' Blurring applies only while Mosaic_URLs_ON is 1, the list exists and
                    ' isMosaicWhiteURL returns 0. The first list entry found inside the URL
                    ' decides, and movie thumbnails are never blurred. The block size is the width
                    ' over Mosaic_divide, for example 400 / 20 = 20 pixels.
                    If Mosaic_URLs_ON = 1 And Not (Mosaic_URLs Is Nothing) And isMosaicWhiteURL(arr(1)) = 0 Then
                        For Each Temp_Str As String In Mosaic_URLs
                            If Temp_Str.Length > 0 Then
                                If arr(1).IndexOf(Temp_Str) >= 0 Then
                                    ' Mosaic処理に該当した
                                    If (f_ext = ".jpg" Or f_ext = ".jpeg" Or f_ext = ".gif" Or f_ext = ".png") And movie_url.Length = 0 Then
                                        ' Mosaic disposes the image passed in and returns a new
                                        ' bitmap, so the variable must be replaced here.
                                        img_drawimage = Mosaic(img_drawimage, Int(img_drawimage.Width / Mosaic_divide))
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    '' GIFはメモリーの解放時にエラーを起こすため、解放していない。(事後処理でファイル削除時に開放しているfileflush)
                    If _PictureBox_imageURL(pb_number) = (arr(1) & movie_url) Then
                        add_PictureBox_exchange_cues(Val(arr(0)), img_drawimage)
                        ' The box now holds the image, and the image reads from ms.
                        ms = Nothing
                    Else
                        M_ログ.log1write("ダウンロード処理中にPictureBoxが更新されたようです")
                        Try
                            img_drawimage.Dispose()
                        Catch ex As Exception
                            M_ログ.log1write("【エラー】imageのDisposeに失敗しました。" & movie_url)
                        End Try
                    End If
                Else
                    ' Clone gives the box its own copy, so the shared error image survives
                    ' whatever the box later does with it.
                    add_PictureBox_exchange_cues(Val(arr(0)), image_error_jpg.Clone)
                End If

            Else


                If _PictureBox_imageURL(pb_number) = (arr(1) & movie_url) Then
                    add_PictureBox_exchange_cues(Val(arr(0)), image_error_jpg.Clone)
                Else
                    M_ログ.log1write("ダウンロード処理中にPictureBoxが更新されたようです")
                End If
            End If

            ' The viewer window is pointed at this picture only when it is open and not minimized.
            ' A tag equal to the one last set from a mouse click is passed whole. Otherwise both
            ' tags are split on "_|-", and when their third fields match and are non-empty, only
            ' that field is passed with the first two left empty.
            If _PictureBox_imageURL(pb_number) = (arr(1) & movie_url) Then
                If form3_start_ok = 1 Then
                    If Not (Form3.WindowState = FormWindowState.Minimized) Then
                        If tag.Length > 0 And form3_tag_fromMouseClick_temp = tag Then
                            'マウスポインタがPictureBox上を移動している場合
                            show_Viewer_by_tag = tag
                        ElseIf tag.Length > 0 And form3_tag_fromMouseClick_temp.Length > 0 Then
                            'マウスポインタがPictureBox上を離れている場合
                            Dim arr_tag_new() As String = Split(tag, "_|-")
                            Dim arr_tag_old() As String = Split(form3_tag_fromMouseClick_temp, "_|-")
                            If arr_tag_new(2).Length > 0 And arr_tag_new(2) = arr_tag_old(2) Then
                                show_Viewer_by_tag = "_|-_|-" & arr_tag_new(2)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' Any exception after the request was parsed ends here, including undecodable image
            ' data; the error image is posted only if this request still owns the box.
            M_ログ.log1write("【エラー】画像ダウンロード中にエラーが発生しました。url=" & arr(1) & " " & ex.Message)
            If _PictureBox_imageURL(pb_number) = (arr(1) & movie_url) Then
                add_PictureBox_exchange_cues(Val(arr(0)), image_error_jpg.Clone)
            End If
        Finally

            ' gifはメモリーの解放時にエラーを起こすため、解放していない。(事後処理でファイル削除時に開放しているfileflush)
            Try
                ' A stream whose image went to a box is kept, and so is any whose URL contains
                ' "gif", case-insensitive, as the note above explains.
                If ms IsNot Nothing AndAlso arr(1).ToLower.IndexOf("gif") < 0 Then
                    ms.Dispose()
                End If
            Catch ex As System.Exception
                M_ログ.log1write("【エラー】download_image内MemoryStream.Disposeでエラーが発生しました。" & ex.Message)
            End Try
            Try
                downloadClient.Dispose()
            Catch ex As System.Exception
                M_ログ.log1write("【エラー】download_image内WebClient.Disposeでエラーが発生しました。" & ex.Message)
            End Try
        End Try
        End If
    End Sub


    ''' <summary>
    ''' Pixelates the whole image in square blocks of mosaicSize pixels by averaging each block's
    ''' colour. It copies the locked 24-bit pixel data into an array, averages and writes back each
    ''' block, then draws the clone onto a fresh bitmap and returns that. mosaicSize must be at
    ''' least 1: zero makes the block counts infinite and CInt throws.
    ''' </summary>
    Private Function Mosaic(ByVal sourceImage As System.Drawing.Image, ByVal mosaicSize As Integer) As System.Drawing.Image
        'ソースとなるBitmapオブジェクトの作成
        Dim sourceBitmap As System.Drawing.Bitmap = CType(sourceImage.Clone, System.Drawing.Bitmap)

        'ソースイメージのデータをロックする
        Dim sourceData As System.Drawing.Imaging.BitmapData = sourceBitmap.LockBits(New Rectangle(0, 0, sourceBitmap.Width, sourceBitmap.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

        'ソースデータをコピーするための配列
        Dim pixel_size As Integer
        ' Stride is the row length padded to a multiple of four bytes, so a 5-pixel-wide row takes
        ' 16 bytes, not 15; the buffer covers every row including padding.
        pixel_size = Math.Abs(sourceData.Stride) * sourceBitmap.Height

        Dim pixels As Byte() = New Byte(pixel_size - 1) {}


        'ビットマップデータのコピー
        Marshal.Copy(sourceData.Scan0, pixels, 0, pixel_size)

        'Mosaicの数を数える
        Dim numWidth As Integer = CInt(Math.Ceiling(CDbl(sourceBitmap.Width) / mosaicSize))

        'Mosaic処理の実行（タテ）
        For y As Integer = 0 To CInt(Math.Ceiling(CDbl(sourceBitmap.Height) / mosaicSize)) - 1
            'Mosaic処理の実行（ヨコ）
            For x As Integer = 0 To numWidth - 1
                ' Block bounds, e.g. size 20, x = 2 covers columns 40..59. Blocks at the right and
                ' bottom edges stop at the image's last column and row.
                Dim pointLeft As Integer = x * mosaicSize
                Dim pointRight As Integer = Math.Min(pointLeft + mosaicSize, sourceBitmap.Width) - 1
                Dim pointTop As Integer = y * mosaicSize
                Dim pointBottom As Integer = Math.Min(pointTop + mosaicSize, sourceBitmap.Height) - 1

                'Mosaic化する場所の画素値の合計をRGB値ごとに求める
                Dim totalR As Integer = 0
                Dim totalG As Integer = 0
                Dim totalB As Integer = 0

                Dim Y_tmp As Integer
                Dim X_tmp As Integer
                Dim offsetLeft As Integer
                Dim offsetRight As Integer
                For Y_tmp = pointTop To pointBottom
                    ' A pixel's first byte lies at row times Stride plus column times 3; the three
                    ' bytes are summed independently, so their colour order does not change the
                    ' result.
                    offsetLeft = Y_tmp * sourceData.Stride + pointLeft * 3
                    offsetRight = Y_tmp * sourceData.Stride + pointRight * 3
                    For X_tmp = offsetLeft To offsetRight Step 3

                        ' Skips bytes past the buffer.
                        If pixels.Length > X_tmp + 2 Then
                            ''' エラー Index が配列の境界外です。 2015/04/13
                            totalR += pixels(X_tmp)
                            totalG += pixels(X_tmp + 1)
                            totalB += pixels(X_tmp + 2)
                        End If
                    Next

                Next

                'Mosaic化する場所の画素値の平均を求める
                Dim avgR As Double = totalR / ((pointRight - pointLeft + 1) * (pointBottom - pointTop + 1))
                Dim avgG As Double = totalG / ((pointRight - pointLeft + 1) * (pointBottom - pointTop + 1))
                Dim avgB As Double = totalB / ((pointRight - pointLeft + 1) * (pointBottom - pointTop + 1))

                'Mosaic化する場所の画素値を平均値にする
                For Y_tmp = pointTop To pointBottom
                    offsetLeft = Y_tmp * sourceData.Stride + pointLeft * 3
                    offsetRight = Y_tmp * sourceData.Stride + pointRight * 3
                    For X_tmp = offsetLeft To offsetRight Step 3
                        If pixels.Length > X_tmp + 2 Then
                            ''' エラー Index が配列の境界外です。 2015/04/13
                            pixels(X_tmp) = CType(avgR, Byte)
                            pixels(X_tmp + 1) = CType(avgG, Byte)
                            pixels(X_tmp + 2) = CType(avgB, Byte)
                        End If
                    Next
                Next
            Next
        Next

        'ビットマップデータの復元
        Marshal.Copy(pixels, 0, sourceData.Scan0, pixel_size)

        'ソースのロックを解除
        sourceBitmap.UnlockBits(sourceData)

        'ビットマップの作成
        Dim resultBitmap As New System.Drawing.Bitmap(sourceBitmap.Width, sourceBitmap.Height)

        'グラフィックスオブジェクトの作成
        Dim destinationGrapihcs As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(resultBitmap)

        'イメージの描画
        destinationGrapihcs.DrawImage(sourceBitmap, 0, 0)
        ' Only the result is kept: the source image handed in is released with the copies.
        destinationGrapihcs.Dispose()
        sourceBitmap.Dispose()
        sourceImage.Dispose()

        ' Callers get a new image and must drop their reference to the one they passed in.
        Return resultBitmap


    End Function

    ''' <summary>
    ''' Requests url again with gzip decompression enabled and returns the decoded body as bytes, or
    ''' Nothing when any step fails. Errors are logged, not thrown, and no User-Agent header is set
    ''' on this request.
    ''' </summary>
    Private Function get_gzip_image(ByVal url As String) As Byte()
        Dim jpgdata() As Byte = Nothing

        Try
            Dim req As HttpWebRequest = CType(System.Net.WebRequest.Create( _
                url), System.Net.HttpWebRequest)

            'GZIPで圧縮されたデータをダウンロードする
            'これで自動的に解凍されてダウンロードされる
            req.AutomaticDecompression = DecompressionMethods.GZip

            'サーバーからの応答を受信するためのWebResponseを取得
            Using res As System.Net.WebResponse = req.GetResponse()

                '応答データを受信するためのStreamを取得
                Using resStream As Stream = res.GetResponseStream()

                    'データをすべて読み込む
                    ' ContentLength is the compressed size, or -1, so the body is read to its end.
                    Dim buf As New MemoryStream
                    resStream.CopyTo(buf)
                    jpgdata = buf.ToArray()

                    '閉じる
                End Using
            End Using
        Catch GZip_ex As System.Exception
            M_ログ.log1write("【エラー】get_gzip_jpg内でエラーが発生しました。" & GZip_ex.Message)
        End Try
        get_gzip_image = jpgdata

    End Function

    ''' <summary>
    ''' Returns the agent of a UserAgent_arr entry whose "|"-separated sites occur in the URL,
    ''' compared case-insensitively. Exit For leaves only the inner loop, so later entries are still
    ''' checked and the last matching entry wins. With entries A "example" and B "exam", a URL
    ''' containing "example" gets B's agent. Without a match the given agent is returned unchanged.
    ''' </summary>
    Private Function useragent_by_sites(ByVal url As String, ByVal user_agent As String) As String
        Dim result As String
        result = user_agent

        If Not (UserAgent_arr Is Nothing) Then
            For n As Integer = 0 To UserAgent_arr.Length - 1
                If UserAgent_arr(n).sites.Length > 0 Then
                    Dim arr() As String = Split(UserAgent_arr(n).sites, "|")
                    For m As Integer = 0 To arr.Length - 1
                        ' Blank segments from "a||b" or a trailing "|" are skipped, since an empty
                        ' string would match every URL.
                        If arr(m).Trim.Length > 0 Then
                            If url.ToLower.IndexOf(arr(m).ToLower) >= 0 Then
                                result = UserAgent_arr(n).useragent
                                M_ログ.log1write("サイト指定にマッチしました。標準UserAgentの代わりに" & (UserAgent_arr(n).title & vbTab & UserAgent_arr(n).useragent).Trim & "が使用されます")
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
        End If
        useragent_by_sites = result
    End Function


    ''' <summary>
    ''' A user close of a visible window is turned into minimizing. The form really closes when
    ''' force_close is 1, when it is already minimized, or when the close has another reason such as
    ''' shutdown.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If force_close = 0 And e.CloseReason = CloseReason.UserClosing Then
            If Not (Me.WindowState = System.Windows.Forms.FormWindowState.Minimized) Then
                e.Cancel = True
                Me.WindowState = FormWindowState.Minimized
                Exit Sub
            End If
        End If

        F_set_ppath4program()

        Try
            If Not (downloadClient Is Nothing) Then
                downloadClient.Dispose()
            End If

        Catch ex As Exception

        End Try

        ' Each picture box is emptied through set_PictureBox_image before the temporary image
        ' files are deleted.
        Dim ni As Integer
        For ni = 0 To _PictureBox.Length - 1
            set_PictureBox_image(ni, Nothing)
        Next

        If file_exist("temp.jpg") = 1 Then
            deletefile("temp.jpg")
        End If
        If file_exist("temp.jpeg") = 1 Then
            deletefile("temp.jpeg")
        End If
        If file_exist("temp.gif") = 1 Then
            deletefile("temp.gif")
        End If
        If file_exist("temp_anime.gif") = 1 Then
            deletefile("temp_anime.gif")
        End If
        If file_exist("temp.png") = 1 Then
            deletefile("temp.png")
        End If

        Form2.Close()
        Form3.Close()
        delete_mp4_tmp()

        Try
            ' Errors from stopping the worker or aborting the web thread are ignored so closing
            ' continues.
            _worker.requestStop()
            _webThread.Abort()
        Catch ex As Exception
        End Try

        ' The window is restored to Normal state before F_window_location_write runs, so the
        ' location is written from the restored window even if the form was minimized.
        If start_ok = 1 Then
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            Threading.Thread.Sleep(50)
            F_window_location_write()
        End If


    End Sub

    ''' <summary>
    ''' Each shared image is disposed in its own Try, so one failure does not skip the rest; the log
    ''' file is written last, as Shift_JIS.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        F_set_ppath4program()

        ' 固定リソース開放
        Try
            image_error_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            image_youtube_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            image_nico_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            image_tweet_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            image_imgur_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            image_other_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            favi_youtube_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            favi_nico_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            favi_tweet_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            favi_imgur_jpg.Dispose()
        Catch ex As Exception

        End Try
        Try
            favi_other_jpg.Dispose()
        Catch ex As Exception

        End Try
        ' Mono's NotifyIcon is not added to components, so the tray icon is removed here; left to
        ' the finalizer it calls X after the display is closed and ends the program with an error.
        NotifyIcon1.Dispose()

        str2file(AppName & ".log", log1, "shift_jis", 1)

    End Sub

    ''' <summary>
    ''' The column count fits boxes of imagebox_width into the client width after margin_left. One
    ''' gap (imagebox_width - image_width) is added because the last box needs no trailing gap.
    ''' Width 800, box 160, image 150 and margin 5 give Int(805 / 160) = 5. Rows use the same
    ''' formula on the height.
    ''' </summary>
    Private Sub Calc_ColumnRow_count()

        Dim clientArea As Size = Me.ClientSize
        Dim column_count_temp As Integer

        'カラム数
        column_count_temp = Int((clientArea.Width + (imagebox_width - image_width) - margin_left) / imagebox_width)
        ' A zero column count is raised to 1.
        If column_count_temp = 0 Then
            column_count_temp = 1
        End If
        column_count = column_count_temp
        Dim row_count_temp As Integer

        'ロー数
        row_count_temp = Int((clientArea.Height + (imagebox_height - image_height) - margin_top) / imagebox_height)
        ' Row counts below 1 are raised to 1.
        If row_count_temp <= 0 Then
            row_count_temp = 1
        End If
        row_count = row_count_temp

        Exit Sub
    End Sub

    ''' <summary>
    ''' isResized is set to 3 only while the form is visible and not minimized, so minimizing or
    ''' hiding does not mark a resize.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not (Me.WindowState = FormWindowState.Minimized) And Me.Visible = True Then
            isResized = 3
        End If
    End Sub
    ''' <summary>
    ''' Changes apply only after start-up (start_ok = 1) and only in Normal window state; a checked
    ''' item hides the title bar and stores show_titlebar 0.
    ''' </summary>
    Private Sub ShowTitleBar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShowTitleBar.Click
        If start_ok = 1 Then
            If Me.WindowState = FormWindowState.Normal Then

                If ShowTitleBar.Checked = True Then
                    show_titlebar = 0
                    F_hidden_titlebar()
                Else
                    show_titlebar = 1
                    F_show_titlebar()
                End If
            Else
                MsgBox("ウィンドウ状態で無いときは変更できません")
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removing the border would move the client area up and left, so the window is shifted by the
    ''' border offsets to keep the content in place. window_sa_top and window_sa_left are used when
    ''' 0 or more; otherwise the offset is the caption height plus frame size plus a fixed 4 and 3
    ''' pixels. F_show_titlebar undoes the same shift, and the style checks keep either call from
    ''' shifting twice.
    ''' </summary>
    Private Sub F_hidden_titlebar()
        If Not Me.FormBorderStyle = FormBorderStyle.None Then
            'コントロールバーを隠す

            If window_sa_top >= 0 Then
                Me.Top += window_sa_top
                Me.Left += window_sa_left
            Else
                Me.Top += SystemInformation.CaptionHeight + SystemInformation.FrameBorderSize.Height + 4
                Me.Left += SystemInformation.FrameBorderSize.Width + 3
            End If
            Me.FormBorderStyle = FormBorderStyle.None
            Me.Refresh()
        End If
    End Sub
    Private Sub F_show_titlebar()
        If Me.FormBorderStyle = FormBorderStyle.None Then
            ' The border is restored before moving back, the reverse order of F_hidden_titlebar.
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.Refresh()
            If window_sa_top >= 0 Then
                Me.Top -= window_sa_top
                Me.Left -= window_sa_left
            Else
                Me.Top -= SystemInformation.CaptionHeight + SystemInformation.FrameBorderSize.Height + 4
                Me.Left -= SystemInformation.FrameBorderSize.Width + 3
            End If

        End If
    End Sub

    ''' <summary>
    ''' A checked item clears hidden_by_TvtComment and brings the window back to the front; an
    ''' unchecked one sets the flag to 1.
    ''' </summary>
    Private Sub HiddenByTvtComment_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HiddenByTvtComment.Click

        '●コンテキストメニューのラジオ動作
        If HiddenByTvtComment.Checked = True Then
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
    ''' force_close = 1 lets FormClosing proceed instead of minimizing.
    ''' </summary>
    Private Sub quit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles quit.Click
        force_close = 1
        Me.Close()
    End Sub


End Class
