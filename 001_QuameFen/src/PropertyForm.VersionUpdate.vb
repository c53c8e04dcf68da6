' Updates the engine that the selected node runs. After checking the maintenance flag and
' administrator rights and getting the user's consent, it asks the engine for its version,
' platform and processor type. It uses a protobuf request when it can and an object-array request
' otherwise. From these answers it picks the server folders, reads two version lists from the
' download server and uses CompareVersionNumbers to find the newest entry in each. It then builds
' local download paths, checks them with IsPathInsideDirectory and creates the folders. It sets
' the two m_Download…ZipSubDirectory fields and awaits PerformUpdateAsync while the status timer
' is paused.
Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Media
Imports System.Math
Imports System.ServiceModel
Imports FENREVEL_DriverLibrary
Imports System.Security.Permissions
Imports System.Security.Principal
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it. Everything before the single Await
    ''' runs synchronously on the caller's thread, including both blocking DownloadString calls and
    ''' the one-second Thread.Sleep.
    ''' </summary>
    Private Async Sub UpdateFENREVELVersion()

        ' PropValue is used directly as a Boolean here. When it is True, the user sees the
        ' message, SendDemoRequest is called, and nothing else in the update runs.
        If m_controls("MaintenanceExpired").Prop.PropValue Then
            MessageBox.Show("Maintenance needs to be current to update FENREVEL." & vbNewLine & "Click Update Maintenance Button or visit the following." & vbNewLine & OEM_License_Key_Generation_Web_Page, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            SendDemoRequest()
            Exit Sub
        End If

        ' The administrator check comes before any prompt or network call, so a non-admin session
        ' stops here without asking the user anything.
        Dim id = WindowsIdentity.GetCurrent
        Dim principal = New WindowsPrincipal(id)
        If principal.IsInRole(WindowsBuiltInRole.Administrator) Then
            Console.WriteLine("Running as Admin")
        Else
            MessageBox.Show("The Configure application needs to be running in Adminstrator mode." & vbNewLine & "Please close this application and Run As Adminstrator.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Credentials are read before the user confirms. Only the protobuf version request below
        ' uses them, through u.User and u.PasswordEncrypted.
        Dim u = GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Only a Yes answer continues. No returns at once, with no state changed.
        If MessageBox.Show("Are you sure you wish to update FENREVEL?" & vbNewLine & vbNewLine & "The FENREVEL Engine will be stopped and data will not be collected during update process." & vbNewLine & "Save all of your work before proceeding." & vbNewLine & "This Configure application if running locally and other FENREVEL applications will be closed.", "Update FENREVEL Version", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

            Try
                ' Base address of the download server. Both version lists, the engine packages and
                ' the update packages are all fetched by appending relative paths to it.
                Dim s As String = "https://filedownloads.vendor.example/"
                Dim FENREVEL_Window_Core As String
                Dim FENREVEL_Linux_Update As String
                Dim NewestWebPath As String
                Dim CurrentVersion As String
                Dim WinOS As Boolean
                Dim IsNetCore As Boolean
                Dim LinuxOS As Boolean
                Dim newestUpdateWebPath As String

                ' This default stays in place unless a version reply supplies a processor type.
                ' Any value other than "arm" or "arm64" selects the generic Linux folders further
                ' down.
                Dim FENREVELProcessorType As String = "x64"

                ' This flag is set to True by a reply version below 1, by any exception in the
                ' protobuf request, or by not trying protobuf at all. In each of those cases the
                ' object-array request below runs instead.
                Dim VersionCheckFailed As Boolean = False

                Dim NewestMajor As Integer
                Dim NewestMinor As Integer
                Dim NewestBuild As Integer

                ' Because this uses And rather than AndAlso, UseProtobuf is called even when the
                ' stored version is below 300. Both conditions must be true for the protobuf
                ' request to be tried.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                    Try
                        'FENREVEL Version
                        Dim mbbuff As New MemoryStream
                        Dim cmdNum As Integer = 6

                        ' The command payload is serialized on its own. It is then carried inside
                        ' the packet as DataAsBytes, so the packet itself is serialized
                        ' separately.
                        ProtoBuf.Serializer.Serialize(Of Integer)(mbbuff, cmdNum)

                        Dim databuff As Byte()
                        databuff = mbbuff.ToArray

                        Dim ms As New MemoryStream
                        Dim qsend As New FENREVELPacket
                        ' When a remote host name is selected, the request is sent as a V2 packet
                        ' naming that host. Otherwise a V1 packet is used.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            qsend.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            qsend.LDCMode = LinkedDatabaseClientType.LDUseHostForDatabase
                            qsend.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            qsend.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        qsend.CommandNumber = command.GetFENREVELVersion
                        qsend.DataAsBytes = databuff
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, qsend)

                        Dim ByteArray As Byte() = ms.ToArray

                        ' The last argument is True only when a remote host is selected. The bytes
                        ' that come back are read as a Response_GetVersion_6.
                        ByteArray = m_OPCWCF.SecureFENREVELProtobuf(ByteArray, u.User, u.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim r As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(ByteArray))

                        If r.FENREVELVersion < 1 Then
                            VersionCheckFailed = True
                        Else
                            ' Storing the reported version means later calls use it for the >= 300
                            ' test, so an engine that reports 300 or more is asked through
                            ' protobuf the next time.
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = r.FENREVELVersion
                            IsNetCore = r.IsNetCore
                            WinOS = r.WinOS
                            LinuxOS = r.LinuxOS
                            CurrentVersion = r.AssemblyVersion
                            FENREVELProcessorType = r.ProcessorType

                        End If

                    Catch ex As Exception
                        VersionCheckFailed = True

                    End Try

                Else
                    ' If the stored version is below 300 or protobuf is not in use, the code goes
                    ' straight to the object-array request.
                    VersionCheckFailed = True

                End If

                If VersionCheckFailed Then


                    ' This starts as a three-element array for the local case. The remote case
                    ' replaces it with a six-element array. osb wraps the single argument that
                    ' both forms send.
                    Dim v() As Object = New Object(2) {}

                    Dim osb() As Object = New Object(0) {}
                    osb(0) = 6

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        v = New Object(5) {}
                        v(0) = 2
                        v(1) = 1
                        v(2) = m_RemoteSCADAHostNameSelected
                        v(3) = ""
                        v(4) = "GetVersion"
                        v(5) = osb
                    Else
                        v(0) = 1 'LocalHost
                        v(1) = "GetVersion"
                        v(2) = osb
                    End If

                    ' The object array is converted to bytes, passed through SecureWelreZo, and
                    ' the returned bytes are converted back to an object array. Results(0)
                    ' overwrites the stored version number.
                    Dim Results() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(v)))

                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Results(0)
                    IsNetCore = Results(1)


                    ' Replies are read by their length. With four or more items the OS flags are
                    ' set, with five or more the version string is set, and with seven or more the
                    ' processor type is set. For example, a five-item reply sets the OS flags and
                    ' CurrentVersion but keeps "x64".
                    If Results.GetLength(0) > 3 Then

                        WinOS = Results(2)
                        LinuxOS = Results(3)

                    End If

                    If Results.GetLength(0) > 4 Then
                        CurrentVersion = Results(4)
                    End If

                    If Results.GetLength(0) > 6 Then
                        FENREVELProcessorType = Results(6)
                    End If

                End If


                ' LinuxOS takes precedence. On every platform, FENREVEL_Window_Core receives the
                ' engine package folder and FENREVEL_Linux_Update receives the update package
                ' folder. For example, Linux on "arm64" gives "linux-arm64/" and
                ' "linux-arm64-update/".
                If LinuxOS Then
                    If FENREVELProcessorType = "arm" Then
                        FENREVEL_Window_Core = "linux-arm/"
                        FENREVEL_Linux_Update = "linux-arm-update/"
                    ElseIf FENREVELProcessorType = "arm64" Then
                        FENREVEL_Window_Core = "linux-arm64/"
                        FENREVEL_Linux_Update = "linux-arm64-update/"
                    Else
                        FENREVEL_Window_Core = "linux/"
                        FENREVEL_Linux_Update = "linux-update/"

                    End If


                Else
                    If IsNetCore Then
                        FENREVEL_Window_Core = "win-core/"
                        FENREVEL_Linux_Update = "win-core-update/"
                    Else
                        FENREVEL_Window_Core = "windows/"
                        FENREVEL_Linux_Update = "windows-update/"
                    End If
                End If


                NewestWebPath = ""
                Dim DotNetIdx As String = ""
                newestUpdateWebPath = ""

                Try

                    Dim client As New WebClient
                    ' The protocol is set on ServicePointManager, which applies to the whole
                    ' process. The second WebClient below does not set it again and relies on this
                    ' assignment.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    client.Headers.Add("User-Agent: FENREVEL-Config-App")
                    Dim fl As String
                    fl = client.DownloadString(s & "fenrevel-versions.txt")

                    ' An empty reply is reported as the server being unreachable, and the update
                    ' stops before anything is downloaded.
                    If fl = "" Then

                        MessageBox.Show("Could not access download server from Internet." & vbNewLine & vbNewLine & "If you do not have an Internet connection you can download the latest setup from another computer and perform a manual update." & vbNewLine & "Contact " & OEM_Support_Email & " for assistance if required.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    ' Only CRLF separates lines, and RemoveEmptyEntries drops blank lines. A reply
                    ' made only of line breaks therefore gives an empty list, so lst(lst.Count -
                    ' 1) throws and the catch below reports the error.
                    Dim lst As List(Of String) = fl.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList

                    ' The list is sorted in ascending order, so the last element is the newest.
                    ' For example, "V9.1.1" and "V10.0.0" sort so that "V10.0.0" is last.
                    lst.Sort(AddressOf CompareVersionNumbers)

                    NewestWebPath = lst(lst.Count - 1)
                    ' DotNetIdx keeps the entry as listed, including any leading V, and is used
                    ' for the engine folder names. NewestWebPath loses the V so that it can be
                    ' split and shown to the user.
                    DotNetIdx = NewestWebPath

                    If NewestWebPath.StartsWith("V") Then
                        NewestWebPath = NewestWebPath.Remove(0, 1)
                    End If

                    ' Exactly three dotted parts are accepted. For example, "V10.02.0005" becomes
                    ' "10.02.0005" and parses as major 10, minor 2 and build 5.
                    Dim NewestParts() As String = NewestWebPath.Split("."c)
                    Dim CurrentParts() As String = CurrentVersion.Split("."c)

                    If NewestParts.Length <> 3 Then
                        MessageBox.Show("Download Server package folder path is invalid" & vbNewLine & "Format should be V00.00.0000" & vbNewLine & "Folder returned is " & NewestWebPath, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    Try
                        NewestMajor = Convert.ToInt32(NewestParts(0))
                        NewestMinor = Convert.ToInt32(NewestParts(1))
                        NewestBuild = Convert.ToInt32(NewestParts(2))
                    Catch ex As Exception
                        If NewestParts.Length <> 3 Then
                            MessageBox.Show("Download Server package folder path is invalid" & vbNewLine & "Format should be V00.00.0000" & vbNewLine & "Folder returned is " & NewestWebPath, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End Try

                    Dim CurrentMajor As Integer = Convert.ToInt32(CurrentParts(0))
                    Dim CurrentMinor As Integer = Convert.ToInt32(CurrentParts(1))
                    Dim CurrentBuild As Integer = Convert.ToInt32(CurrentParts(3))

                    ' When the numbers match, the user can still choose to reinstall. When they
                    ' differ, the code continues without asking here.
                    If CurrentMajor = NewestMajor And CurrentMinor = NewestMinor And CurrentBuild = NewestBuild Then
                        If Not MessageBox.Show("FENREVEL is already latest version " & CurrentVersion & "." & vbNewLine & vbNewLine & "Continue with update?.", "FENREVEL Already Running Latest Version", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                            Exit Sub
                        End If
                    End If

                Catch ex As Exception

                    MessageBox.Show("Could not access download server from Internet." & vbNewLine & vbNewLine & "If you do not have an Internet connection you can download the latest setup from another computer and perform a manual update." & vbNewLine & "Contact " & OEM_Support_Email & " for assistance if required." & vbNewLine & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                    Exit Sub

                End Try

                Try

                    Dim client As New WebClient
                    client.Headers.Add("User-Agent: FENREVEL-Config-App")
                    Dim fl As String
                    ' This list is read the same way as the first, but its newest entry is chosen
                    ' on its own. The update package folder can therefore name a different version
                    ' than the engine package folder.
                    fl = client.DownloadString(s & "fenrevel-update-versions.txt")
                    If fl = "" Then

                        MessageBox.Show("Could not access download server from Internet." & vbNewLine & vbNewLine & "If you do not have an Internet connection you can download the latest setup from another computer and perform a manual update." & vbNewLine & "Contact " & OEM_Support_Email & " for assistance if required.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    Dim lst As List(Of String) = fl.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList

                    lst.Sort(AddressOf CompareVersionNumbers)

                    ' Any failure here shows an error and stops, so the update zip paths below
                    ' are always built with a version folder.
                    newestUpdateWebPath = lst(lst.Count - 1)

                Catch ex As Exception

                    MessageBox.Show("Could not access download server from Internet." & vbNewLine & vbNewLine & "If you do not have an Internet connection you can download the latest setup from another computer and perform a manual update." & vbNewLine & "Contact " & OEM_Support_Email & " for assistance if required." & vbNewLine & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                    Exit Sub

                End Try


                ' This is the last point where the user can cancel. Nothing has been downloaded,
                ' no folder has been created, and the timer is still running.
                If MessageBox.Show("FENREVEL version " & CurrentVersion & " will be updated to version " & NewestWebPath & vbNewLine & vbNewLine & "The FENREVEL Engine will be stopped and data will not be collected during update process." & vbNewLine & vbNewLine & "Select Yes to proceed with update.  Select No to cancel.", "Proceed with Update", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

                    MessageBox.Show("Close all web browsers to update UI Engine.", "Important", MessageBoxButton.OK, MessageBoxImage.Exclamation)

                    Dim CanUpdateStatus As Boolean = False
                    Dim UpdateStatusProp As FENREVELProp

                    ' UpdateStatus is optional. If the lookup throws, CanUpdateStatus stays False
                    ' and every later status write is skipped.
                    Try
                        UpdateStatusProp = m_controls.Item("UpdateStatus")
                        CanUpdateStatus = True
                    Catch

                    End Try

                    If CanUpdateStatus Then

                        ' This lookup is not guarded. If it throws, the outer catch reports the
                        ' error and the update stops before any folder is created.
                        Dim versionUpdateProp = m_controls.Item("VersionUpdate")
                        versionUpdateProp.Prop.PropValue = True
                        versionUpdateProp.Refresh()

                        UpdateStatusProp.Foreground = Brushes.Red
                        UpdateStatusProp.Prop.PropValue = "*** Do not close Configure application during update process. ***" & vbNewLine & "Downloading latest version from FENREVEL File Server." & vbNewLine & "*** Please wait. ***"
                        UpdateStatusProp.Refresh()
                        System.Threading.Thread.Sleep(1000)
                    End If

                    Dim ZipToDownloadUpdate As String

                    Dim ZipToDownloadEngine As String


                    ' The package file names follow the same precedence as the folder choice
                    ' above: Linux by processor type first, then .NET Core or classic Windows.
                    If LinuxOS Then
                        If FENREVELProcessorType = "arm" Then
                            ZipToDownloadUpdate = "fenrevel-update-linux-arm.zip"
                            ZipToDownloadEngine = "fenrevel-linux-arm.zip"

                        ElseIf FENREVELProcessorType = "arm64" Then
                            ZipToDownloadUpdate = "fenrevel-update-linux-arm64.zip"
                            ZipToDownloadEngine = "fenrevel-linux-arm64.zip"

                        Else
                            ZipToDownloadUpdate = "fenrevel-update-linux.zip"
                            ZipToDownloadEngine = "fenrevel-linux.zip"

                        End If


                    Else

                        If IsNetCore Then
                            ZipToDownloadUpdate = "fenrevel-update-win.zip"
                            ZipToDownloadEngine = "fenrevel-win.zip"
                        Else
                            ZipToDownloadUpdate = "fenrevel-update-windows.zip"
                            ZipToDownloadEngine = "fenrevel-windows.zip"
                        End If

                    End If

                    ' Strips the four characters of ".zip". For example, "fenrevel-win.zip" becomes
                    ' "fenrevel-win".
                    m_DownloadFENREVELUpdateZipSubDirectory = ZipToDownloadUpdate.Remove(ZipToDownloadUpdate.Length - 4)
                    m_DownloadFENREVELEngineZipSubDirectory = ZipToDownloadEngine.Remove(ZipToDownloadEngine.Length - 4)

                    ' BaseDirectory ends with a separator. Dropping that separator and cutting at
                    ' the last one leaves the parent folder. For example, "C:\App\Config\" becomes
                    ' "C:\App\", so downloads go to "C:\App\FENREVELDownloads". When there is no
                    ' separator, the path is kept whole.
                    Dim CurrentPath As String = System.AppDomain.CurrentDomain.BaseDirectory
                    CurrentPath = CurrentPath.Remove(CurrentPath.Length - 1)
                    Dim i As Integer = CurrentPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar)

                    If i > -1 Then
                        CurrentPath = CurrentPath.Remove(i)
                    End If

                    CurrentPath = CurrentPath & System.IO.Path.DirectorySeparatorChar
                    Dim DownloadSubDir = "FENREVELDownloads"
                    ' The update paths use the update list's entry. For example, "V10.02.0005" on
                    ' Linux "arm" gives s &
                    ' "linux-arm-update/V10.02.0005/fenrevel-update-linux-arm.zip".
                    Dim destLocalDirectoryUpdate As String = CurrentPath & DownloadSubDir & System.IO.Path.DirectorySeparatorChar & newestUpdateWebPath
                    Dim DownloadPathUpdate As String = s & FENREVEL_Linux_Update & newestUpdateWebPath & "/" & ZipToDownloadUpdate
                    Dim ZipLocalPathUpdate As String = destLocalDirectoryUpdate & System.IO.Path.DirectorySeparatorChar & ZipToDownloadUpdate

                    ' For example, the entry "V10.02.0005" on a .NET Core Windows host gives the
                    ' URL s & "win-core/V10.02.0005/fenrevel-win.zip" and the local folder
                    ' ...\FENREVELDownloads\V10.02.0005.
                    Dim destLocalDirectoryEngine As String = CurrentPath & DownloadSubDir & System.IO.Path.DirectorySeparatorChar & DotNetIdx
                    Dim DownloadPathEngine As String = s & FENREVEL_Window_Core & DotNetIdx & "/" & ZipToDownloadEngine
                    Dim ZipLocalPathEngine As String = destLocalDirectoryEngine & System.IO.Path.DirectorySeparatorChar & ZipToDownloadEngine

                    Dim downloadsBase As String = CurrentPath & DownloadSubDir
                    ' Both local zip paths must resolve under the downloads folder. For example, a
                    ' list entry of "..\x" would resolve to a path beside FENREVELDownloads and is
                    ' rejected before any folder is created.
                    If Not IsPathInsideDirectory(downloadsBase, ZipLocalPathUpdate) OrElse Not IsPathInsideDirectory(downloadsBase, ZipLocalPathEngine) Then
                        MessageBox.Show("Download Server package folder path is invalid" & vbNewLine & "Folder returned is " & NewestWebPath, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        If CanUpdateStatus Then
                            UpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Download Server package folder path is invalid." & vbNewLine
                            UpdateStatusProp.Refresh()
                        End If
                        Exit Sub
                    End If

                    ' The folder is created only when it is missing, and its existence is checked
                    ' again afterwards. A missing folder and a thrown exception both produce the
                    ' same message and status text, and the update stops before any download.
                    If Not Directory.Exists(destLocalDirectoryUpdate) Then

                        Try
                            Directory.CreateDirectory(destLocalDirectoryUpdate)
                            If Not Directory.Exists(destLocalDirectoryUpdate) Then

                                MessageBox.Show("Directory " & destLocalDirectoryUpdate & " could not be created for download.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                If CanUpdateStatus Then
                                    UpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Directory " & destLocalDirectoryUpdate & " could not be created for download." & vbNewLine
                                    UpdateStatusProp.Refresh()
                                End If
                                Exit Sub

                            End If


                        Catch
                            MessageBox.Show("Directory " & destLocalDirectoryUpdate & " could not be created for download.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            If CanUpdateStatus Then
                                UpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Directory " & destLocalDirectoryUpdate & " could not be created for download." & vbNewLine
                                UpdateStatusProp.Refresh()
                            End If

                            Exit Sub

                        End Try
                    End If


                    ' When both lists name the same version, this is the same folder as the update
                    ' folder, so it already exists and this block is skipped.
                    If Not Directory.Exists(destLocalDirectoryEngine) Then

                        Try
                            Directory.CreateDirectory(destLocalDirectoryEngine)
                            If Not Directory.Exists(destLocalDirectoryEngine) Then

                                MessageBox.Show("Directory " & destLocalDirectoryEngine & " could not be created for download.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                If CanUpdateStatus Then
                                    UpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Directory " & destLocalDirectoryEngine & " could not be created for download." & vbNewLine
                                    UpdateStatusProp.Refresh()
                                End If
                                Exit Sub

                            End If

                        Catch
                            MessageBox.Show("Directory " & destLocalDirectoryEngine & " could not be created for download.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            If CanUpdateStatus Then
                                UpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Directory " & destLocalDirectoryEngine & " could not be created for download." & vbNewLine
                                UpdateStatusProp.Refresh()
                            End If

                            Exit Sub

                        End Try
                    End If


                    ' The status timer is off while the download and install run. Finally turns it
                    ' back on even when PerformUpdateAsync throws, and that exception then reaches
                    ' the outer catch.
                    TimerGetSystemStatus.Enabled = False

                    Try

                        ' The two sub-directory names are both stored in the fields above and
                        ' passed as arguments here.
                        Await PerformUpdateAsync(destLocalDirectoryUpdate, DownloadPathUpdate, ZipLocalPathUpdate, destLocalDirectoryEngine, DownloadPathEngine, ZipLocalPathEngine, m_DownloadFENREVELEngineZipSubDirectory, m_DownloadFENREVELUpdateZipSubDirectory)

                    Finally

                        TimerGetSystemStatus.Enabled = True

                    End Try


                End If

            Catch ex As Exception

                ' This is the last handler for any failure above that was not caught earlier. The
                ' status write is in its own Try because the UpdateStatus control may be absent.
                MessageBox.Show("Error updating " & OEM_Short_Product_Name & " Engine." & vbNewLine & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                Try
                    Dim lUpdateStatusProp = m_controls.Item("UpdateStatus")

                    lUpdateStatusProp.Prop.PropValue = "*** Error ***" & vbNewLine & "Error updating " & OEM_Short_Product_Name & " Engine." & vbNewLine & ex.Message & vbNewLine
                    lUpdateStatusProp.Refresh()

                Catch
                End Try

            End Try

        End If

    End Sub

    ' Orders version lines by their numbers (a leading V ignored), so V10.0.0 comes after V9.1.1;
    ' lines that are not version numbers compare as text.
    Private Shared Function CompareVersionNumbers(x As String, y As String) As Integer
        ' TrimStart removes every leading V. Version.TryParse needs two to four parts, so an entry
        ' such as "V10" falls back to a culture-aware text comparison. Because of AndAlso, y is
        ' parsed only when x parses.
        Dim vx As Version = Nothing, vy As Version = Nothing
        Return If(Version.TryParse(x.TrimStart("V"c), vx) AndAlso Version.TryParse(y.TrimStart("V"c), vy), vx.CompareTo(vy), String.Compare(x, y))
    End Function

    Private Shared Function IsPathInsideDirectory(baseDirectory As String, candidatePath As String) As Boolean
        ' The trailing separator is added so a sibling such as "FENREVELDownloads2" cannot pass the
        ' prefix test for "FENREVELDownloads". GetFullPath collapses ".." segments before the
        ' comparison, and the comparison ignores case.
        Dim fullBase As String = System.IO.Path.GetFullPath(baseDirectory).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves relative paths against the current directory.
        Dim fullCandidate As String = System.IO.Path.GetFullPath(candidatePath)
        ' For example, with a base of "C:\App\FENREVELDownloads", the candidate
        ' "C:\App\FENREVELDownloads\..\x.zip" becomes "C:\App\x.zip" and returns False.
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
