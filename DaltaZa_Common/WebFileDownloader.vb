''' <summary>
''' Downloads the update files, reporting progress through events. Downloads go through the proxy
''' set in ProxySettings, else the system default.
''' </summary>
Public Class WebFileDownloader

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)
    Public Event FileDownloadStopped()

    ''' <summary>The proxy that ProxySettings set for this run; Nothing keeps the system default.</summary>
    Public Shared Proxy As IWebProxy

    Private Downloading As Boolean
    Private StopRequested As Boolean

    ''' <summary>Fetches the file; throws when it cannot, and the caller shows the message.</summary>
    Public Sub DownloadFile(ByVal URL As String, ByVal LocalPath As String)
        Using Client As New WebClient
            If Proxy IsNot Nothing Then Client.Proxy = Proxy
            Client.DownloadFile(URL, LocalPath)
        End Using
    End Sub

    ''' <summary>
    ''' Streams the file to disk, raising the progress events. Returns False when it failed or
    ''' was stopped.
    ''' </summary>
    Public Function DownloadFileWithProgress(ByVal URL As String, ByVal LocalPath As String) As Boolean
        StopRequested = False
        Downloading = True
        Try
            Dim Request As WebRequest = WebRequest.Create(URL)
            If Proxy IsNot Nothing Then Request.Proxy = Proxy
            Using Response As WebResponse = Request.GetResponse()
                RaiseEvent FileDownloadSizeObtained(Response.ContentLength)
                Using Input As Stream = Response.GetResponseStream(), Output As New FileStream(LocalPath, FileMode.Create)
                    Dim Buffer(8191) As Byte
                    Dim Total As Long = 0
                    Do Until StopRequested
                        Dim Count As Integer = Input.Read(Buffer, 0, Buffer.Length)
                        If Count = 0 Then Exit Do
                        Output.Write(Buffer, 0, Count)
                        Total += Count
                        RaiseEvent AmountDownloadedChanged(Total)
                    Loop
                End Using
            End Using
            If StopRequested Then
                File.Delete(LocalPath)
                RaiseEvent FileDownloadStopped()
                Return False
            End If
            RaiseEvent FileDownloadComplete()
            Return True
        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
            Return False
        Finally
            Downloading = False
        End Try
    End Function

    ''' <summary>
    ''' Ends a running download, which removes its partial file and raises FileDownloadStopped;
    ''' with none running, FileDownloadStopped is raised at once.
    ''' </summary>
    Public Sub StopDownload()
        If Downloading Then
            StopRequested = True
        Else
            RaiseEvent FileDownloadStopped()
        End If
    End Sub

    ''' <summary>A short size for people: "512 bytes", "1.5 KB", "2.3 MB", "1.1 GB".</summary>
    Public Shared Function FormatFileSize(ByVal FileSize As Long) As String
        If FileSize < 1024 Then Return FileSize & " bytes"
        If FileSize < 1024L * 1024 Then Return (FileSize / 1024).ToString("0.#") & " KB"
        If FileSize < 1024L * 1024 * 1024 Then Return (FileSize / (1024L * 1024)).ToString("0.#") & " MB"
        Return (FileSize / (1024L * 1024 * 1024)).ToString("0.#") & " GB"
    End Function

End Class
