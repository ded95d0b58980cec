' Ranks the words of a page's content div by how often they occur, and answers lookups against the
' offline SQLite Pages table with small HTML pages of links. Both lookups build parameterized SQL
' and pass it to GetKeptPageAddresses, which opens its own connection for each call and collects
' the URL column. GetLinksPage then wraps each address in an encoded link.
Imports HtmlAgilityPack
Imports System.Text.RegularExpressions


Module PageSearch
    Public Function GetSearchTermsFromPage(myPage As HtmlDocument) As String
        Dim myPageString As String
        ' If the page has no div with id content, SelectSingleNode returns Nothing and this line
        ' throws.
        myPageString = myPage.DocumentNode.SelectSingleNode("//div[@id='content']").OuterHtml

        'Strip out HTML
        Dim regex As New Regex("<.*?>", RegexOptions.Singleline)
        ' Tags become spaces so text on either side stays apart; the lazy match stops at the first
        ' >, and Singleline lets a tag span lines.
        Dim purifiedHTML As String = regex.Replace(myPageString, " ")

        ' Only spaces split, so tokens keep newlines, punctuation and entities, and case differs.
        Dim Words = purifiedHTML.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim searchTerms As List(Of String)
        ' Each distinct token appears once, most frequent first: "a b a" gives "a b".
        searchTerms = (From term In Words
                       Group term By searchTerm = term Into termGroup = Group
                       Order By termGroup.Count() Descending
                       Select searchTerm).ToList()

        Return String.Join(" ", searchTerms)
    End Function

    ''' <summary>
    ''' A page of links to the kept pages whose search terms hold every word of the text, or one
    ''' that says nothing was found.
    ''' </summary>
    Public Function GetPagesWithSearchTerms(searchTerms As String) As String
        Dim words = searchTerms.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim strSQL As String = "SELECT URL FROM Pages WHERE SearchTerms <> ''"
        ' Each word adds a substring test, so a page must hold all of them; with no words every
        ' page with terms matches.
        For i = 0 To words.Length - 1
            strSQL &= " AND instr(SearchTerms, @Word" & i & ") > 0"
        Next

        ' Parameter names reuse the loop's index, so @Word0 binds words(0).
        Dim links = GetKeptPageAddresses(strSQL & " ORDER BY URL", words.Select(Function(word, i) New Data.SQLite.SQLiteParameter("@Word" & i, word)))
        If links.Count = 0 Then Return "<html><body><p>No kept page holds " & Net.WebUtility.HtmlEncode(searchTerms) & "</p></body></html>"
        Return GetLinksPage(links)
    End Function

    ''' <summary>
    ''' A page of links to the kept pages of the language with the same document number as the
    ''' address, which may be about:/path or carry a fragment.
    ''' </summary>
    Public Function GetAlternateLanguagePages(URL As Uri, languageCode As String) As String
        Dim strSQL As String = "SELECT URL FROM Pages WHERE LanguageCode = @LanguageCode AND DocumentNumber = @DocumentNumber ORDER BY URL"
        Return GetLinksPage(GetKeptPageAddresses(strSQL, {New Data.SQLite.SQLiteParameter("@LanguageCode", languageCode),
                                                          New Data.SQLite.SQLiteParameter("@DocumentNumber", Pages.GetDocumentNumber(URL))}))
    End Function

    Private Function GetKeptPageAddresses(strSQL As String, parameters As IEnumerable(Of Data.SQLite.SQLiteParameter)) As List(Of String)
        Dim list As New List(Of String)
        Using connOffline As New Data.SQLite.SQLiteConnection(Settings.OfflineDataConnectionString)
            connOffline.Open()
            Using sqlComm As New Data.SQLite.SQLiteCommand(strSQL, connOffline)
                sqlComm.Parameters.AddRange(parameters.ToArray())
                Using read = sqlComm.ExecuteReader
                    While read.Read
                        list.Add(read.Item("URL"))
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    Private Function GetLinksPage(links As List(Of String)) As String
        ' An empty list gives a page with an empty body.
        Return "<html><body>" & String.Concat(links.Select(Function(link) "<p><a href=""" & Net.WebUtility.HtmlEncode(link) & """>" & Net.WebUtility.HtmlEncode(link) & "</a></p>")) & "</body></html>"
    End Function

End Module
