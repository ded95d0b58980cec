' Keeps a local SQLite table of language codes and names. DownloadLanguages scrapes code/name
' pairs from a web page's library list. UpdateLanguages writes those pairs in one transaction, and
' GetLanguages reads them back ordered by code. Both database methods open their own connection
' from Settings.OfflineDataConnectionString.
Imports System.Data.SQLite
Imports HtmlAgilityPack.HtmlNode


Module Languages

    Public Function GetLanguages() As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        Using connOffline As New SQLiteConnection(Settings.OfflineDataConnectionString)
            connOffline.Open()

            Dim strSQL As String = "SELECT LanguageCode, Language FROM Languages ORDER BY LanguageCode"

            Using sqlcomm As New SQLiteCommand(strSQL, connOffline)
                Using read = sqlcomm.ExecuteReader
                    While read.Read
                        ' The key is the code and the value is the display name, matching the
                        ' order in which UpdateLanguages writes them.
                        list.Add(New KeyValuePair(Of String, String)(read.Item("LanguageCode"), read.Item("Language")))
                    End While
                End Using
            End Using
        End Using
        Return list

    End Function

    Public Sub UpdateLanguages()
        ' The download finishes before the connection opens, so a failed download leaves the table
        ' untouched.
        Dim list As List(Of KeyValuePair(Of String, String)) = DownloadLanguages()
        Using connOffline As New SQLiteConnection(Settings.OfflineDataConnectionString)
            connOffline.Open()
            'begin a transaction (for speed if nothing else)
            Using transaction = connOffline.BeginTransaction()
                For Each lang In list

                    ' A row that conflicts on a unique or primary key is replaced instead of
                    ' raising an error.
                    Dim strSQL As String = "INSERT OR REPLACE INTO Languages (LanguageCode, Language) VALUES (@LanguageCode, @Language)"

                    Using sqlComm As SQLiteCommand = New SQLiteCommand(strSQL, connOffline)
                        sqlComm.Parameters.AddWithValue("@LanguageCode", lang.Key)
                        sqlComm.Parameters.AddWithValue("@Language", lang.Value)
                        sqlComm.ExecuteNonQuery()
                    End Using
                Next
                ' Commit runs only after every row is written. If an insert throws, disposing the
                ' uncommitted transaction rolls it back, so no partial update is kept.
                transaction.Commit()
            End Using
        End Using
    End Sub


    Public Function DownloadLanguages() As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        Dim web As New HtmlAgilityPack.HtmlWeb
        Dim doc As HtmlAgilityPack.HtmlDocument = web.Load("http://wol.jw.org/en/wol/li/r1/lp-e")
        ' Selects only the li elements that carry a data-lang attribute directly under the
        ' librarySelection list.
        Dim liList As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectSingleNode("//ul[@class='librarySelection']").SelectNodes("li[@data-lang]")

        For Each li As HtmlAgilityPack.HtmlNode In liList
            Dim href As String = li.SelectSingleNode("a").GetAttributeValue("href", "")
            ' For a root-relative href such as "/abc/wol/x", index 0 is the empty string before
            ' the first slash, so index 1 is "abc".
            Dim lang As String = href.Split("/"c)(1)
            ' The name is the text of the first nested li whose class is exactly library.
            Dim [lib] As String = li.SelectSingleNode("descendant::li[@class='library']").InnerText
            list.Add(New KeyValuePair(Of String, String)(lang, [lib]))
        Next

        Return list

    End Function

End Module
