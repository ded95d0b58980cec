' Main browser window that shows pages fetched through Pages, keeps a back history, and can mirror
' each page in a second language in a parallel browser pane. NavigateTo fetches the HTML with
' Pages.GetPage, loads it with NavigateToString and remembers any fragment, which the
' LoadCompleted handlers then scroll to by running the page's showIt script. Background workers
' drain the shared Pages download queue or crawl a whole language. A one-second timer turns the
' queue sizes into progress-bar properties, which it publishes through PropertyChanged.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports HtmlAgilityPack

Public Class MainWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Root that the language codes and the rebased about-scheme links are resolved against.
    ''' </summary>
    Public Shared baseURL As Uri = New Uri("http://wol.jw.org/")

#Region " Properties and firing events "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public WithEvents bgDownloader As New BackgroundWorker
    Public WithEvents bgDownloadAll As New BackgroundWorker

    Private WithEvents tmrUpdateProgress As New Timers.Timer

#End Region

    ' varibles for navigation
    Private browserHistory As New Stack(Of String)
    Private currentPage As String
    Private NavigateToFragment As String
    Private ParallelNavigateToFragment As String

    Public Sub UpdateProgressBar()
        NotifyPropertyChanged("ProgressBarMax")
        NotifyPropertyChanged("ProgressBarValue")
        NotifyPropertyChanged("ProgressBarText")
    End Sub

    ''' <summary>
    ''' Reading this property has side effects: it raises the progress notifications and restarts
    ''' the timer. So every poll, including the download loop's per-item dequeue, keeps the progress
    ''' display running.
    ''' </summary>
    Public Property DownloadQueue As ConcurrentQueue(Of Uri)
        Get
            UpdateProgressBar()
            tmrUpdateProgress.Enabled = True
            Return Pages.DownloadQueue
        End Get
        Set(ByVal value As ConcurrentQueue(Of Uri))
            Pages.DownloadQueue = value
        End Set
    End Property

    Public Property ProgressBarValue As Integer
    Public Property ProgressBarMax As Integer
    ''' <summary>
    ''' Skip is given Count-100, which goes negative when there are fewer than 100 items and then
    ''' skips nothing. For 130 items, the first 30 are dropped. The list is rebuilt on every read,
    ''' and the text is the newest entry.
    ''' </summary>
    Public ReadOnly Property ProgressBarText As String
        Get
            ' only keep 100 most recent items here.
            Pages.PagesDownloaded = New Collections.ObjectModel.ObservableCollection(Of String)((From s In Pages.PagesDownloaded Skip Pages.PagesDownloaded.Count - 100 Take 100 Select s).ToList)

            If Pages.PagesDownloaded.Count > 0 Then
                Return Pages.PagesDownloaded.Last
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Each tick adds the pending work (queued, still to get, outstanding linked pages) into one
    ''' total and moves the bar toward it. For example, with max 8 and total 5, the value becomes 3.
    ''' When the total rises above the max, the max grows to match and the value steps once,
    ''' wrapping to 0 if it passes the max.
    ''' </summary>
    Private Sub tmrUpdateProgress_Elapsed() Handles tmrUpdateProgress.Elapsed
        Dim total = DownloadQueue.Count + Pages.urlsToGet.Count + Pages.OutstandingLinkedPages
        Debug.WriteLine(total)
        Select Case total
            ' When nothing is left, the bar is reset and the timer stops until a navigation or a
            ' queue read enables it again.
            Case <= 0
                ProgressBarValue = 0
                ProgressBarMax = 1
                tmrUpdateProgress.Enabled = False
                Pages.PagesDownloaded.Clear()
            Case Is < ProgressBarMax
                ProgressBarValue = ProgressBarMax - total
            Case ProgressBarMax
                ProgressBarValue += 1
            Case Is > ProgressBarMax
                ProgressBarMax = total
                ProgressBarValue += 1
                If ProgressBarValue > ProgressBarMax Then ProgressBarValue = 0
        End Select
        UpdateProgressBar()
    End Sub

#Region " general UI "

    Private Sub btnUpdateLanguages_Click(sender As System.Object, e As System.EventArgs) Handles btnUpdateLanguages.Click
        Languages.UpdateLanguages()
        cmboLanguages.ItemsSource = Languages.GetLanguages
        cmboParallelLanguages.ItemsSource = Languages.GetLanguages
    End Sub

    ''' <summary>
    ''' Only bgDownloader is asked to stop, and its loop sees the request before the next dequeue,
    ''' not partway through an item.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' stops the background worker when the form closes.
        bgDownloader.CancelAsync()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The offline database is set before the language lists are read, because those lists are
        ' loaded right after.
        Settings.SetOfflineDataDatabase()
        cmboLanguages.ItemsSource = Languages.GetLanguages
        cmboParallelLanguages.ItemsSource = Languages.GetLanguages

        ' CancelAsync in the Closing handler needs this flag, or it throws.
        bgDownloader.WorkerSupportsCancellation = True
        tmrUpdateProgress.AutoReset = True
        tmrUpdateProgress.Interval = 1000
    End Sub

    Private Sub cmboLanguages_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmboLanguages.SelectionChanged
        If cmboLanguages.SelectedValue Is Nothing Then Exit Sub
        ' A language code becomes a folder under baseURL; the trailing slash keeps later relative
        ' links inside it.
        NavigateTo(New Uri(baseURL, cmboLanguages.SelectedValue.ToString & "/"), True)
    End Sub

    ' when we finish loading jump to the location the user clicked on
    Private Sub mainBrowser_LoadCompleted(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles mainBrowser.LoadCompleted
        ' The fragment is used once and then cleared, so later loads without a target do not
        ' scroll again.
        If Not String.IsNullOrWhiteSpace(NavigateToFragment) Then
            ' NOTE: the js querries for ids without the # so if ther user clicks on "#5" we search for "5"
            mainBrowser.InvokeScript("showIt", NavigateToFragment.Replace("#", ""))
            NavigateToFragment = String.Empty

        End If
    End Sub
    Private Sub parallelBrowser_LoadCompleted(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles parallelBrowser.LoadCompleted
        If Not String.IsNullOrWhiteSpace(ParallelNavigateToFragment) Then
            parallelBrowser.InvokeScript("showIt", ParallelNavigateToFragment.Replace("#", ""))
            ParallelNavigateToFragment = String.Empty

        End If
    End Sub

    ''' <summary>
    ''' Every link click is routed through NavigateTo, so clicks in the main pane are recorded in
    ''' history and refetched through Pages.
    ''' </summary>
    Private Sub mainBrowser_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles mainBrowser.Navigating
        If e.Uri IsNot Nothing Then
            tmrUpdateProgress.Enabled = True
            NavigateTo(e.Uri, True)
        End If
    End Sub
    Private Sub parallelBrowser_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles parallelBrowser.Navigating
        If e.Uri IsNot Nothing Then
            ParallelNavigateTo(e.Uri)
        End If
    End Sub

    Private Sub cmboOfflineMode_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmboOfflineMode.SelectionChanged
        Settings.BrowseMode = CInt(DirectCast(sender, ComboBox).SelectedValue)
    End Sub
#End Region

#Region " Background workers to run search api code. "
    ''' <summary>
    ''' The loop ends when cancellation is requested or when TryDequeue finds the queue empty. Items
    ''' queued after that wait until the worker is started again.
    ''' </summary>
    Private Sub bgDownloader_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgDownloader.DoWork
        Dim nextUrl As Uri = Nothing
        Do Until (bgDownloader.CancellationPending OrElse Not DownloadQueue.TryDequeue(nextUrl))
            Pages.GetLinkedPages(nextUrl, Settings.LocalFileLocation)
        Loop
    End Sub

    Private Sub bgDownloadAll_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgDownloadAll.DoWork
        ' The argument is the language root Uri that btnDownloadAll_Click passes in. The crawl
        ' begins from that fetched page at depth 0.
        Dim rootUrl As Uri = e.Argument
        Pages.GetNestedLinkedPages(Pages.GetPage(rootUrl, Settings.LocalFileLocation, bgDownloader), Settings.LocalFileLocation, bgDownloader, 0)

    End Sub
#End Region


#Region " Navigation code "

    ''' <summary>
    ''' Links inside content loaded with NavigateToString come back with the about scheme. Only
    ''' their path is rebased onto baseURL, so the query and fragment are lost here.
    ''' </summary>
    Private Function FixNavigationURL(URL As Uri) As Uri
        If URL.Scheme = "about" Then
            Return New Uri(baseURL, URL.AbsolutePath)
        Else
            Return URL
        End If
    End Function

    ' used when search results links are clicked on.
    Private Sub NavigateTo(URL As Uri, IncludeInHistory As Boolean)
        ' fixes uris we get from the browser that are spelled funny.
        Dim htmlDoc As HtmlDocument
        Dim fixedURL As Uri = FixNavigationURL(URL)

        ' The old page is pushed before currentPage is replaced; the back button passes False, so
        ' popping does not push again.
        If IncludeInHistory AndAlso currentPage IsNot Nothing Then browserHistory.Push(currentPage)
        ' The fragment is taken from URL because the rebased URL no longer carries it.
        txtAddressBar.Text = fixedURL.GetLeftPart(UriPartial.Query) & URL.Fragment

        currentPage = txtAddressBar.Text

        htmlDoc = Pages.GetPage(fixedURL, Settings.LocalFileLocation, bgDownloader)

        ' An empty document leaves the browser on its previous page, but the parallel pane below
        ' is still updated.
        If htmlDoc.DocumentNode.ChildNodes.Count > 0 Then
            mainBrowser.NavigateToString(htmlDoc.DocumentNode.OuterHtml)

            If URL.Fragment.Length > 0 Then
                NavigateToFragment = URL.Fragment
                ParallelNavigateToFragment = URL.Fragment
            End If
        End If
        ' The alternate-language lookup uses the original URL, fragment included. With no parallel
        ' language chosen, an empty code is passed.
        ParallelNavigateTo(PageSearch.GetAlternateLanguagePages(URL,
                                                                  If(cmboParallelLanguages.SelectedValue IsNot Nothing,
                                                                     cmboParallelLanguages.SelectedValue.ToString,
                                                                     "")))

        tmrUpdateProgress.Enabled = True
    End Sub
    ' used directly from the user input box
    Private Sub NavigateTo(NavigationTarget As String, IncludeInHistory As Boolean)
        ' Text that cannot be parsed as an absolute Uri throws here, and is then treated as search
        ' terms instead of an address.
        Try
            NavigateTo(New Uri(NavigationTarget), IncludeInHistory)
        Catch ex As Exception
            If IncludeInHistory Then
                If currentPage IsNot Nothing Then browserHistory.Push(currentPage)
                currentPage = NavigationTarget
            End If
            ' Search results are shown as HTML, with the search text kept in history in place of a
            ' URL.
            mainBrowser.NavigateToString(PageSearch.GetPagesWithSearchTerms(NavigationTarget))
        End Try
        tmrUpdateProgress.Enabled = True
    End Sub

    Private Sub ParallelNavigateTo(URL As Uri)
        ' fixes uris we get from the browser that are spelled funny.

        Dim htmlDoc As HtmlDocument
        ' Mirrors NavigateTo for the right-hand pane, without history or address-bar updates.
        Dim fixedURL As Uri = FixNavigationURL(URL)

        htmlDoc = Pages.GetPage(fixedURL, Settings.LocalFileLocation, bgDownloader)

        If htmlDoc.DocumentNode.ChildNodes.Count > 0 Then
            parallelBrowser.NavigateToString(htmlDoc.DocumentNode.OuterHtml)

            If URL.Fragment.Length > 0 Then
                ParallelNavigateToFragment = URL.Fragment
            End If
        End If
        tmrUpdateProgress.Enabled = True

    End Sub
    ''' <summary>
    ''' A result containing exactly one link is taken to be the matching page and is followed. Any
    ''' other HTML, including none or several links, is shown as it is, and any pending scroll
    ''' target is dropped.
    ''' </summary>
    Public Sub ParallelNavigateTo(Page As String)
        Dim htmlDocument As New HtmlDocument
        htmlDocument.LoadHtml(Page)

        Dim links = htmlDocument.DocumentNode.SelectNodes("//a")
        If links IsNot Nothing AndAlso links.Count = 1 Then
            ' The href must be an absolute address, because it is passed straight to the Uri
            ' constructor.
            ParallelNavigateTo(New Uri(htmlDocument.DocumentNode.SelectSingleNode("//a").Attributes("href").Value))

        Else
            parallelBrowser.NavigateToString(Page)
            ParallelNavigateToFragment = String.Empty

        End If
        tmrUpdateProgress.Enabled = True

    End Sub

    Private Sub btnBack_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBack.Click
        ' The popped entry may be a search string rather than a URL; the string overload handles
        ' both.
        If browserHistory.Count > 0 Then NavigateTo(browserHistory.Pop, False)
    End Sub


    Private Sub btnDownloadAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDownloadAll.Click
        ' Nothing starts while a crawl is already running or no language is selected, but the
        ' timer is enabled either way.
        If Not bgDownloadAll.IsBusy AndAlso cmboLanguages.SelectedValue IsNot Nothing Then bgDownloadAll.RunWorkerAsync(New Uri(baseURL, cmboLanguages.SelectedValue.ToString & "/"))
        tmrUpdateProgress.Enabled = True

    End Sub
#End Region

    ''' <summary>
    ''' Hovering the progress text forces a refresh between timer ticks.
    ''' </summary>
    Private Sub DownloadProgressBarText_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles DownloadProgressBarText.MouseMove
        UpdateProgressBar()
    End Sub

    Private Sub btnGo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGo.Click
        NavigateTo(txtAddressBar.Text, True)
    End Sub

    Private Sub btnToggleParallelBrowsing_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnToggleParallelBrowsing.Click
        If gridParallelBrowsing.Visibility = Windows.Visibility.Collapsed Then
            gridParallelBrowsing.Visibility = Windows.Visibility.Visible
            ' Star sizing lets the parallel column share the width with the main browser; a zero
            ' width hides it completely.
            colParallelBrowsing.Width = New System.Windows.GridLength(1, GridUnitType.Star)
        Else
            gridParallelBrowsing.Visibility = Windows.Visibility.Collapsed
            colParallelBrowsing.Width = New System.Windows.GridLength(0)
        End If
    End Sub
End Class
