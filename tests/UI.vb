Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices

''' <summary>
''' The program's forms live on one UI thread, shared by every test. Run hands a test body to that
''' thread and waits for it; between bodies, and in Pump, messages are pumped with DoEvents. When the
''' test domain unloads, the program is ended on that thread and the thread leaves its loop.
''' </summary>
Public Module UI

    Private ReadOnly work As New BlockingCollection(Of Action)
    Private ui_thread As Threading.Thread
    Private ended As Boolean
    Public ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(Global.ImageInClip.Form1).Assembly.Location)
    Public ReadOnly Html As String = IO.Path.Combine(Bin, "html")

    Public Sub Run(ByVal body As Action)
        SyncLock work
            If ui_thread Is Nothing Then
                ui_thread = New Threading.Thread(AddressOf Loop_messages)
                ui_thread.IsBackground = True
                ui_thread.SetApartmentState(Threading.ApartmentState.STA)
                ui_thread.Start()
                work.Add(AddressOf Start_program)
                AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Run(AddressOf End_program)
            End If
        End SyncLock
        Dim done As New Threading.ManualResetEventSlim
        Dim err As ExceptionDispatchInfo = Nothing
        work.Add(Sub()
                     Try
                         body()
                     Catch ex As Exception
                         err = ExceptionDispatchInfo.Capture(ex)
                     End Try
                     done.Set()
                 End Sub)
        If Not done.Wait(180000) Then
            Throw New TimeoutException("UI thread did not finish the test")
        End If
        If err IsNot Nothing Then
            IO.File.WriteAllText(IO.Path.Combine(Bin, "failed-test.log"), Global.ImageInClip.M_ログ.log1)
            err.Throw()
        End If
    End Sub

    Private Sub Loop_messages()
        While Not ended
            Dim a As Action = Nothing
            If work.TryTake(a, 10) Then
                a()
            Else
                Application.DoEvents()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Starts the program as it starts itself: its default Form1, shown (Load, Shown), with a
    ''' clean working folder.
    ''' </summary>
    Private Sub Start_program()
        For Each f As String In {"ImageInClip.ini", "window_status.txt", "window2_status.txt", "window3_status.txt", "ImageInClip.log"}
            IO.File.Delete(IO.Path.Combine(Bin, f))
        Next
        If IO.Directory.Exists(Html) Then
            IO.Directory.Delete(Html, True)
        End If
        Start_proxy()
        Start_tvtcomment()
        Global.ImageInClip.My.MyProject.Forms.Form1.Show()
        Pump(500)
    End Sub

    Private Sub End_program()
        ended = True
        Application.Exit()
    End Sub

    Public ReadOnly Property App As Global.ImageInClip.Form1
        Get
            Return Global.ImageInClip.My.MyProject.Forms.Form1
        End Get
    End Property

    Public Sub Pump(ByVal ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>
    ''' Pumps messages until cond holds; False after timeout_ms.
    ''' </summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal timeout_ms As Integer = 15000) As Boolean
        Dim until As Date = Now.AddMilliseconds(timeout_ms)
        While Now < until
            If cond() Then
                Return True
            End If
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return cond()
    End Function

    Public Function Http_get(ByVal url As String) As String
        Using wc As New Net.WebClient
            wc.Encoding = Text.Encoding.UTF8
            Return wc.DownloadString(url)
        End Using
    End Function

End Module
