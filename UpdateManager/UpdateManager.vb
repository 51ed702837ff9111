Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports UpdateManager.UpdateDetail

Namespace LokiUpdateManager
    ''' <summary>
    ''' Compares an integer version read from a JSON feed at a URL with one kept in a JSON file
    ''' under the user's application data folder, and lists the feed's files that are newer than a
    ''' given version.
    ''' </summary>
    Public Class UpdateManager
        ''' <summary>
        ''' Shared, so every UpdateManager instance sends its requests through the one HttpClient.
        ''' </summary>
        Private Shared ReadOnly client As New HttpClient
        Private ReadOnly localVersionPath As String
        ''' <summary>
        ''' The cache belongs to the instance and is keyed by URL; only a read that deserializes
        ''' replaces it.
        ''' </summary>
        Private cachedFeedUrl As String
        Private cachedFeed As C_UpdateInfo

        Public Sub New(appName As String)
            Dim appDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName)
            ' Only the path is built here; the folder itself is created by SaveLocalVersion.
            localVersionPath = Path.Combine(appDataPath, "local_version.json")
        End Sub

        Public Async Function IsUpdateRequiredAsync(url As String) As Task(Of Boolean)
            ' An unreadable feed counts as version 0, so it never requires an update; with no
            ' local file (0) and a feed at 2 this gives True.
            Return Await GetOnlineVersionAsync(url) > GetLocalVersion()
        End Function

        Public Async Function GetOnlineVersionAsync(url As String) As Task(Of Integer)
            Dim feed = Await GetFeedAsync(url)
            Return If(feed Is Nothing, 0, feed.Version)
        End Function

        Public Function GetLocalVersion() As Integer
            ' A missing file counts as version 0, so any feed version above 0 is newer.
            If Not File.Exists(localVersionPath) Then
                Return 0
            End If
            Return JsonSerializer.Deserialize(Of C_UpdateInfo)(File.ReadAllText(localVersionPath)).Version
        End Function

        Public Async Function GetOnlineFiles(url As String, localVersion As Integer) As Task(Of ObservableCollection(Of C_UpdateFile))
            Dim feed = Await GetFeedAsync(url)
            Dim files = If(feed?.Files, New List(Of C_UpdateFile))
            ' The test is strictly greater, so with localVersion 1 a version-1 file is left out;
            ' files keep their feed order.
            Return New ObservableCollection(Of C_UpdateFile)(files.Where(Function(f) f.Version > localVersion))
        End Function

        Public Sub SaveLocalVersion(version As Integer)
            Directory.CreateDirectory(Path.GetDirectoryName(localVersionPath))
            ' Writes {"Version":n}, which GetLocalVersion reads back through C_UpdateInfo.Version.
            File.WriteAllText(localVersionPath, JsonSerializer.Serialize(New With {.Version = version}))
        End Sub

        ' A feed that cannot be fetched or read gives Nothing, which counts as no update.
        ' A feed read once is kept, so the version and the files come from the same document.
        Private Async Function GetFeedAsync(url As String) As Task(Of C_UpdateInfo)
            ' A different URL skips the cache, fetches again and replaces the cached feed.
            If cachedFeed IsNot Nothing AndAlso url = cachedFeedUrl Then
                Return cachedFeed
            End If
            Try
                cachedFeed = JsonSerializer.Deserialize(Of C_UpdateInfo)(Await client.GetStringAsync(url))
                cachedFeedUrl = url
                Return cachedFeed
            Catch ex As Exception
                ' Any exception, HTTP or JSON, becomes Nothing, and the feed cached before stays
                ' in place.
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
