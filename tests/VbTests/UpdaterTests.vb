''' <summary>
''' Tests a file downloader against a local web server and then tests helpers that read and write
''' "[key]=value" lines in an updates INI file. In the first class, handlers bound to the
''' downloader's events record event names in order and capture the reported size and progress. A
''' flag makes the progress handler stop the download part way. Each test compares the recorded
''' events and values with the server's random body. The second class uses a per-instance temporary
''' INI path, except the creation test, which writes to a fixed folder under My Documents.
''' </summary>
Public Class WebFileDownloaderTests

    ''' <summary>A small web server of the test's own on 127.0.0.1 that serves Body, or 404 for "/missing".</summary>
    Private Class LocalServer
        Implements IDisposable
        Private ReadOnly Listener As New HttpListener()
        Public ReadOnly Url As String
        ''' <summary>
        ''' An upper bound of 200000 gives 200,001 bytes, enough that the body arrives in several
        ''' progress steps.
        ''' </summary>
        Public ReadOnly Body(200000) As Byte

        Public Sub New()
            ' The fixed seed 7 makes the body identical on every run.
            Dim Random As New Random(7)
            Random.NextBytes(Body)
            ' The port falls in 20000 to 59999 because the upper limit of Next is exclusive; if
            ' that port is busy, Start throws and the test fails.
            Dim Port As Integer = New Random().Next(20000, 60000)
            Url = "http://127.0.0.1:" & Port & "/"
            Listener.Prefixes.Add(Url)
            Listener.Start()
            Listener.BeginGetContext(AddressOf Serve, Nothing)
        End Sub

        ''' <summary>
        ''' Each accepted request immediately arms the next accept, so later requests are also
        ''' served.
        ''' </summary>
        Private Sub Serve(ByVal Result As IAsyncResult)
            Dim Context As HttpListenerContext
            Try
                Context = Listener.EndGetContext(Result)
                Listener.BeginGetContext(AddressOf Serve, Nothing)
            Catch ex As Exception
                ' After Dispose closes the listener, the pending callback's EndGetContext throws
                ' and the server simply stops here.
                Exit Sub
            End Try
            Try
                If Context.Request.Url.AbsolutePath = "/missing" Then
                    ' The 404 goes out with no body when the response is closed below.
                    Context.Response.StatusCode = 404
                Else
                    ' Setting the length before writing sends a Content-Length header, so the
                    ' client can learn the full size up front.
                    Context.Response.ContentLength64 = Body.Length
                    Context.Response.OutputStream.Write(Body, 0, Body.Length)
                End If
                Context.Response.Close()
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this downloader and the fields below start
    ''' fresh every time.
    ''' </summary>
    Private WithEvents Downloader As New WebFileDownloader()
    Private ReadOnly Events As New List(Of String)
    Private Size As Long
    Private Progress As Long
    Private StopAfterFirstChunk As Boolean
    ''' <summary>
    ''' A unique file name keeps tests from overwriting each other's downloads.
    ''' </summary>
    Private ReadOnly Target As String = Path.Combine(Path.GetTempPath(), "download-" & Guid.NewGuid().ToString("N") & ".dll")

    Private Sub OnSize(ByVal FileSize As Long) Handles Downloader.FileDownloadSizeObtained
        Events.Add("size")
        Size = FileSize
    End Sub
    Private Sub OnProgress(ByVal SoFar As Long) Handles Downloader.AmountDownloadedChanged
        Progress = SoFar
        ' Stopping from inside the first progress callback leaves the file partial, which the stop
        ' test expects to be deleted.
        If StopAfterFirstChunk Then Downloader.StopDownload()
    End Sub
    Private Sub OnComplete() Handles Downloader.FileDownloadComplete
        Events.Add("complete")
    End Sub
    Private Sub OnFailed(ByVal ex As Exception) Handles Downloader.FileDownloadFailed
        Events.Add("failed")
    End Sub
    Private Sub OnStopped() Handles Downloader.FileDownloadStopped
        Events.Add("stopped")
    End Sub

    <Fact>
    Public Sub FullDownloadReportsSizeProgressAndCompletion()
        Using Server As New LocalServer()
            Assert.True(Downloader.DownloadFileWithProgress(Server.Url & "2022Bridge.dll", Target))
            ' Progress callbacks add nothing to Events, so only the size and completion entries
            ' appear, in that order.
            Assert.Equal({"size", "complete"}, Events)
            Assert.Equal(Server.Body.LongLength, Size)
            Assert.Equal(Server.Body.LongLength, Progress)
            Assert.Equal(Server.Body, File.ReadAllBytes(Target))
        End Using
    End Sub

    <Fact>
    Public Sub StoppedDownloadRemovesItsPartialFile()
        Using Server As New LocalServer()
            StopAfterFirstChunk = True
            Assert.False(Downloader.DownloadFileWithProgress(Server.Url & "2022Bridge.dll", Target))
            Assert.Equal({"size", "stopped"}, Events)
            Assert.True(Progress < Server.Body.LongLength)
            Assert.False(File.Exists(Target))
        End Using
    End Sub

    <Fact>
    Public Sub FailingDownloadRaisesFailedOrThrows()
        Using Server As New LocalServer()
            Assert.False(Downloader.DownloadFileWithProgress(Server.Url & "missing", Target))
            Assert.Equal({"failed"}, Events)
            ' The progress variant reports the 404 through an event and a False result, while the
            ' plain variant throws.
            Assert.Throws(Of WebException)(Sub() Downloader.DownloadFile(Server.Url & "missing", Target))
        End Using
    End Sub

    <Fact>
    Public Sub SizesReadShort()
        Assert.Equal("512 bytes", WebFileDownloader.FormatFileSize(512))
        ' 1536 / 1024 = 1.5; 2411725 / 1048576 ≈ 2.2999, shown rounded as 2.3; 1073741824 is
        ' exactly 1024³, shown as 1 GB.
        Assert.Equal("1.5 KB", WebFileDownloader.FormatFileSize(1536))
        Assert.Equal("2.3 MB", WebFileDownloader.FormatFileSize(2411725))
        Assert.Equal("1 GB", WebFileDownloader.FormatFileSize(1073741824))
    End Sub

End Class

Public Class UpdateIniTests

    Private ReadOnly Ini As String = Path.Combine(Path.GetTempPath(), "updates-" & Guid.NewGuid().ToString("N") & ".ini")

    <Fact>
    Public Sub ValuesAreReadAfterTheirKeyAndBlankWhenMissing()
        ' The file does not exist yet, and reading it gives an empty string rather than an error.
        Assert.Equal("", GetValueFromUpdateIni("2022Bridge", Ini))
        ' The leading spaces on the second line check that indented keys are still found.
        File.WriteAllText(Ini, "[2022AddIns]=1.0.3" & vbCrLf & "  [2022Bridge]=1.0.2" & vbCrLf)
        Assert.Equal("1.0.2", GetValueFromUpdateIni("2022Bridge", Ini))
        Assert.Equal("", GetValueFromUpdateIni("2022Ribbon", Ini))
    End Sub

    <Fact>
    Public Sub WritingReplacesOrAddsTheKeyAndTheAddInReadsIt()
        WriteValueToIni(Ini, "2022Bridge", "1.0.1")
        WriteValueToIni(Ini, "2022Ribbon", "1.0.1")
        WriteValueToIni(Ini, "2022Bridge", "1.0.2")
        ' Rewriting a key keeps its line in place, and a new key is appended at the end.
        Assert.Equal({"[2022Bridge]=1.0.2", "[2022Ribbon]=1.0.1"}, File.ReadAllLines(Ini))
        ' The ribbon's own reader and writer use the same line format as the updater helpers.
        Assert.Equal("1.0.2", GARRILORRibbon.ReadValueFromIni("2022Bridge", Ini))

        GARRILORRibbon.WriteorCreateValueAndIni(Ini, "2022UpdateVersionToSkip", "1.0.21.0.1")
        Assert.Equal("1.0.21.0.1", GetValueFromUpdateIni("2022UpdateVersionToSkip", Ini))
    End Sub

    <Fact>
    Public Sub NewUpdateIniHoldsTheFiveLibrariesOfTheUpdatersYear()
        CreateNewUpdateIni()
        Dim Created As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "BradeRia Files", "Updates", "Updates2022.ini")
        ' Each library name gets the year prefix and should start at version 1.0.0.
        For Each Library As String In {"ParameterXfmr", "AddIns", "Bridge", "FormGraph", "Ribbon"}
            Assert.Equal("1.0.0", GetValueFromUpdateIni("2022" & Library, Created))
        Next
    End Sub

End Class
