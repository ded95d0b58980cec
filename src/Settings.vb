Imports System.Data.SQLite
Imports System.IO


Module Settings
    ''' <summary>
    ''' 0 browses online and 1 offline, as the Tags of cmboOfflineMode say. The program starts
    ''' online.
    ''' </summary>
    Public BrowseMode As Integer = 0

    ''' <summary>
    ''' The folder that holds the kept pages and the offline database.
    ''' </summary>
    Public LocalFileLocation As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OfflineLibrary")

    Public ReadOnly Property OfflineDataConnectionString As String
        Get
            Return "Data Source=" & Path.Combine(LocalFileLocation, "OfflineData.db")
        End Get
    End Property

    ''' <summary>
    ''' Creates the folder, the database and its tables where they are missing, and keeps what is
    ''' already there.
    ''' </summary>
    Public Sub SetOfflineDataDatabase()
        Directory.CreateDirectory(LocalFileLocation)
        Using connOffline As New SQLiteConnection(OfflineDataConnectionString)
            connOffline.Open()

            ' DocumentNumber is the last segment of a page's path, the same in every language.
            Dim strSQL As String = "CREATE TABLE IF NOT EXISTS Languages (LanguageCode TEXT PRIMARY KEY, Language TEXT);" &
                                   "CREATE TABLE IF NOT EXISTS Pages (URL TEXT PRIMARY KEY, LanguageCode TEXT, DocumentNumber TEXT, SearchTerms TEXT)"

            Using sqlComm As New SQLiteCommand(strSQL, connOffline)
                sqlComm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
