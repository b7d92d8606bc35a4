' Exercises WebFileDownloader against a local HTTP server that Serve starts on a free loopback
' port, checking the events it raises, its return value and the file it leaves. Serve's background
' thread answers each request in 8 KB pieces with an optional pause, which lets a test stop a
' download midway. The last test reaches the UpdateFiles module by reflection to check the update
' ini it writes.
Imports System.Net
Imports DaltaZa

Public Class UpdaterTests

    ''' <summary>
    ''' Serves /file.dll with the content, in 8 KB pieces with a pause between them, on 127.0.0.1; any
    ''' other path is not found. Returns the server's address.
    ''' </summary>
    Private Shared Function Serve(content As Byte(), Optional pauseMs As Integer = 0) As String
        ' Binding to port 0 makes the system pick a free port; the probe is stopped at once so
        ' HttpListener can take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server As New HttpListener()
        server.Prefixes.Add("http://127.0.0.1:" & port & "/")
        server.Start()
        Dim worker As New Threading.Thread(Sub()
                                               ' Requests are served one at a time; once the
                                               ' listener stops, GetContext throws and the loop
                                               ' ends.
                                               While server.IsListening
                                                   Dim c As HttpListenerContext
                                                   Try
                                                       c = server.GetContext()
                                                   Catch
                                                       Exit While
                                                   End Try
                                                   ' A client that gives up mid-body makes a write
                                                   ' throw; swallowing it keeps the worker serving
                                                   ' later requests.
                                                   Try
                                                       If c.Request.Url.AbsolutePath <> "/file.dll" Then
                                                           c.Response.StatusCode = 404
                                                       Else
                                                           ' Setting the length up front lets the client learn
                                                           ' the size before any byte arrives.
                                                           c.Response.ContentLength64 = content.Length
                                                           ' For 20000 bytes the pieces are 8192, 8192 and
                                                           ' 3616.
                                                           For i As Integer = 0 To content.Length - 1 Step 8192
                                                               c.Response.OutputStream.Write(content, i, Math.Min(8192, content.Length - i))
                                                               c.Response.OutputStream.Flush()
                                                               Threading.Thread.Sleep(pauseMs)
                                                           Next
                                                       End If
                                                       c.Response.Close()
                                                   Catch
                                                   End Try
                                               End While
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        Return "http://127.0.0.1:" & port & "/"
    End Function

    <Fact>
    Public Sub ADownloadReportsItsSizeProgressAndEnd()
        Dim content(20000 - 1) As Byte
        ' A seeded Random gives the same content on every run.
        Call New Random(1).NextBytes(content)
        Dim url As String = Serve(content)
        Dim target As String = Fresh() & "file.dll"
        Dim events As New List(Of String)
        Dim loader As New WebFileDownloader()
        AddHandler loader.FileDownloadSizeObtained, Sub(size) events.Add("size " & WebFileDownloader.FormatFileSize(size))
        AddHandler loader.AmountDownloadedChanged, Sub(amount) events.Add(amount.ToString)
        AddHandler loader.FileDownloadComplete, Sub() events.Add("complete")
        Assert.True(loader.DownloadFileWithProgress(url & "file.dll", target))
        ' 20000 bytes over 1024 is 19.53125, shown as 19.53 KB.
        Assert.Equal("size 19.53 KB", events.First())
        ' Progress may fire any number of times, but the last report is the full size, followed by
        ' complete.
        Assert.Equal({"20000", "complete"}, events.Skip(events.Count - 2))
        Assert.Equal(content, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub AStoppedDownloadEndsWithStoppedAndLeavesNoFile()
        Dim content(200000 - 1) As Byte
        ' 200000 bytes make 25 pieces with 30 ms pauses, about 750 ms in all, so the stop lands
        ' well before the end.
        Dim url As String = Serve(content, 30)
        Dim target As String = Fresh() & "file.dll"
        Dim stopped As Boolean = False
        Dim loader As New WebFileDownloader()
        ' The download is stopped from inside its first progress report.
        AddHandler loader.AmountDownloadedChanged, Sub(amount) loader.StopDownload()
        AddHandler loader.FileDownloadStopped, Sub() stopped = True
        Assert.False(loader.DownloadFileWithProgress(url & "file.dll", target))
        Assert.True(stopped)
        ' A stopped download leaves no partial file behind.
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub AMissingFileFailsAndReturnsFalse()
        Dim url As String = Serve(New Byte() {1})
        Dim failure As Exception = Nothing
        Dim loader As New WebFileDownloader()
        AddHandler loader.FileDownloadFailed, Sub(ex) failure = ex
        ' Serve answers 404 for this path; the progress variant reports the WebException through
        ' its event and returns False, while DownloadFile lets the exception throw.
        Assert.False(loader.DownloadFileWithProgress(url & "missing.dll", Fresh() & "missing.dll"))
        Assert.IsType(Of WebException)(failure)
        Assert.Throws(Of WebException)(Sub() loader.DownloadFile(url & "missing.ini", Fresh() & "missing.ini"))
    End Sub

    <Fact>
    Public Sub TheUpdateIniStartsAtVersionOneAndKeepsWhatIsWritten()
        Dim module1 As Type = GetType(WebFileDownloader).Assembly.GetType("DaltaZa.UpdateFiles")
        Dim ini As String = Documents & "\RFTools Files\Updates\Updates2019.ini"
        ' Deleting the ini first makes CreateNewUpdateIni build it from scratch.
        If File.Exists(ini) Then File.Delete(ini)
        module1.GetMethod("CreateNewUpdateIni").Invoke(Nothing, Nothing)
        module1.GetMethod("WriteValueToIni").Invoke(Nothing, {ini, "2019AddIns", "2.0.0.12"})
        ' Only the written key changes; the other entries keep 1.0.0 and the file keeps its order.
        Assert.Equal({"[2019ParameterXfmr]=1.0.0", "[2019AddIns]=2.0.0.12", "[2019Bridge]=1.0.0", "[2019FormGraph]=1.0.0", "[2019Ribbon]=1.0.0"}, File.ReadAllLines(ini))
        Assert.Equal("1.0.0", module1.GetMethod("GetValueFromUpdateIni").Invoke(Nothing, {"2019Ribbon", ini}))
    End Sub

End Class
