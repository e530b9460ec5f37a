''' <summary>
''' What the tests set up around the program: pictures in its html folder, posts sent as TvtComment
''' sends them, a process named tvtcomment, and a loopback proxy standing for the outside hosts.
''' </summary>
Public Module Support

    Private tvtcomment As Process
    Private proxy_listener As Net.Sockets.TcpListener
    ''' <summary>Body the proxy answers for a URL; Nothing gives 404.</summary>
    Public Proxy_answer As Func(Of String, String) = Function(url) Nothing

    ''' <summary>
    ''' Every request to an outside host goes to a proxy on loopback, so no test leaves the machine.
    ''' </summary>
    Public Sub Start_proxy()
        proxy_listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        proxy_listener.Start()
        Dim t As New Threading.Thread(Sub()
                                          While True
                                              Dim client As Net.Sockets.TcpClient = proxy_listener.AcceptTcpClient()
                                              Using client
                                                  Dim s As Net.Sockets.NetworkStream = client.GetStream()
                                                  Dim reader As New IO.StreamReader(s)
                                                  Dim url As String = reader.ReadLine().Split(" "c)(1)
                                                  While reader.ReadLine() <> ""
                                                  End While
                                                  Dim body As String = Proxy_answer(url)
                                                  Dim status As String = If(body Is Nothing, "404 Not Found", "200 OK")
                                                  Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(body, ""))
                                                  Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                                  s.Write(head, 0, head.Length)
                                                  s.Write(bytes, 0, bytes.Length)
                                              End Using
                                          End While
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & CType(proxy_listener.LocalEndpoint, Net.IPEndPoint).Port & "/", True)
    End Sub

    ''' <summary>
    ''' A process named tvtcomment (a copy of sleep), as the TvtComment stand-in keeps one.
    ''' </summary>
    Public Sub Start_tvtcomment()
        Dim exe As String = IO.Path.Combine(Bin, "tvtcomment")
        If Not IO.File.Exists(exe) Then
            IO.File.Copy("/bin/sleep", exe)
        End If
        Dim psi As New ProcessStartInfo(exe, "900")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        tvtcomment = Process.Start(psi)
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not tvtcomment.HasExited Then tvtcomment.Kill()
    End Sub

    ''' <summary>
    ''' Ends every process named tvtcomment, this run's and any left over.
    ''' </summary>
    Public Sub Stop_tvtcomment()
        For Each p As Process In Process.GetProcessesByName("tvtcomment")
            p.Kill()
            p.WaitForExit()
        Next
    End Sub

    Public Sub Save_picture(ByVal name As String, ByVal color As Color, Optional ByVal format As Imaging.ImageFormat = Nothing)
        Using b As New Bitmap(64, 36)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(color)
            End Using
            b.Save(IO.Path.Combine(Html, name), If(format, Imaging.ImageFormat.Png))
        End Using
    End Sub

    Public Function Picture_url(ByVal name As String) As String
        Return "http://127.0.0.1:40034/" & name
    End Function

    ''' <summary>
    ''' A post as TvtComment sends it: [TvtComment_time_res_id_threadURL]title VT body.
    ''' </summary>
    Public Function Post_text(ByVal res As Integer, ByVal id As String, ByVal body As String, Optional ByVal title As String = "テストスレ", Optional ByVal board As String = "testboard", Optional ByVal thread As String = "1700000000", Optional ByVal utime As Integer = 0) As String
        If utime = 0 Then
            utime = Global.ImageInClip.M_ライブラリ.time2unix(Now)
        End If
        Return "[TvtComment_" & utime & "_" & res & "_" & id & "_http://127.0.0.1/test/read.cgi/" & board & "/" & thread & "/]" & title & ControlChars.VerticalTab & body
    End Function

    ''' <summary>
    ''' Hands posts to Timer1 as the HTTP server does and pumps until they are parsed and shown.
    ''' </summary>
    Public Sub Send(ByVal posts As String)
        Global.ImageInClip.M_共通変数.ImageURLs_by_WEB &= posts
        Assert.True(WaitFor(Function() Global.ImageInClip.M_共通変数.ImageURLs_by_WEB = ""))
        Pump(300)
    End Sub

    Public Function Entry_index(ByVal url As String) As Integer
        Return Array.FindIndex(Global.ImageInClip.M_共通変数.image_list, Function(x) x.url = url)
    End Function

    ''' <summary>
    ''' The thumbnail showing url, found by its name "image{box}_|-{index}_|-{url}".
    ''' </summary>
    Public Function Box(ByVal url As String) As PictureBox
        For Each c As Control In App.Controls
            If TypeOf c Is PictureBox AndAlso c.Name.EndsWith("_|-" & url) Then
                Return CType(c, PictureBox)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Waits until the box shows a picture of the given colour at its bottom right, clear of the
    ''' movie mark.
    ''' </summary>
    Public Function Shows(ByVal url As String, ByVal color As Color) As Boolean
        Return WaitFor(Function()
                           Dim pb As PictureBox = Box(url)
                           If pb Is Nothing OrElse pb.Image Is Nothing Then Return False
                           Return Is_near(color, CType(pb.Image, Bitmap).GetPixel(pb.Image.Width - 2, pb.Image.Height - 2))
                       End Function)
    End Function

    ''' <summary>
    ''' Each channel within 11 of the expected one (JPEG and scaling move colours a little).
    ''' </summary>
    Public Function Is_near(ByVal expected As Color, ByVal actual As Color) As Boolean
        Return Math.Abs(CInt(expected.R) - actual.R) < 12 AndAlso Math.Abs(CInt(expected.G) - actual.G) < 12 AndAlso Math.Abs(CInt(expected.B) - actual.B) < 12
    End Function

    Public Function Label_of(ByVal index As Integer) As Label
        Return CType(App.Controls("image" & index), Label)
    End Function

    ''' <summary>
    ''' Sets a Browser4movie entry for sites whose program records the URL it is started with; the
    ''' file it records into.
    ''' </summary>
    Public Function Movie_recorder(ByVal name As String, ByVal sites As String) As String
        Dim script As String = IO.Path.Combine(Bin, name & ".sh")
        Dim recorded As String = IO.Path.Combine(Bin, name & ".txt")
        IO.File.Delete(recorded)
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & recorded & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Global.ImageInClip.M_共通変数.Browser4movie = {New Global.ImageInClip.M_共通変数.browser4moviestructure With {.sites = sites, .exePath = script}}
        Return recorded
    End Function

End Module
