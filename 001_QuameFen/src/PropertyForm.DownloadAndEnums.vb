' Streams a file from a URL to disk with percent progress reporting, and declares enumerations the
' form uses. The download method creates the target folder and reads the response body in 8 KB
' chunks into an asynchronously opened file. It reports progress through a caller-supplied
' callback only when the whole percentage changes, and returns "Success" or an exception message
' instead of throwing.
Imports System.Windows
Imports System.IO
Imports System.IO.Compression
Imports MahApps.Metro.Controls
Imports System.Net.Http

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    Private Async Function DownloadWithProgressAsync(downloadUrl As String, destinationPath As String, progressCallback As Action(Of String, Integer)) As Task(Of String)
        Try
            ' Creating the folder first lets the FileStream below open the path with
            ' FileMode.Create, which also overwrites any existing file.
            Dim targetDirectory = Path.GetDirectoryName(destinationPath)
            If Not Directory.Exists(targetDirectory) Then
                Directory.CreateDirectory(targetDirectory)
            End If

            Using httpClient As New HttpClient()
                httpClient.DefaultRequestHeaders.Add("User-Agent", "FENREVEL-Config-App")
                httpClient.Timeout = TimeSpan.FromMinutes(30)

                ' ResponseHeadersRead returns once the headers arrive, so the body is streamed
                ' chunk by chunk instead of being buffered whole in memory.
                Using response As HttpResponseMessage = Await httpClient.GetAsync(downloadUrl, HttpCompletionOption.ResponseHeadersRead)
                    response.EnsureSuccessStatusCode()

                    ' ContentLength is Nothing when the server sends no length, and then no
                    ' progress is reported at all.
                    Dim totalBytes = response.Content.Headers.ContentLength
                    Dim bytesRead As Long = 0
                    Dim buffer(8191) As Byte
                    Dim read As Integer
                    ' Starting at -1 guarantees that the first computed percentage, even 0, is
                    ' reported.
                    Dim lastProgress As Integer = -1

                    Using contentStream As Stream = Await response.Content.ReadAsStreamAsync()
                        Using fileStream As New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None, 8192, True)
                            Do
                                read = Await contentStream.ReadAsync(buffer, 0, buffer.Length)
                                If read > 0 Then
                                    Await fileStream.WriteAsync(buffer, 0, read)
                                    bytesRead += read

                                    If totalBytes.HasValue AndAlso totalBytes.Value > 0 Then
                                        ' For example, 1,500 of 4,000 bytes gives 150000 / 4000 =
                                        ' 37.5, which CInt rounds to 38.
                                        Dim progress = CInt((bytesRead * 100) / totalBytes.Value)
                                        ' Reporting only on change limits callbacks to one per
                                        ' whole percent, however many chunks arrive.
                                        If progress <> lastProgress Then
                                            lastProgress = progress
                                            progressCallback("Downloading " & Path.GetFileName(destinationPath), progress)
                                        End If
                                    End If
                                End If
                            Loop While read > 0
                        End Using
                    End Using
                End Using
            End Using
            Return "Success"
        Catch ex As Exception
            ' HTTP error statuses, the 30-minute timeout and I/O errors all end here, and any
            ' partially written file stays on disk.
            Return ex.Message
        End Try
    End Function

    Public Enum ConfigType
        None = 0
        Tags = 1
        Drivers = 2
        DataLogging = 3
        AlarmLogging = 4
        AlarmNotification = 5
        AlarmAndEvents = 6
        Reports = 7
        Recipe = 8
        LiveDataCloud = 9
        UDPBraodcast = 10
        UDPReceive = 11
        Security = 12
        Users = 13
        Options = 14
        SystemStatus = 15
        SystemErrors = 16
        License = 17
        ContainerHostLicense = 18
        DataRoute = 19
        QuickStart = 20
    End Enum

    ''' <summary>
    ''' The values are not contiguous, so casting any other integer produces an unnamed value.
    ''' </summary>
    Private Enum SecTagsType
        Tags = 0
        TrendHistory = 6
        AlarmGroups = 10
    End Enum

    Public Enum DataTypeTypes
        DoubleFloatData = 0
        BooleanData = 1
        IntegerData = 2
        StringData = 3
        DateTimeData = 4
        SingleFloatData = 5
        LongInteger = 6
        ShortInteger = 7
        SByteInteger = 8
    End Enum


End Class
