Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports HtmlAgilityPack


Module Pages
    ''' <summary>
    ''' How many levels of links Download All follows below a language's home page.
    ''' </summary>
    Public Const MaxLinkDepth As Integer = 5
    Private Const ParallelFetches As Integer = 4

    ' Lets the LoadCompleted handlers of MainWindow scroll to the anchor the user clicked on.
    Private Const ShowItScript As String = "<script type=""text/javascript"">function showIt(id) { var e = document.getElementById(id); if (e) { e.scrollIntoView(); } }</script>"

    ''' <summary>
    ''' Pages opened online, waiting for bgDownloader to fetch the pages they link to.
    ''' </summary>
    Public DownloadQueue As New ConcurrentQueue(Of Uri)
    ''' <summary>
    ''' Addresses of the pages downloaded, latest last.
    ''' </summary>
    Public PagesDownloaded As New ObservableCollection(Of String)
    ''' <summary>
    ''' Linked pages waiting to be fetched.
    ''' </summary>
    Public urlsToGet As New ConcurrentDictionary(Of Uri, Byte)
    ''' <summary>
    ''' Linked pages being fetched now.
    ''' </summary>
    Public OutstandingLinkedPages As Integer

    ' The pages one Download All has reached, so that each is fetched once.
    Private ReadOnly nestedPagesSeen As New ConcurrentDictionary(Of String, Byte)
    ' The address of each page read or downloaded here, which its links are resolved against.
    Private ReadOnly pageAddresses As New ConditionalWeakTable(Of HtmlDocument, Uri)
    Private ReadOnly keeping As New Object

    ''' <summary>
    ''' Online the page is downloaded, kept and queued for bgDownloader, which is started when it
    ''' is idle. Offline it is the kept copy, or an empty document for a page never kept.
    ''' </summary>
    Public Function GetPage(URL As Uri, folder As String, downloader As BackgroundWorker) As HtmlDocument
        If Settings.BrowseMode = 1 Then Return GetKeptPage(URL, folder)

        Dim page As HtmlDocument = DownloadPage(URL, folder)
        DownloadQueue.Enqueue(URL)
        If Not downloader.IsBusy Then downloader.RunWorkerAsync()
        Return page
    End Function

    ''' <summary>
    ''' Fetches and keeps the pages that a page links to, on the site and in its language.
    ''' </summary>
    Public Sub GetLinkedPages(URL As Uri, folder As String)
        GetPages(GetLinks(GetKeptOrDownloadedPage(URL, folder)), folder)
    End Sub

    ''' <summary>
    ''' Fetches and keeps the pages that a page links to and theirs in turn, on the site and in
    ''' its language, each once, down to MaxLinkDepth levels below the page given with depth 0.
    ''' </summary>
    Public Sub GetNestedLinkedPages(page As HtmlDocument, folder As String, downloader As BackgroundWorker, depth As Integer)
        If depth = 0 Then
            nestedPagesSeen.Clear()
            Dim address As Uri = GetPageAddress(page)
            If address IsNot Nothing Then nestedPagesSeen.TryAdd(address.AbsoluteUri, 0)
        End If
        ' bgDownloader is cancelled when the window closes.
        If depth >= MaxLinkDepth OrElse downloader.CancellationPending Then Return

        Dim links = GetLinks(page).Where(Function(link) nestedPagesSeen.TryAdd(link.AbsoluteUri, 0)).ToList()
        For Each linkedPage In GetPages(links, folder)
            GetNestedLinkedPages(linkedPage, folder, downloader, depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' Fetches the pages a few at a time, counted in urlsToGet while they wait and in
    ''' OutstandingLinkedPages while they are fetched.
    ''' </summary>
    Private Function GetPages(links As List(Of Uri), folder As String) As List(Of HtmlDocument)
        For Each link In links
            urlsToGet.TryAdd(link, 0)
        Next

        Dim fetched As New ConcurrentBag(Of HtmlDocument)
        Parallel.ForEach(links, New ParallelOptions With {.MaxDegreeOfParallelism = ParallelFetches},
                         Sub(link)
                             Interlocked.Increment(OutstandingLinkedPages)
                             urlsToGet.TryRemove(link, Nothing)
                             Try
                                 fetched.Add(GetKeptOrDownloadedPage(link, folder))
                             Finally
                                 Interlocked.Decrement(OutstandingLinkedPages)
                             End Try
                         End Sub)
        Return fetched.ToList()
    End Function

    ''' <summary>
    ''' The links of a page to other pages on the site in the same language, without fragments.
    ''' </summary>
    Private Function GetLinks(page As HtmlDocument) As List(Of Uri)
        Dim address As Uri = GetPageAddress(page)
        Dim anchors = page.DocumentNode.SelectNodes("//a[@href]")
        If address Is Nothing OrElse anchors Is Nothing Then Return New List(Of Uri)

        Dim link As Uri = Nothing
        Return (From a In anchors
                Where Uri.TryCreate(address, a.GetAttributeValue("href", ""), link) AndAlso
                      link.GetLeftPart(UriPartial.Authority) = address.GetLeftPart(UriPartial.Authority) AndAlso
                      GetLanguageCode(link) = GetLanguageCode(address)
                Select New Uri(link.GetLeftPart(UriPartial.Query))).Distinct().ToList()
    End Function

    Private Function GetPageAddress(page As HtmlDocument) As Uri
        Dim address As Uri = Nothing
        pageAddresses.TryGetValue(page, address)
        Return address
    End Function

    ''' <summary>
    ''' The first segment of the path, so "/en/wol/d/1" gives "en".
    ''' </summary>
    Private Function GetLanguageCode(URL As Uri) As String
        Return URL.AbsolutePath.Split("/"c).ElementAtOrDefault(1)
    End Function

    ''' <summary>
    ''' The last segment of the path, the same for a document in every language, and "" for a
    ''' language's home page.
    ''' </summary>
    Function GetDocumentNumber(URL As Uri) As String
        Return URL.AbsolutePath.Split("/"c).Last()
    End Function

    Private Function GetKeptFileName(URL As Uri, folder As String) As String
        Return Path.Combine(folder, (URL.Host & URL.AbsolutePath).Replace("/"c, "_"c) & ".gz")
    End Function

    Private Function GetKeptPage(URL As Uri, folder As String) As HtmlDocument
        Dim page As New HtmlDocument
        Dim fileName As String = GetKeptFileName(URL, folder)
        If File.Exists(fileName) Then
            page.LoadHtml(Compression.DecompressByteToString(File.ReadAllBytes(fileName)))
            pageAddresses.AddOrUpdate(page, URL)
        End If
        Return page
    End Function

    ''' <summary>
    ''' The kept copy when there is one; online, a page never kept is downloaded and kept.
    ''' </summary>
    Private Function GetKeptOrDownloadedPage(URL As Uri, folder As String) As HtmlDocument
        If Settings.BrowseMode = 1 OrElse File.Exists(GetKeptFileName(URL, folder)) Then Return GetKeptPage(URL, folder)
        Return DownloadPage(URL, folder)
    End Function

    ''' <summary>
    ''' Downloads a page, adds the showIt script, and keeps it compressed in the folder and in the
    ''' offline database with its search terms.
    ''' </summary>
    Private Function DownloadPage(URL As Uri, folder As String) As HtmlDocument
        Dim page As HtmlDocument = New HtmlWeb().Load(URL)
        pageAddresses.AddOrUpdate(page, URL)
        Dim head As HtmlNode = If(page.DocumentNode.SelectSingleNode("//head"), page.DocumentNode)
        head.AppendChild(HtmlNode.CreateNode(ShowItScript))

        Dim searchTerms As String = ""
        If page.DocumentNode.SelectSingleNode("//div[@id='content']") IsNot Nothing Then searchTerms = PageSearch.GetSearchTermsFromPage(page)

        SyncLock keeping
            File.WriteAllBytes(GetKeptFileName(URL, folder), Compression.CompressStringToByte(page.DocumentNode.OuterHtml))

            Using connOffline As New SQLiteConnection(Settings.OfflineDataConnectionString)
                connOffline.Open()
                Dim strSQL As String = "INSERT OR REPLACE INTO Pages (URL, LanguageCode, DocumentNumber, SearchTerms) VALUES (@URL, @LanguageCode, @DocumentNumber, @SearchTerms)"
                Using sqlComm As New SQLiteCommand(strSQL, connOffline)
                    sqlComm.Parameters.AddWithValue("@URL", URL.GetLeftPart(UriPartial.Query))
                    sqlComm.Parameters.AddWithValue("@LanguageCode", GetLanguageCode(URL))
                    sqlComm.Parameters.AddWithValue("@DocumentNumber", GetDocumentNumber(URL))
                    sqlComm.Parameters.AddWithValue("@SearchTerms", searchTerms)
                    sqlComm.ExecuteNonQuery()
                End Using
            End Using

            PagesDownloaded.Add(URL.AbsoluteUri)
        End SyncLock
        Return page
    End Function
End Module
