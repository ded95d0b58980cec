Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports HtmlAgilityPack
Imports Xunit

' Settings and Pages hold the program's state in modules, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stub library site once and points HTTP_PROXY at it, so that the program's own
''' addresses reach it; gives each test an empty folder for the kept pages and the database.
''' </summary>
Public MustInherit Class LibraryTest
    Implements IDisposable

    ' Any host reaches the stub through the proxy.
    Protected Shared ReadOnly Site As New Uri("http://library.example/")
    Private downloadError As Exception
    Private ReadOnly downloadDone As New ManualResetEventSlim

    Shared Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Environment.SetEnvironmentVariable("HTTP_PROXY", "http://127.0.0.1:" & port & "/")
        LibrarySite.Start(port)
    End Sub

    Public Sub New()
        Settings.BrowseMode = 0
        Settings.LocalFileLocation = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Settings.SetOfflineDataDatabase()
        ' As the progress timer of MainWindow does once the work is done.
        Pages.PagesDownloaded.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Settings.LocalFileLocation, True)
    End Sub

    ''' <summary>
    ''' A worker whose DoWork is that of MainWindow.bgDownloader; a test starts one at most.
    ''' </summary>
    Protected Function NewDownloader() As BackgroundWorker
        Dim downloader As New BackgroundWorker With {.WorkerSupportsCancellation = True}
        AddHandler downloader.DoWork, Sub(sender, e)
                                          Dim nextUrl As Uri = Nothing
                                          Do Until (downloader.CancellationPending OrElse Not Pages.DownloadQueue.TryDequeue(nextUrl))
                                              Pages.GetLinkedPages(nextUrl, Settings.LocalFileLocation)
                                          Loop
                                      End Sub
        AddHandler downloader.RunWorkerCompleted, Sub(sender, e)
                                                      downloadError = e.Error
                                                      downloadDone.Set()
                                                  End Sub
        Return downloader
    End Function

    ''' <summary>
    ''' Waits for the worker of NewDownloader, which GetPage starts online.
    ''' </summary>
    Protected Sub WaitForDownloader()
        Assert.True(downloadDone.Wait(TimeSpan.FromSeconds(30)))
        Assert.Null(downloadError)
    End Sub

    ''' <summary>
    ''' The page as GetPage gives it offline: the kept copy, or an empty document.
    ''' </summary>
    Protected Function GetKeptPage(address As String) As HtmlDocument
        Dim mode As Integer = Settings.BrowseMode
        Settings.BrowseMode = 1
        Try
            Return Pages.GetPage(New Uri(Site, address), Settings.LocalFileLocation, New BackgroundWorker)
        Finally
            Settings.BrowseMode = mode
        End Try
    End Function

    Protected Function IsKept(address As String) As Boolean
        Return GetKeptPage(address).DocumentNode.ChildNodes.Count > 0
    End Function
End Class
