Imports Xunit

Public Class LanguagesTests
    Inherits LibraryTest

    <Fact>
    Public Sub StartOnAFirstRunGivesEmptyLists()
        ' The LibraryTest constructor gives each test a new empty folder and database, so nothing
        ' is stored yet.
        Assert.Empty(Languages.GetLanguages())
    End Sub

    <Fact>
    Public Sub UpdateLanguagesStoresEachLanguageOnceByItsCode()
        ' It runs twice, yet each code appears once below, so repeating the update adds no rows.
        Languages.UpdateLanguages()
        Languages.UpdateLanguages()
        ' A later start keeps what is stored.
        Settings.SetOfflineDataDatabase()

        Assert.Equal({New KeyValuePair(Of String, String)("en", "English"), New KeyValuePair(Of String, String)("es", "Español")},
                     Languages.GetLanguages())
    End Sub
End Class
