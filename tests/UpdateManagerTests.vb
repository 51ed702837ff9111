Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports UpdateManager
Imports Xunit

Public Class UpdateManagerTests
    ''' <summary>
    ''' Only the second file sets DestinationPath, so the first keeps the "" default.
    ''' </summary>
    Private Const Feed As String = "{""Version"": 2, ""Files"": [" &
        "{""Version"": 1, ""FileName"": ""Demo.exe"", ""DownloadURL"": ""http://127.0.0.1/files/Demo.exe""}, " &
        "{""Version"": 2, ""FileName"": ""settings.json"", ""DestinationPath"": ""%appdata%/Demo"", ""DownloadURL"": ""http://127.0.0.1/files/settings.json""}]}"

    <Fact>
    Public Async Function ChecksFeedAgainstLocalVersion() As Task
        ' Port 0 lets the system pick a free port, which is read and released so HttpListener can
        ' bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim url = $"http://127.0.0.1:{port}/update.json"
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        ' Not awaited: the loop answers every request, whatever its path, with the same feed until
        ' the listener stops.
        Task.Run(Async Function()
                     While listener.IsListening
                         Dim context = Await listener.GetContextAsync()
                         Dim body = Encoding.UTF8.GetBytes(Feed)
                         Await context.Response.OutputStream.WriteAsync(body, 0, body.Length)
                         context.Response.Close()
                     End While
                 End Function)
        ' A unique name keeps this test's version file apart from any other and lets the cleanup
        ' delete it.
        Dim appName = "UpdaterTest_" & Guid.NewGuid().ToString("N")
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName)
        Try
            Dim manager As New LokiUpdateManager.UpdateManager(appName)
            Assert.Equal(0, manager.GetLocalVersion())
            Assert.True(Await manager.IsUpdateRequiredAsync(url))
            Assert.Equal(2, Await manager.GetOnlineVersionAsync(url))

            ' With local version 1, only the version-2 file passes the strictly-greater filter.
            Dim files = Await manager.GetOnlineFiles(url, 1)
            Dim only = Assert.Single(files)
            Assert.Equal("settings.json", only.FileName)
            Assert.Equal("%appdata%/Demo", only.DestinationPath)
            ' With local version 0 both files return in feed order, and the first one has no
            ' DestinationPath in the feed.
            Assert.Equal("", (Await manager.GetOnlineFiles(url, 0))(0).DestinationPath)

            manager.SaveLocalVersion(2)
            ' A new instance has no cache, so this reads the saved file from disk.
            Assert.Equal(2, New LokiUpdateManager.UpdateManager(appName).GetLocalVersion())
            ' Local 2 equals the feed's 2, which is not greater.
            Assert.False(Await manager.IsUpdateRequiredAsync(url))
            ' The empty URL misses the cache and the fetch fails, so the feed counts as 0.
            Assert.False(Await manager.IsUpdateRequiredAsync(""))
        Finally
            listener.Stop()
            If Directory.Exists(appData) Then Directory.Delete(appData, True)
        End Try
    End Function
End Class
