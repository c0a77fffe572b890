Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Ionic.Zip

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'PubAD 的文件与它一样由 AppPath 直接拼出（测试宿主的 AppPath 末尾没有分隔符）
'测试用的广告服务器：在 127.0.0.1 上对每个请求答同一个状态和内容
Public Class AdServer
    Implements IDisposable

    Public Shared ReadOnly AppPath As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly ADDir As String = AppPath & "RalmevelAD"
    Public Shared ReadOnly ADZipControl As String = AppPath & "ADZipControl.DB"
    ''' <summary>
    ''' Three ads, while the tests supply images only for ad1.png and ad2.png, so the third ad has
    ''' no image file.
    ''' </summary>
    Public Shared ReadOnly ThreeAds As String = "<ads>" &
        "<item><ImgUrl>u1</ImgUrl><ImgName>ad1.png</ImgName><LinkUrl>http://ad/1</LinkUrl></item>" &
        "<item><ImgUrl>u2</ImgUrl><ImgName>ad2.png</ImgName><LinkUrl>http://ad/2</LinkUrl></item>" &
        "<item><ImgUrl>u3</ImgUrl><ImgName>ad3.png</ImgName><LinkUrl>http://ad/3</LinkUrl></item></ads>"
    ''' <summary>
    ''' One port per test run, shared by PointSettingsHere and every server, so the URL written into
    ''' the settings stays valid for each new server.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = FreePort()

    Private ReadOnly Listener As New HttpListener
    ''' <summary>
    ''' Raised with Interlocked on the serving thread and read by the tests to see whether a
    ''' download asked the server anything.
    ''' </summary>
    Public Requests As Integer

    '把两个设置指向本机（须在首次用到 PubAD 之前），并清空广告文件
    Public Shared Sub PointSettingsHere()
        RenmeVex.My.MySettings.Default("ADZipUrl") = "http://127.0.0.1:" & Port & "/RenmeVex/RenmeVex.zip"
        RenmeVex.My.MySettings.Default("PingHost") = "127.0.0.1"
        ' Removing both the ad folder and the date file means each test starts with no ads and no
        ' download recorded for today.
        If Directory.Exists(ADDir) Then Directory.Delete(ADDir, True)
        File.Delete(ADZipControl)
    End Sub

    Public Sub New(ByVal Status As Integer, ByVal Body As Byte())
        ' Every server uses the same prefix, so only one can listen at a time, and each must be
        ' disposed before the next is built.
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Serve As New Thread(
            Sub()
                Try
                    Do
                        ' GetContext blocks until a request arrives, and it throws once Dispose
                        ' closes the listener; the empty Catch then ends the loop and the thread.
                        Dim Context As HttpListenerContext = Listener.GetContext()
                        Interlocked.Increment(Requests)
                        Context.Response.StatusCode = Status
                        ' The length is set even for HEAD, so a HEAD reply reports the body's size
                        ' without sending the body.
                        Context.Response.ContentLength64 = Body.Length
                        If Context.Request.HttpMethod <> "HEAD" Then Context.Response.OutputStream.Write(Body, 0, Body.Length)
                        Context.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub)
        ' A background thread cannot keep the test process alive while it waits in GetContext.
        Serve.IsBackground = True
        Serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    ''' <summary>
    ''' An 8×8 PNG, which AdTests checks through the loaded image's width.
    ''' </summary>
    Public Shared Function Png() As Byte()
        Using Picture As New Bitmap(8, 8), Stream As New MemoryStream
            Picture.Save(Stream, Imaging.ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Each tuple is an entry name and its bytes, zipped in memory, so a test can ship any file
    ''' set, or a hostile entry name, without touching disk.
    ''' </summary>
    Public Shared Function MakeZip(ParamArray Entries As Tuple(Of String, Byte())()) As Byte()
        Using NewZip As New ZipFile, Stream As New MemoryStream
            For Each Entry As Tuple(Of String, Byte()) In Entries
                NewZip.AddEntry(Entry.Item1, Entry.Item2)
            Next
            NewZip.Save(Stream)
            Return Stream.ToArray()
        End Using
    End Function

    '今天的下载日期，未写时为空
    Public Shared Function DownDate() As String
        Return If(File.Exists(ADZipControl), File.ReadAllText(ADZipControl).Trim(), "")
    End Function

    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        ' Polls every 50 ms for up to 15 seconds and returns the last check, so the caller can
        ' assert on it.
        Dim Deadline As Date = Now.AddSeconds(15)
        While Not Condition() AndAlso Now < Deadline
            Thread.Sleep(50)
        End While
        Return Condition()
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port, which is read back and then released.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function
End Class
