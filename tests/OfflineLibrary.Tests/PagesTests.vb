Imports HtmlAgilityPack
Imports Xunit

Public Class PagesTests
    Inherits LibraryTest

    ''' <summary>
    ''' Online, GetPage downloads and queues the page and starts the worker, whose loop fetches the
    ''' pages it links to. Waiting lets those pages be kept before any assertion runs.
    ''' </summary>
    Private Function OpenOnline(address As String) As HtmlDocument
        Dim downloader = NewDownloader()
        Dim page As HtmlDocument = Pages.GetPage(New Uri(Site, address), Settings.LocalFileLocation, downloader)
        WaitForDownloader()
        Return page
    End Function

    Private Function LinksOf(page As String) As List(Of String)
        Dim results As New HtmlDocument
        results.LoadHtml(page)
        ' SelectNodes gives Nothing when the results hold no anchor, so the ?. chain falls back to
        ' an empty list.
        Return If(results.DocumentNode.SelectNodes("//a")?.Select(Function(a) a.GetAttributeValue("href", "")).ToList(), New List(Of String))
    End Function

    <Fact>
    Public Sub OpeningAPageOnlineKeepsItAndThePagesItLinksTo()
        Dim page As HtmlDocument = OpenOnline("en/")

        Assert.Equal("Library", page.DocumentNode.SelectSingleNode("//title").InnerText)
        Assert.Contains(New Uri(Site, "en/").AbsoluteUri, Pages.PagesDownloaded)
        Assert.True(IsKept("en/"))
        Assert.True(IsKept("en/wol/d/r1/lp-e/1001"))
        Assert.True(IsKept("en/wol/d/r1/lp-e/1002"))
        ' 1003 is linked only from a linked page, and the worker's GetLinkedPages follows a single
        ' level.
        Assert.False(IsKept("en/wol/d/r1/lp-e/1003"))
        Assert.True(Pages.DownloadQueue.IsEmpty)
    End Sub

    <Fact>
    Public Sub OfflineGivesTheKeptCopyAndNothingForAPageNeverKept()
        OpenOnline("en/wol/d/r1/lp-e/1003")

        Assert.Contains("Every seed waits for rain.", GetKeptPage("en/wol/d/r1/lp-e/1003").DocumentNode.InnerText)
        ' The stub site has this page, but offline it is not asked for.
        Assert.Empty(GetKeptPage("es/").DocumentNode.ChildNodes)
    End Sub

    <Fact>
    Public Sub EachPageCarriesShowIt()
        ' DownloadPage appends the script to the head before it writes the kept copy, so both the
        ' returned page and the kept one carry it.
        Dim script As HtmlNode = OpenOnline("en/wol/d/r1/lp-e/1001").DocumentNode.SelectSingleNode("//head/script")

        Assert.Contains("function showIt(id)", script.InnerText)
        Assert.Contains("function showIt(id)", GetKeptPage("en/wol/d/r1/lp-e/1001").DocumentNode.SelectSingleNode("//head/script").InnerText)
    End Sub

    <Fact>
    Public Sub DownloadAllKeepsEveryPageOfTheLanguageOnly()
        ' As MainWindow.bgDownloadAll_DoWork.
        Dim downloader = NewDownloader()
        ' GetPage also starts the worker, so the worker and GetNestedLinkedPages may both fetch
        ' the same pages; Distinct below absorbs any repeats.
        Pages.GetNestedLinkedPages(Pages.GetPage(New Uri(Site, "en/"), Settings.LocalFileLocation, downloader), Settings.LocalFileLocation, downloader, 0)
        WaitForDownloader()

        Assert.True(IsKept("en/wol/d/r1/lp-e/1003"))
        ' GetLinks keeps only links whose first path segment matches the page's, so es pages are
        ' skipped.
        Assert.False(IsKept("es/wol/d/r4/lp-s/1002"))
        Assert.Equal({"/en/", "/en/wol/d/r1/lp-e/1001", "/en/wol/d/r1/lp-e/1002", "/en/wol/d/r1/lp-e/1003"},
                     Pages.PagesDownloaded.Select(Function(address) New Uri(address).AbsolutePath).Distinct().Order())
        ' Once both finish, no link may be left queued, waiting or in flight.
        Assert.Equal(0, Pages.DownloadQueue.Count + Pages.urlsToGet.Count + Pages.OutstandingLinkedPages)
    End Sub

    <Fact>
    Public Sub SearchFindsTheKeptPagesHoldingEveryWord()
        OpenOnline("en/")

        Assert.Equal({New Uri(Site, "en/wol/d/r1/lp-e/1001").AbsoluteUri, New Uri(Site, "en/wol/d/r1/lp-e/1002").AbsoluteUri},
                     LinksOf(PageSearch.GetPagesWithSearchTerms("soil")))
        Assert.Equal({New Uri(Site, "en/wol/d/r1/lp-e/1001").AbsoluteUri}, LinksOf(PageSearch.GetPagesWithSearchTerms("gardener soil")))
        ' No page holds both, and the home page has no content div to search.
        Assert.Contains("No kept page holds gardener sea", PageSearch.GetPagesWithSearchTerms("gardener sea"))
        ' The home page has no content div, so DownloadPage stored empty search terms for it and
        ' its title word finds nothing.
        Assert.Empty(LinksOf(PageSearch.GetPagesWithSearchTerms("Library")))
    End Sub

    <Fact>
    Public Sub SecondLanguageGivesTheKeptPagesWithTheSameDocumentNumber()
        OpenOnline("es/")

        ' The scheme, host and fragment differ from the kept page; only the path's last segment,
        ' 1002, matches the es page that opening es/ kept.
        Assert.Equal({New Uri(Site, "es/wol/d/r4/lp-s/1002").AbsoluteUri},
                     LinksOf(PageSearch.GetAlternateLanguagePages(New Uri("about:/en/wol/d/r1/lp-e/1002#p2"), "es")))
        ' A home page's last path segment is empty, so en/ pairs with es/.
        Assert.Equal({New Uri(Site, "es/").AbsoluteUri}, LinksOf(PageSearch.GetAlternateLanguagePages(New Uri(Site, "en/"), "es")))
        Assert.Empty(LinksOf(PageSearch.GetAlternateLanguagePages(New Uri(Site, "en/"), "")))
    End Sub
End Class
