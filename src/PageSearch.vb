Imports HtmlAgilityPack
Imports System.Text.RegularExpressions


Module PageSearch
    Public Function GetSearchTermsFromPage(myPage As HtmlDocument) As String
        Dim myPageString As String
        ' Throws if the page has no div with id content.
        myPageString = myPage.DocumentNode.SelectSingleNode("//div[@id='content']").OuterHtml

        'Strip out HTML
        Dim regex As New Regex("<.*?>", RegexOptions.Singleline)
        ' Tags become spaces so words either side of a tag stay apart.
        Dim purifiedHTML As String = regex.Replace(myPageString, " ")

        ' Splits on spaces only, so newlines, tabs and punctuation stay attached to words, and
        ' case counts.
        Dim Words = purifiedHTML.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim searchTerms As List(Of String)
        searchTerms = (From term In Words
                       Group term By searchTerm = term Into termGroup = Group
                       Order By termGroup.Count() Descending
                       Select searchTerm).ToList()

        Return String.Join(" ", searchTerms)
    End Function

    Public Function GetPagesWithSearchTerms(searchTerms As String()) As List(Of HtmlDocument)

    End Function

End Module
