Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Media
Imports UpdateManager
Imports UpdateManager.UpdateDetail

Partial Public Class MainWindow
    ''' <summary>
    ''' One client is reused for every download made by DownloadFileAsync.
    ''' </summary>
    Private ReadOnly client As New HttpClient
    Private appDataPath As String
    Private updateInfoPath As String
    Private localVersionPath As String
    Private appName As String
    Private appFileName As String
    Private UpdateURL As String
    Private installFolder As String
    ''' <summary>
    ''' Set only by WaitForApplicationToClose once the target executable has left the process list,
    ''' and BTN_Update_Click refuses to start until it is True.
    ''' </summary>
    Private appisClosed As Boolean = False
    ''' <summary>
    ''' Filled by CheckForUpdates and written as the new local version after a download pass with no
    ''' failed file; stays 0 when no update was found.
    ''' </summary>
    Private onlineVersion As Integer = 0


    ''' <summary>
    ''' Assigned only when an update is found; the click handler treats Nothing as nothing to
    ''' install.
    ''' </summary>
    Public Property UpdateFiles As ObservableCollection(Of C_UpdateFile)

    Public Sub New()
        Me.InitializeComponent()
        ' Making the window its own data context lets the XAML bind to UpdateFiles and the other
        ' public members.
        Me.DataContext = Me
    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim clp As New CommandLineParser()
        ' Missing arguments become empty strings through the If coalescing form, so the later
        ' checks only need IsNullOrEmpty.
        Dim app As String = If(clp.GetValue("app"), "")
        Dim folder As String = If(clp.GetValue("folder"), "")
        Dim url As String = If(clp.GetValue("url"), "")
        Dim appfile As String = If(clp.GetValue("appfile"), "")
        Console.WriteLine("App: " & app)
        Console.WriteLine("Folder: " & folder)
        Console.WriteLine("URL: " & url)
        Console.WriteLine("Appfile: " & appfile)
        Dim arguments As String() = Environment.GetCommandLineArgs
        Dim i As Integer
        For i = 0 To arguments.Length - 1
            Console.WriteLine("args({0}): {1}", i, arguments(i))
        Next

        ' The executable path built here is what the WMI process check compares against.
        appFileName = System.IO.Path.Combine(folder, appfile)
        appName = app
        TB_AppName.Text = "App:" & appName

        ' A per-application folder under roaming AppData, from which both JSON file paths are
        ' derived.
        appDataPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName)
        updateInfoPath = System.IO.Path.Combine(appDataPath, "updates.json")
        localVersionPath = System.IO.Path.Combine(appDataPath, "local_version.json")
        installFolder = folder
        TB_AppFolder.Text = "Installationsordner:" & installFolder


        UpdateURL = url
        ' These checks don't return early, so with several missing values the status text shows
        ' the last one checked, and the update check and the wait below still start.
        If String.IsNullOrEmpty(appName) Then

            txtStatus.Text = "Kein App-Name übergeben."
            ELStatus.Fill = Brushes.Red
            BTN_Update.IsEnabled = False
        End If
        If String.IsNullOrEmpty(UpdateURL) Then

            txtStatus.Text = "Kein Update-URL übergeben."
            ELStatus.Fill = Brushes.Red
            BTN_Update.IsEnabled = False
        End If
        If String.IsNullOrEmpty(installFolder) Then
            txtStatus.Text = "Kein Installationsordner übergeben."
            ELStatus.Fill = Brushes.Red
            BTN_Update.IsEnabled = False
        End If
        If String.IsNullOrEmpty(appfile) Then
            txtStatusApp.Text = "Kein App-File übergeben."
            ELStatusApp.Fill = Brushes.Red
            BTN_Update.IsEnabled = False
        End If


        ' Neither call is awaited, so the update check and the close-wait run side by side on the
        ' UI thread while the window stays responsive.
        CheckForUpdates()
        WaitForApplicationToClose(appFileName)

    End Sub
    ''' <summary>
    ''' Returns True only when no running process has exactly this executable path, ignoring case;
    ''' paths are compared as plain strings without normalization.
    ''' </summary>
    Private Function IsApplicationClosedWMI(applicationPath As String) As Boolean
        Try
            Using searcher As New Management.ManagementObjectSearcher("SELECT ExecutablePath FROM Win32_Process"), processes As Management.ManagementObjectCollection = searcher.Get()
                For Each obj As Management.ManagementObject In processes
                    Using obj
                        ' Processes whose path can't be read give Nothing here and are skipped.
                        Dim exePath As String = TryCast(obj("ExecutablePath"), String)
                        Debug.WriteLine($"Process Path: {exePath}") ' Ausgabe zur Fehlerdiagnose
                        If Not String.IsNullOrEmpty(exePath) AndAlso String.Equals(exePath, applicationPath, StringComparison.OrdinalIgnoreCase) Then
                            Return False
                        End If
                    End Using
                Next
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show($"Fehler beim Überprüfen des Anwendungsstatus (WMI): {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls once per second, after an initial one-second pause, until the executable is gone, then
    ''' marks appisClosed.
    ''' </summary>
    Private Async Function WaitForApplicationToClose(applicationPath As String) As Task
        Await Task.Delay(1000) ' Wartezeit von 1 Sekunde
        While Not IsApplicationClosedWMI(applicationPath)
            txtStatusApp.Text = "Warte darauf, dass die Anwendung geschlossen wird..."
            ELStatusApp.Fill = Brushes.Orange
            Await Task.Delay(1000) ' Wartezeit von 1 Sekunde
        End While
        txtStatusApp.Text = "Die Anwendung ist geschlossen."
        ELStatusApp.Fill = Brushes.Green
        appisClosed = True
    End Function

    ''' <summary>
    ''' An Async Sub lets Window_Loaded start it without waiting; labels and the file list are
    ''' filled as the remote answers arrive.
    ''' </summary>
    Private Async Sub CheckForUpdates()
        Await Task.Delay(1000) ' Wartezeit von 1 Sekunde
        Dim manager As New LokiUpdateManager.UpdateManager(appName)
        If Await manager.IsUpdateRequiredAsync(UpdateURL) Then
            ' Update erforderlich
            TB_UpdateStatus.Text = "Ein Update ist verfügbar."
            BTN_Update.IsEnabled = True
            onlineVersion = Await manager.GetOnlineVersionAsync(UpdateURL)
            Dim localVersion As Integer = manager.GetLocalVersion()
            TB_Online.Text = "Online Version: " & onlineVersion.ToString
            TB_Lokal.Text = "Lokale Version: " & localVersion.ToString
            ' The returned collection becomes both the list view source and the set of files the
            ' update button downloads.
            Me.UpdateFiles = Await manager.GetOnlineFiles(UpdateURL, localVersion)
            LV_Updates.ItemsSource = Me.UpdateFiles
            ELStatus.Fill = Brushes.Green
        Else
            ' Kein Update erforderlich
            TB_UpdateStatus.Text = "Die Anwendung ist auf dem neuesten Stand."
            BTN_Update.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Files are downloaded one after another; each item's Status brush turns yellow while in
    ''' progress, then green or red.
    ''' </summary>
    Private Async Sub BTN_Update_Click(sender As Object, e As RoutedEventArgs)
        'App muss geschlossen sein.
        If Me.UpdateFiles Is Nothing Then
            Exit Sub
        End If
        If Not appisClosed Then
            MsgBox("Bitte schließen Sie die Anwendung zuerst.")
            Exit Sub
        End If
        BTN_Update.IsEnabled = False
        Dim downloadErrors As Boolean = False
        For Each currentFile In UpdateFiles

            currentFile.Status = New SolidColorBrush(Colors.Yellow)
            ' The short delay yields to the dispatcher so the yellow status can render before the
            ' download begins.
            Await Task.Delay(100)
            Dim baseFolder As String = installFolder
            Dim targetFolder As String = System.IO.Path.Combine(installFolder, currentFile.DestinationPath)
            ' Destinations containing "%appdata%" are redirected under a LOKI folder in roaming
            ' AppData, which becomes the containment base; plain concatenation turns
            ' "%appdata%\cfg" into "...\LOKI\cfg" because the remainder keeps its leading
            ' backslash, and the match is case-sensitive.
            If currentFile.DestinationPath.Contains("%appdata%") Then
                baseFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LOKI")
                targetFolder = baseFolder & currentFile.DestinationPath.Replace("%appdata%", "")
            End If
            targetFolder = targetFolder.Replace("/", "\")

            Dim destinationPath As String = System.IO.Path.Combine(targetFolder, currentFile.FileName)
            ' Both the folder and the final file path must resolve inside the base folder; a
            ' destination such as "..\x" fails here, is marked red and counts as a download error.
            If Not IsInsideFolder(baseFolder, targetFolder) OrElse Not IsInsideFolder(baseFolder, destinationPath) Then
                currentFile.Status = New SolidColorBrush(Colors.Red)
                downloadErrors = True
                Continue For
            End If

            If Not System.IO.Directory.Exists(targetFolder) Then
                System.IO.Directory.CreateDirectory(targetFolder)
            End If

            ' Datei heruntergeladen wurde, speichern des Updates und Fehlermeldung ausgeben
            Dim downloadSuccess As Boolean = Await DownloadFileAsync(currentFile.DownloadURL, destinationPath)
            If downloadSuccess Then
                currentFile.Status = New SolidColorBrush(Colors.Green)
            Else
                currentFile.Status = New SolidColorBrush(Colors.Red)
                downloadErrors = True
            End If


        Next

        ' The local version is saved only when every file succeeded, so after any failure the next
        ' check still sees the update as pending.
        If downloadErrors Then
            MsgBox("Einige Dateien konnten nicht heruntergeladen werden.")
        Else
            Dim manager As New LokiUpdateManager.UpdateManager(appName)
            manager.SaveLocalVersion(onlineVersion)
            TB_UpdateStatus.Text = "Update erfolgreich."
        End If
        BTN_Update.IsEnabled = True




    End Sub


    ''' <summary>
    ''' Both paths are made absolute, collapsing ".." segments, and trailing separators are trimmed
    ''' before comparing. With base C:\App, C:\App\sub passes, C:\App\..\Other resolves to C:\Other
    ''' and fails, and C:\AppX fails because the prefix test appends a separator. Empty input means
    ''' the current directory; any path error yields False.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseFolder As String, candidatePath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim fullPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(candidatePath), ".", candidatePath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If String.Equals(fullPath, basePath, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return fullPath.StartsWith(basePath & Path.DirectorySeparatorChar.ToString(), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Streams the body into a sibling ".download" file and moves it over the destination only
    ''' after all streams are closed, so a failed download leaves the existing file untouched and
    ''' its partial temp file is deleted.
    ''' </summary>
    Private Async Function DownloadFileAsync(url As String, destinationPath As String) As Task(Of Boolean)
        ' Die aktuelle Datei wird erst nach vollständigem Download ersetzt.
        Dim downloadPath As String = destinationPath & ".download"
        Try
            ' ResponseHeadersRead returns once headers arrive, so the body is read in 8 KB chunks
            ' instead of buffered whole; a non-success status throws into the catch.
            Using response As HttpResponseMessage = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                ' Without a Content-Length header this is 0, which makes the progress value -1
                ' below.
                Dim totalBytes As Long = response.Content.Headers.ContentLength.GetValueOrDefault()
                Dim downloadedBytes As Long = 0
                Dim buffer(8192 - 1) As Byte

                ' The progress control is shared by all files and shows 0 to 100 for the current
                ' one.
                updateFile.Maximum = 100
                Directory.CreateDirectory(Path.GetDirectoryName(destinationPath))
                Using fileStream As New FileStream(downloadPath, FileMode.Create, FileAccess.Write, FileShare.None, buffer.Length, True)
                    Using contentStream As Stream = Await response.Content.ReadAsStreamAsync()
                        Dim bytesRead As Integer
                        Do
                            bytesRead = Await contentStream.ReadAsync(buffer, 0, buffer.Length)
                            If bytesRead = 0 Then Exit Do

                            Await fileStream.WriteAsync(buffer, 0, bytesRead)
                            downloadedBytes += bytesRead

                            ' Example: 4096 of 16384 bytes gives 409600 / 16384 = 25; multiplying
                            ' before dividing keeps precision, and the Long product holds large
                            ' sizes.
                            Dim percentage = If(totalBytes > 0, CInt((downloadedBytes * 100) / totalBytes), -1)
                            updateFile.Value = percentage
                        Loop
                    End Using
                End Using
            End Using
            ' Overwrite is enabled so an existing file of the same name is replaced.
            File.Move(downloadPath, destinationPath, True)
            Return True
        Catch ex As Exception
            If File.Exists(downloadPath) Then File.Delete(downloadPath)
            MessageBox.Show($"Fehler beim Herunterladen der Datei: {ex.Message}")
            Return False
        End Try
    End Function

End Class
