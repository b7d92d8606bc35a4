Imports System.IO
Imports System.Net

''' <summary>
''' Downloads files over HTTP(S) through the proxy chosen in ProxySettings, reporting the size, the
''' progress and the end of each download as events. The events are raised on the thread that
''' downloads.
''' </summary>
Public Class WebFileDownloader

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)
    Public Event FileDownloadStopped()

    ''' <summary>The proxy of every download of this run: the system's, unless ProxySettings set another.</summary>
    Public Shared Property Proxy As IWebProxy = WebRequest.DefaultWebProxy

    Private StopRequested As Boolean

    ''' <summary>Downloads the file; a failure is thrown to the caller.</summary>
    Public Sub DownloadFile(ByVal URL As String, ByVal LocalPath As String)
        If Not Download(URL, LocalPath) Then Throw New OperationCanceledException("The download was stopped.")
    End Sub

    ''' <summary>Downloads the file; True when it arrived whole, False when it failed or was stopped.</summary>
    Public Function DownloadFileWithProgress(ByVal URL As String, ByVal LocalPath As String) As Boolean
        Try
            Return Download(URL, LocalPath)
        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
            Return False
        End Try
    End Function

    ''' <summary>Stops the download under way; it ends with FileDownloadStopped.</summary>
    Public Sub StopDownload()
        StopRequested = True
    End Sub

    Private Function Download(ByVal URL As String, ByVal LocalPath As String) As Boolean
        StopRequested = False
        Dim Request As WebRequest = WebRequest.Create(URL)
        Request.Proxy = Proxy
        If Proxy IsNot Nothing AndAlso Proxy.Credentials Is Nothing Then Proxy.Credentials = CredentialCache.DefaultCredentials
        Dim TempPath As String = LocalPath & ".part"
        Using Response As WebResponse = Request.GetResponse()
            RaiseEvent FileDownloadSizeObtained(Response.ContentLength)
            Using Source As Stream = Response.GetResponseStream(), Target As New FileStream(TempPath, FileMode.Create)
                Dim Buffer(8191) As Byte
                Dim Total As Long = 0
                Dim Count As Integer = Source.Read(Buffer, 0, Buffer.Length)
                While Count > 0
                    If StopRequested Then
                        Target.Close()
                        File.Delete(TempPath)
                        RaiseEvent FileDownloadStopped()
                        Return False
                    End If
                    Target.Write(Buffer, 0, Count)
                    Total += Count
                    RaiseEvent AmountDownloadedChanged(Total)
                    Count = Source.Read(Buffer, 0, Buffer.Length)
                End While
            End Using
        End Using
        If File.Exists(LocalPath) Then File.Delete(LocalPath)
        File.Move(TempPath, LocalPath)
        RaiseEvent FileDownloadComplete()
        Return True
    End Function

    ''' <summary>The size as people read it: 512 bytes, 1.5 KB, 2.25 MB, 1.1 GB.</summary>
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then Return Size & " bytes"
        If Size < 1024 * 1024 Then Return Math.Round(Size / 1024, 2) & " KB"
        If Size < 1024 * 1024 * 1024 Then Return Math.Round(Size / 1024 / 1024, 2) & " MB"
        Return Math.Round(Size / 1024 / 1024 / 1024, 2) & " GB"
    End Function

End Class
