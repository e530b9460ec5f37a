''' <summary>
''' Holds the program-wide state as public module fields: the clipped images and their per-entry
''' data, the viewer, thumbnail and click settings, the user-agent list, and the blocked-user,
''' deleted-URL, mosaic and movie-app lists. The structures that get searched override Equals to
''' take a plain string key, so Array.IndexOf on an array of them can be given the key itself. The
''' structures that get sorted implement CompareTo, so sorting with the default comparer uses that
''' order. Field initializers run in declaration order, so a field that copies another field gets
''' that field's default value, not a later setting.
''' </summary>
Module M_共通変数


    Public AppName As String = "ImageInClip"
    Public version As String = "1.28z"

    Public TvtComment_running As Integer = 0
    Public F_window_location_write_ON As Integer = 0


    ''' <summary>
    ''' One clipped item shown in the viewer, as stored in image_list. Only viewtime4sort decides
    ''' sort order and only url decides identity, so the other fields play no part in either.
    ''' </summary>
    Public Structure clipboardstructure
        Implements IComparable
        Public utime As Integer
        Public viewtime As Integer
        Public viewtime4sort As String
        Public url As String
        Public movie_url As String
        Public ResNumber As Integer
        Public ThreadNumber_str As String
        Public ResText As String
        Public ResText_utime As Integer
        Public thread_title As String
        Public Anchor_Search As Integer
        Public PictureBoxIndex As Integer
        Public userID As String
        Public invisible As Integer

        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            ' Negating the string comparison sorts in descending order of viewtime4sort. The
            ' values are compared as text, not as numbers: "20" comes before "100" because '2' is
            ' greater than '1'. Only values of equal width sort in numeric order.
            Return -viewtime4sort.CompareTo(DirectCast(obj, clipboardstructure).viewtime4sort)
        End Function

        'UserIDを判定せず、Linkだけを判定する
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' The argument is expected to be a link string, so Array.IndexOf(image_list, link)
            ' finds an entry by URL alone. Nothing converts to Nothing, which VB treats as equal
            ' to "", so it never matches.
            Dim link As String = obj 'オブジェクトを型変換する。
            If link = "" Then
                Return False
            End If
            If Me.url = link Then
                Return True
            Else
                Return False
            End If
        End Function

    End Structure
    Public image_list() As clipboardstructure '画面表示に必要なクリップボード変数

    Public YouTubeThumbnailJPG As String = "sddefault.jpg"

    Public BB_thumbnail_mp4 As Integer = 1
    Public BB_thumbnail_ffmpeg_path As String = ImageInClip.path_s2z("ffmpeg.exe")
    Public BB_thumbnail_ffprobe_path As String = ImageInClip.path_s2z("ffprobe.exe")
    Public BB_thumbnail_buffer_KB As Integer = 512
    Public BB_thumbnail_folder As String = ""
    ''' <summary>
    ''' Template for the thumbnail command, in which the percent-delimited tokens are placeholders.
    ''' In it, -ss seeks to a time, -vframes 1 writes a single frame and -s sets the output size.
    ''' The width, height and seconds have their own fields below.
    ''' </summary>
    Public BB_thumbnail_ffmpeg_para As String = "-y -ss %SEC% -i %TSPATH% -vframes 1 -f image2 -s %WIDTH%x%HEIGHT% %OUTPUT%"
    Public BB_thumbnail_width As Integer = 640
    Public BB_thumbnail_height As Integer = 360
    Public BB_thumbnail_sec As Integer = 1

    Public window_sa_left As Integer = -1
    Public window_sa_top As Integer = -1

    Public last_savePicture_path As String = ""
    Public wheel_last_longtime As Long = 0 '最後にホイールで画像を切り替えた時刻

    Public view_movie_by_app As Integer = 1
    Public puStrs() As String = Nothing '編集したスレッド
    Public debug_mode As Integer = 0
    Public debug_form3 As Integer = 0
    Public view_sssp As Integer = 0
    Public image_error_jpg As Image = Nothing
    Public image_youtube_jpg As Image = Nothing
    Public image_nico_jpg As Image = Nothing
    Public image_imgur_jpg As Image = Nothing
    Public image_tweet_jpg As Image = Nothing
    Public image_other_jpg As Image = Nothing
    Public favi_youtube_jpg As Image = Nothing
    Public favi_nico_jpg As Image = Nothing
    Public favi_imgur_jpg As Image = Nothing
    Public favi_tweet_jpg As Image = Nothing
    Public favi_other_jpg As Image = Nothing
    Public movieLogo_on_thumbnail As Integer = 0
    Public movieLogo_margin_division As Double = 30.0
    Public movieLogo_height_division As Double = 3.0
    Public movieLogo_opacity As Single = 0.8

    Public movie_ON As Integer = 0
    ''' <summary>
    ''' When movie_ON is 1, play_movie stores the URL here instead of starting a process.
    ''' </summary>
    Public movie_URL As String = ""

    '■共有変数
    Public form3_tag_fromMouseClick_temp As String = "" 'マウスクリックによるタグ一覧選択の一時変数

    '■Form4

    '基本設定

    Public drag_scroll_multiby As String = "1.0"

    Public form3_reset As Integer = 0
    Public form3_reset_count As Integer = 0
    Public get_anchor As Integer = 1
    Public show_movie As Integer = 1
    Public singleClick_ms As Integer = 300
    Public wheel_ignore_times As Integer = 3
    Public wheel_isLoop As Integer = 0
    Public PictureDragScroll As Integer = 1
    Public show_Viewer_by_tag As String = ""

    Public From3_IsTopMost As Integer = -1

    Public Structure PictureBoxExchangeStruture
        Public idx As Integer
        Public img As Image
        Public deleted As Integer
    End Structure '順番入れ替え用
    Public PictureBox_exchange_cues() As PictureBoxExchangeStruture


    Public Structure useragentstruture
        Implements IComparable
        Public title As String
        Public useragent As String
        Public sites As String
        ''' <summary>
        ''' Orders entries by title using the string's culture-sensitive comparison.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            Return title.CompareTo(DirectCast(obj, useragentstruture).title)
        End Function

        '検索キーはuseragent
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' The search key is the useragent string itself, so Array.IndexOf(UserAgent_arr,
            ' agent) finds the entry by agent. Nothing or "" never matches.
            Dim findstr As String = obj 'オブジェクトを型変換する。
            If findstr = "" Then
                Return False
            End If
            If Me.useragent = findstr Then
                Return True
            Else
                Return False
            End If
        End Function
    End Structure
    Public UserAgent_arr() As useragentstruture
    Public Form4_ComboBoxUserAgent_index As Integer = -1

    Public image_count_limit As Integer = 30
    Public image_count_limit_update As Integer = 0

    Public UserAgent_default As String = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:102.0) Gecko/20100101 Firefox/102.0"
    ''' <summary>
    ''' Keeps the starting default, because get_UserAgent_auto may overwrite UserAgent_default while
    ''' Form4_ComboBoxUserAgent_index is 0.
    ''' </summary>
    Public UserAgent_default_org As String = UserAgent_default
    ''' <summary>
    ''' Starts equal to the default. get_UserAgent_auto sends it as the agent for its own fetch and
    ''' replaces it with the fetched value when that value differs.
    ''' </summary>
    Public UserAgent_auto As String = UserAgent_default
    Public UserAgent_auto_cnt As Integer = 86400

    Public always_mostTop As Integer = 1

    Public font_size As Single = 9

    Public color_background As Color = Color.Black
    Public color_background_str As String = "black"
    Public color_font As Color = Color.White
    Public color_font_str As String = "white"
    Public color_border As Color = Color.Yellow
    Public color_border_str As String = "yellow"
    Public viewer_select_border_width As Integer = 2
    Public color_anchored As Color = Color.Orange
    Public color_anchored_str As String = "orange"
    Public color_anchored_seconds As Integer = 300

    Public delete_from As Integer = 1
    Public delete_after_minutes As Integer = 0

    Public form1_drag_on As Integer = 0
    Public form3_drag_on As Integer = 1

    Public form3_ResText_ON As Integer = 1
    Public form3_ResText_font As String = "ＭＳ ゴシック, 10, style=Bold"
    Public ResTextHighLight_ON As Integer = 1
    Public color_form3_ResTextHighLight As Color = Color.LimeGreen
    Public color_form3_ResTextHighLight_str As String = "limegreen"
    Public color_form3_ResText As Color = Color.White
    Public color_form3_ResText_str As String = "white"
    Public color_form3_ResText_shadow As Color = Color.Black
    Public color_form3_ResText_shadow_str As String = "black"

    Public SaveFolder_path As String = ""
    Public SaveFolderAs_path As String = ""


    '基本設定
    Public ImageSingleClicked_do As Integer = 2
    Public ImageDoubleClicked_do As Integer = 3
    Public ImageMiddleClicked_do As Integer = 0
    Public ImageXButton1Clicked_do As Integer = 0
    Public ImageXButton2Clicked_do As Integer = 0
    Public wheel_do As Integer = 1
    Public TooltipContents As Integer = 1
    Public form3TooltipContents As Integer = 0
    Public form3LeftClicked_do As Integer = 0
    Public form3RightClicked_do As Integer = 1
    Public form3DoubleClicked_do As Integer = 0
    Public form3MiddleClicked_do As Integer = 0
    Public form3XButton1Clicked_do As Integer = 0
    Public form3XButton2Clicked_do As Integer = 0
    Public form3CloseSec As Integer = 0
    Public form3CloseSec_utime As Integer = 0
    Public force_close As Integer = 0
    Public show_titlebar As Integer = 1
    Public hidden_by_TvtComment As Integer = 1
    Public show_titlebar_form3 As Integer = 1
    Public image_width As Integer = 96
    Public image_height As Integer = 54
    Public imagebox_width As Integer = 104
    Public imagebox_height As Integer = 73
    Public margin_top As Integer = 8
    Public margin_left As Integer = 8
    Public label_show_ResNumber As Integer = 2
    Public label_show_UserID As Integer = 0
    Public label_show_Filename As Integer = 0
    Public thread_title_len_str As String = "4文字"


    '■Form1
    '変数
    Public start_ok As Integer = 0
    Public form3_start_ok As Integer = 0

    Public S_wwwroot As String = ""
    Public S_wwwport As Integer = 0
    Public S_wwwport_update As Integer = 0
    Public ImageURLs_by_WEB As String = ""

    '開発用
    Public labelWarningDuration As Integer = 3

    ''' <summary>
    ''' Copied from image_count_limit when the module starts, so it is 30 by default. A later change
    ''' to image_count_limit does not change this field.
    ''' </summary>
    Public column_count As Integer = image_count_limit
    Public row_count As Integer = 1

    Public Structure ngidstructure
        Implements IComparable
        Public UserID As String
        Public utime As Integer
        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            ' Sorts ascending by utime, so after a sort the entry with the smallest utime comes
            ' first.
            Return utime.CompareTo(DirectCast(obj, ngidstructure).utime)
        End Function

        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Takes a user ID string as the key, so Array.IndexOf(NGID, id) finds the entry by ID.
            ' Nothing or "" never matches.
            Dim UserID As String = obj 'オブジェクトを型変換する。
            If UserID = "" Then
                Return False
            End If
            If Me.UserID = UserID Then
                Return True
            Else
                Return False
            End If
        End Function
    End Structure
    Public NGID() As ngidstructure

    '消去した画像のURL(NGリスト)
    Public Structure ngurlstructure
        Public url As String
        Public past As Integer '1=表示時間経過で消去されたもの
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' The argument is a link string, so Array.IndexOf finds an entry by its URL. Nothing
            ' or "" never matches.
            Dim link As String = obj 'オブジェクトを型変換する。
            If link = "" Then
                Return False
            End If
            If Me.url = link Then
                Return True
            Else
                Return False
            End If
        End Function
    End Structure
    Public NG_urls() As ngurlstructure
    ''' <summary>
    ''' NG_urls_add drops the oldest entry once the list grows past this size. A value of 0 or less
    ''' turns the cap off.
    ''' </summary>
    Public NG_urls_limit As Integer = 1000

    'モザイク
    Public Mosaic_URLs_ON As Integer = 0
    Public Mosaic_URLs() As String
    Public Mosaic_URLs_str As String = ""
    Public Mosaic_divide As Integer = 32
    ''' <summary>
    ''' Grown one entry at a time by add_MosaicWhiteURL, which skips URLs already present. It stays
    ''' Nothing until the first add.
    ''' </summary>
    Public Mosaic_white_URLs() As String

    '動画を開くアプリ
    Public Structure browser4moviestructure
        ''' <summary>
        ''' A "|"-separated list of substrings. play_movie opens a URL with the first entry whose
        ''' list contains a substring of it, matched without regard to case.
        ''' </summary>
        Public sites As String
        Public exePath As String
    End Structure
    Public Browser4movie() As browser4moviestructure

End Module
