' Main window setup. On load it fetches a remote text list into puStrs, retrying if needed, then
' reads settings. When movie_ON is 1 it writes per-user browser feature-control registry values
' for this executable. It also fills in defaults for the HTTP server port, the web root folder and
' the save folder. When the form is first shown it applies the topmost setting, builds the picture
' boxes and starts the HTTP server. Only after that does it set start_ok and enable both timers.
Imports System.Net
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim Anchor_thread_num_str_last As String = ""
    Dim Anchor_Text_last As String = ""
    Dim utime_last As Integer = 0
    Dim str_old As String = ""
    Dim labelWarning_start_utime As Integer = 0
    Dim do_show_PictureBoxs As Integer = -1
    Dim ita_name_last As String = ""
    Dim ita_name_last_utime As Integer = 0
    Dim refresh_anchor_doing As Integer = 0
    Dim TvtCommentProcess_missing_count As Integer = 0

    Dim draw_rectangle_idx_last As Integer = -2
    Dim log_last As String = vbCrLf
    Dim _PictureBox() As PictureBox
    Dim _PictureBox_imageURL() As String
    Dim _Label() As Label
    Dim _ToolTip() As ToolTip
    Dim last_click_utm As Long = 0
    Dim last_clickUp_utm As Long = 0
    Dim last_click_sender As Object = Nothing
    Dim last_click_e As MouseEventArgs = Nothing
    Dim last_click_do As Integer = 0
    Dim last_click_x As Integer = 0
    Dim last_click_y As Integer = 0
    Dim now_show_PictureBoxs As Integer = 0
    Dim isResized As Integer = 0

    Dim downloadClient As WebClient = Nothing
    Dim downloadClient_filename As String = ""
    Dim downloadClient_url As String = ""
    Dim _webThread As Thread = Nothing
    Dim _worker As WebRemocon = Nothing

    Dim wheel_ignore_counter As Integer = 1

    Dim mousePoint As Point

    ''' <summary>
    ''' フォームのタイトルバー内でのカーソル位置
    ''' </summary>
    Public screenPoint As New Point(0, 0)

    Private components As System.ComponentModel.IContainer


    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加してください。

    End Sub

    ''' <summary>
    ''' Writes the values under HKEY_CURRENT_USER twice: once for the executable's file name and
    ''' once for that name with ".vshost.EXE" substituted in.
    ''' </summary>
    Private Sub Edit_reg_for_IE()
        '(64bitレジストリ)\HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_GPU_RENDERING
        '(32bitレジストリ)\HKEY_CURRENT_USER\Software\Wow6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_GPU_RENDERING
        '値は1	使用する
        '値は0	使用しない 
        'Internet Explorer8以降
        '(64bitレジストリ)\HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION
        '(32bitレジストリ)\HKEY_CURRENT_USER\Software\Wow6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION
        '値は90001	IE9 (9.0.0000.1 以降の場合）HTML5対応
        '値は80001	IE8標準モード IE (8.0.0000.1以降の場合 11000があるとき、そっちを優先する)
        '値は10001	IE10 (10.0.0000.1以降の場合）
        '値は8888	IE8 標準
        '値は8000	IE8始め
        Dim a_path_exe As String
        a_path_exe = Application.ExecutablePath
        Dim a_path_exe_host As String
        ' Replace is case-sensitive, so a path ending in lowercase ".exe" is left unchanged, and
        ' both SetValue calls then write the same name.
        a_path_exe_host = a_path_exe.Replace(".EXE", ".vshost.EXE")

        Dim act_RegKey As RegistryKey

        '使用するオプション=GPU描画
        act_RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_GPU_RENDERING")
        ' CreateSubKey opens the key, creating it if absent. GPU rendering is set to 1 on every
        ' call, with no check of the current value.
        act_RegKey.SetValue(Path.GetFileName(Application.ExecutablePath), 1)
        act_RegKey.SetValue(Path.GetFileName(a_path_exe_host), 1)
        act_RegKey.Close()

        '使用するオプション=IEバージョンエミュレーション
        Dim Emlator_value As Integer
        Emlator_value = 11000 'IE11
        act_RegKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
        Dim act_value As Integer
        ' A missing value comes back as Nothing, which converts to 0, so on a first run it never
        ' matches 11000 and both values get written.
        act_value = act_RegKey.GetValue(Path.GetFileName(Application.ExecutablePath))
        Dim act_value_host As Integer
        act_value_host = act_RegKey.GetValue(Path.GetFileName(a_path_exe_host))
        ' Both values are rewritten unless both already equal 11000. For example, exe=11000 with
        ' host=0 rewrites both.
        If Emlator_value = act_value And Emlator_value = act_value_host Then
            'そのままでよい
        Else
            act_RegKey.SetValue(Path.GetFileName(Application.ExecutablePath), Emlator_value)
            act_RegKey.SetValue(Path.GetFileName(a_path_exe_host), Emlator_value)
        End If
        act_RegKey.Close()

    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The wheel handler is attached in code because it has no Handles clause.
        AddHandler Me.MouseWheel, AddressOf MouseWheelMoved

        '----------------------------------------------------
        ' https通信時にTLS1.2プロトコルを使用する
        '----------------------------------------------------
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Me.Text = AppName

        Dim i As Integer
        Dim html As String
        html = ""
        ' Makes up to three attempts, sleeping 100 ms after each empty result, including the last.
        ' If all three fail, puStrs keeps whatever it held before.
        For i = 1 To 3
            html = get_html_by_webclient("http://blog.example/user/" & AppName & "_check.txt", "shift_jis", UserAgent_auto, 1)
            If html.Length > 0 Then
                ' Splits on CRLF only, so text with bare LF line endings becomes a single entry.
                puStrs = Split(html, vbCrLf)
                If puStrs Is Nothing Then
                    ReDim puStrs(9)
                ElseIf puStrs.Length < 10 Then
                    ' Pads the array to at least ten entries so that indexes 0 to 9 can be read.
                    ' Longer lists keep their length.
                    ReDim Preserve puStrs(9)
                End If
                For j As Integer = 0 To puStrs.Length - 1
                    ' In VB string comparison an empty string equals Nothing, so blank lines are
                    ' also replaced, not just the padding. For example, lines "a", "", "b" become
                    ' "a", "1", "b", "3" … "9".
                    If puStrs(j) = Nothing Then
                        puStrs(j) = j.ToString
                    End If
                Next
                Exit For
            Else
                Thread.Sleep(100)
            End If
        Next

        Call F_set_ppath4program()
        Call read_ini()

        '--------------------------------------------
        'レジストリ書き込み(IEのGPU描画）
        '--------------------------------------------
        If movie_ON = 1 Then
            Call Edit_reg_for_IE()
        End If

        Call log1write(AppName & " " & version)


        Me.NotifyIcon1.Text = AppName & " " & version
        Call set_Window00_sa()
        Call F_window_location_set()



        Call get_UserAgent_auto()
        If Form4_ComboBoxUserAgent_index = 0 Then
            Call log1write("UserAgentを自動更新するよう設定しました")
        End If

        ' Any wheel_do other than 0 or 1 leaves AutoScroll at its designer value.
        Select Case wheel_do
            Case 0
                Me.AutoScroll = True '縦スクロール
            Case 1
                Me.AutoScroll = False '倍率
        End Select

        Call refresh_images_error_jpg()

        ' A port of 0 counts as unset, and the chosen default is logged.
        If S_wwwport = 0 Then
            S_wwwport = 40034
            Call log1write("HTTPサーバーの待ち受けポート=" & S_wwwport)
        End If

        If S_wwwroot.Length = 0 Then
            Dim spath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            If spath.Length > 0 Then
                ' Builds an "html" folder next to the executable, for example "C:\app\x.exe" gives
                ' "C:\app\html" and "/app/x.exe" gives "/app/html". Without a separator it falls
                ' back to "\html", which the Trim below turns into a relative "html".
                Dim p1 As Integer = spath.LastIndexOf(IO.Path.DirectorySeparatorChar)
                If p1 >= 0 Then
                    S_wwwroot = spath.Substring(0, p1 + 1) & "html"
                Else
                    S_wwwroot = "\html"
                End If
                ' A folder_exist result of 0 or less counts as missing. A failed MkDir is only
                ' logged, and loading continues.
                If folder_exist(S_wwwroot.Trim("\"c)) <= 0 Then
                    Try
                        MkDir(S_wwwroot.Trim("\"c))
                    Catch ex As Exception
                        Call log1write("【エラー】フォルダ作成に失敗しました。" & S_wwwroot)
                    End Try
                End If
            End If
        End If

        If SaveFolder_path.Length = 0 Then
            SaveFolder_path = path_s2z("savefiles")
            If folder_exist(SaveFolder_path) <= 0 Then
                ' Unlike the web root creation, this MkDir is not wrapped in a Try, so a failure
                ' propagates out of the Load handler.
                MkDir(SaveFolder_path)
            End If
        End If

        LabelWarning.ForeColor = Color.White
        LabelWarning.BackColor = Color.Black
        Me.BackColor = color_background

    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If always_mostTop = 1 Then
            TopMost = True
        Else
            TopMost = False
        End If

        ' The picture boxes are built before the server starts. start_ok is set to 1 before the
        ' timers are enabled, so the first tick already sees it.
        init_PictureBoxs()
        Call StartHttpServer()
        Call log1write("HTTPサーバーを起動しました。port:" & S_wwwport.ToString)

        start_ok = 1
        Timer1.Enabled = True
        Timer2.Enabled = True
    End Sub

End Class
