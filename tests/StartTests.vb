''' <summary>
''' Checks that the started program is visible, has start_ok at 1, has written its ini file and
''' logged its server start, and serves a file written into its html folder on loopback port 40034.
''' </summary>
<Collection("UI")>
Public Class StartTests

    <Fact>
    Public Sub main_window_serves_files_from_its_html_folder()
        UI.Run(Sub()
                   Assert.True(App.Visible)
                   Assert.Equal(1, Global.ImageInClip.M_共通変数.start_ok)
                   IO.File.WriteAllText(IO.Path.Combine(Html, "hello.txt"), "hello from html")
                   Dim body As String = Nothing
                   ' The request runs on a thread of its own, so the UI thread can keep pumping
                   ' messages in WaitFor until the answer arrives.
                   Dim t As New Threading.Thread(Sub() body = Http_get("http://127.0.0.1:40034/hello.txt"))
                   t.Start()
                   Assert.True(WaitFor(Function() Not t.IsAlive))
                   Assert.Equal("hello from html", body)
                   Assert.True(IO.File.Exists(IO.Path.Combine(Bin, "ImageInClip.ini")))
                   Assert.Contains("HTTPサーバーを起動しました。port:40034", Global.ImageInClip.M_ログ.log1)
               End Sub)
    End Sub

End Class
