' Event handlers on PropertyForm that load and save UDP broadcast configuration files on the
' selected engine service and register a UDP receive port there. Each handler first checks that a
' service proxy exists, then picks a wire format from the service version: a protobuf
' FENREVELPacket carrying a command number (version 300 and up with UseProtobuf), or else a nested
' object array packed by ClassByteConvert and sent through SecureWelreZo. When a remote SCADA host
' name is selected, requests are tagged for that host instead of the main plugin. Load and save
' clear PromptForSaveChanges on success and adding a port sets it. Service exceptions call
' SetAsOffline, and each handler ends by refreshing the view through SecureGetUDPBroadcast or
' SecureGetUDPReceive.
Imports System.Windows
Imports OPCAutomation
Imports System.Runtime.InteropServices
Imports System.IO
Imports Xceed.Wpf.Toolkit
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports Microsoft.Win32
Imports FENREVEL_RemoteSCADAInterfaceAccess
Imports FENREVEL_RemoteSCADAInterface
Imports System.Net.Mail
Imports Microsoft.Win32.TaskScheduler
Imports System.ServiceProcess
Imports System.Configuration
Imports FENREVEL_OPC_UA_Client
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Windows.Controls
Imports System.Net.Sockets

Partial Public Class PropertyForm
    Inherits Control

#Region "UDP Broadcast Functions"
    ''' <summary>
    ''' Runs in four stages: fetch the service's last used path to seed a file picker, let the user
    ''' pick a file, ask the service to load it, then report the result and refresh the broadcast
    ''' view. The file is read by the service, not by this process, so only the path name crosses
    ''' the wire.
    ''' </summary>
    Private Sub LoadUDPBroacastConfiguration(sender As Object, e As EventArgs)
        ' Without a proxy none of the version checks or requests below could run, so the handler
        ' stops here.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ' This local dialog is only used when the version test further down rules out the
            ' remote file browser.
            Dim OpenFileDialogFENREVEL = New Microsoft.Win32.OpenFileDialog()
            OpenFileDialogFENREVEL.FileName = ""
            OpenFileDialogFENREVEL.Filter = "UDP Broadcast Files | *.UDPBroadcast"

            ' Answering No exits before any request is sent, so the service keeps its current
            ' configuration untouched.
            If PromptForSaveChanges Then
                Dim dlgResult = Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If Not dlgResult.Equals(System.Windows.MessageBoxResult.Yes) Then
                    Exit Sub
                End If
            End If
            ' The unsaved flag is cleared only after the service reports that the file was loaded.
            Dim FileNameFormConfiguration = ""
            Dim SelectedFileName = ""
            ' These network credentials authenticate the transport call itself. The payload
            ' credentials are fetched separately later and may differ when a remote SCADA host is
            ' involved.
            Dim ClassUserAndPassword As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' Below version 128 no last-path request is made, so FileNameFormConfiguration stays
            ' empty and the picker opens with no preset name.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' And is not short-circuiting, so UseProtobuf is read even when the version is
                    ' too low; this is harmless because m_OPCWCF was checked above.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim ms As New MemoryStream
                        Dim ack As New FENREVELPacket()
                        ' An empty host name routes the packet to the main plugin. Any other value
                        ' marks it as a remote request forwarded to that host.
                        If m_RemoteSCADAHostNameSelected = "" Then
                            ack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        Else
                            ack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            ack.LDCMode = LDC_Handling_Modes.Remote_Request
                            ack.LDCHost = m_RemoteSCADAHostNameSelected
                        End If
                        ' The last-path request carries no payload, only the command number, so
                        ' DataAsBytes is left unset.
                        ack.CommandNumber = 132
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, ack)
                        Dim packet = ms.ToArray()
                        ' The final argument tells the service whether the packet must be
                        ' forwarded to a remote host. It is derived from the same host-name test
                        ' used for the packet version.
                        Dim msAlg = m_OPCWCF.SecureFENREVELProtobuf(packet, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim msOut As New MemoryStream(msAlg)
                        ' The reply is a single protobuf string holding the last used file path.
                        FileNameFormConfiguration = ProtoBuf.Serializer.Deserialize(Of String)(msOut)
                    Else
                        ' Legacy format: the remote form prefixes the method name with routing
                        ' values and the host name, while the local form starts directly after one
                        ' leading value. Element 0 of the decoded reply is taken as the path.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FileNameFormConfiguration = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedUDPBroadcastConfigurationFilePath"}})))(0)
                        Else
                            FileNameFormConfiguration = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LastUsedUDPBroadcastConfigurationFilePath"}})))(0)
                        End If
                    End If
                Catch ex As Exception
                    ' A failure here only marks the connection offline. The picker still opens,
                    ' with an empty preset name.
                    SetAsOffline()
                End Try
            End If

            Dim fileLoaded As Boolean = False
            ' Chooses the service-side browser when the version is 310 or more, or when it is 257
            ' or more and the target is not the local machine. For example, version 300 on
            ' localhost with no remote host uses the local dialog, while version 300 against
            ' another node uses the remote browser.
            If m_LastSelectedWelreZoVersion >= 310 _
                Or (m_LastSelectedWelreZoVersion >= 257 _
                And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
                Dim LoadPath() = {".UDPBroadcast"}
                ' The False argument opens the browser in load mode; the save handler passes True.
                Dim fileBrowser = New QuameFen.FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, FileNameFormConfiguration, LoadPath, False, m_IsLinuxOS)
                ' From version 310 the browser is limited to listing files, which the 257–309
                ' range does not get.
                If m_LastSelectedWelreZoVersion >= 310 Then
                    fileBrowser.BrowseFilesOnly()
                End If

                Dim Result = fileBrowser.ShowDialog
                If Result.Value Then
                    fileLoaded = True
                    ' The text box value is taken as is. Unlike the save handler, no directory is
                    ' prefixed when the name lacks a separator.
                    SelectedFileName = fileBrowser.TextBoxFileName.Text
                End If
            Else
                OpenFileDialogFENREVEL.FileName = FileNameFormConfiguration
                If OpenFileDialogFENREVEL.ShowDialog().Value Then
                    fileLoaded = True
                    SelectedFileName = OpenFileDialogFENREVEL.FileName
                End If
            End If

            If fileLoaded Then
                ' ErrorArray stays Nothing if the version is below 128 or the request throws. Both
                ' cases end in the generic load error message below.
                Dim ErrorArray As String() = Nothing
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' Credentials for the payload, chosen for the node and the remote host
                    ' together, as opposed to the network-only credentials used for transport.
                    Dim ClassUserAndPasswordBaseOrRemoteSCADA As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim STR_UserName_Pass As New Ver_User_Pass_String
                            STR_UserName_Pass.Version = 1
                            ' Credential rule for the payload. Below 311 the plain user and
                            ' encrypted password go in. From 311 with a remote SCADA host, the
                            ' user name is blank and the password field carries ComputeABAsString
                            ' of both. From 311 without a remote host, both fields stay unset,
                            ' leaving only the credentials passed to SecureFENREVELProtobuf.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then

                                STR_UserName_Pass.UserName = ClassUserAndPasswordBaseOrRemoteSCADA.User
                                STR_UserName_Pass.EncryptedPassword = ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                STR_UserName_Pass.UserName = ""
                                STR_UserName_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted)
                            End If
                            ' StringValue carries the full path the service should open.
                            STR_UserName_Pass.StringValue = SelectedFileName
                            Dim ms As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(ms, STR_UserName_Pass)
                            Dim data = ms.ToArray()
                            Dim msAck As New MemoryStream
                            Dim ack As New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected = "" Then
                                ack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            Else
                                ack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ack.LDCMode = LDC_Handling_Modes.Remote_Request
                                ack.LDCHost = m_RemoteSCADAHostNameSelected
                            End If
                            ' Command 86 is sent for loading; the save handler builds the same
                            ' payload but sends 82.
                            ack.CommandNumber = 86
                            ack.DataAsBytes = data
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msAck, ack)
                            Dim packet = msAck.ToArray()
                            Dim msAlg = m_OPCWCF.SecureFENREVELProtobuf(packet, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim msOut As New MemoryStream(msAlg)
                            ' The reply is a string array whose element 0 is a status word and
                            ' element 1, when present, a message.
                            ErrorArray = ProtoBuf.Serializer.Deserialize(Of String())(msOut)
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy set call names the service operation
                                ' LoadUDPBroadcastConfiguration as a string and passes the payload
                                ' credentials and path after it.
                                ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "LoadUDPBroadcastConfiguration", SelectedFileName}})))
                            Else
                                ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "LoadUDPBroadcastConfiguration", SelectedFileName}})))
                            End If
                        End If
                    Catch ex As Exception
                        ' Leaves ErrorArray as Nothing so the error message box below is shown
                        ' after the connection is marked offline.
                        SetAsOffline()
                    End Try
                End If

                If ErrorArray Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error Loading UDP Broadcast Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' Success and Warning both count as loaded and clear the unsaved flag. Any
                    ' other status shows element 1 as an error and leaves the flag as it was.
                    If ErrorArray(0) = "Success" Then
                        PromptForSaveChanges = False
                    ElseIf ErrorArray(0) = "Warning" Then
                        PromptForSaveChanges = False
                        Xceed.Wpf.Toolkit.MessageBox.Show(ErrorArray(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ErrorArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                    ' The refresh runs for every non-null reply, including errors, so the
                    ' displayed broadcast list always reflects what the service now holds.
                    SecureGetUDPBroadcast(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the load handler: seed the picker with the service's last used path, let the user
    ''' name a file, normalise the name, ask the service to save, then record the path as a possible
    ''' default on success.
    ''' </summary>
    Private Sub SaveUDPBroacastConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim SaveFileDialogFENREVEL = New Microsoft.Win32.SaveFileDialog()
            SaveFileDialogFENREVEL.FileName = ""
            SaveFileDialogFENREVEL.Filter = "UDP Broadcast Files | *.UDPBroadcast"

            Dim FileNameFormConfiguration = ""
            Dim SelectedFileName = ""
            ' Network credentials for the transport call, as in the load handler.
            Dim ClassUserAndPassword As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim ms As New MemoryStream
                        Dim ack As New FENREVELPacket()
                        If m_RemoteSCADAHostNameSelected = "" Then
                            ack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        Else
                            ack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            ack.LDCMode = LDC_Handling_Modes.Remote_Request
                            ack.LDCHost = m_RemoteSCADAHostNameSelected
                        End If
                        ' The same command 132 as in the load handler, so both pickers start from
                        ' one shared last-used path.
                        ack.CommandNumber = 132
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, ack)
                        Dim packet = ms.ToArray()
                        Dim msAlg = m_OPCWCF.SecureFENREVELProtobuf(packet, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim msOut As New MemoryStream(msAlg)
                        FileNameFormConfiguration = ProtoBuf.Serializer.Deserialize(Of String)(msOut)
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FileNameFormConfiguration = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedUDPBroadcastConfigurationFilePath"}})))(0)
                        Else
                            FileNameFormConfiguration = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LastUsedUDPBroadcastConfigurationFilePath"}})))(0)
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If

            Dim fileLoaded As Boolean = False
            ' Same remote-browser rule as loading: version 310 or more, or 257 or more when the
            ' target is remote.
            If m_LastSelectedWelreZoVersion >= 310 _
                Or (m_LastSelectedWelreZoVersion >= 257 _
                And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
                Dim LoadPath() = {".UDPBroadcast"}
                ' True opens the browser in save mode so a new file name can be typed.
                Dim fileBrowser = New QuameFen.FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, FileNameFormConfiguration, LoadPath, True, m_IsLinuxOS)
                If m_LastSelectedWelreZoVersion >= 310 Then
                    fileBrowser.BrowseFilesOnly()
                End If

                Dim Result = fileBrowser.ShowDialog
                If Result.Value Then
                    fileLoaded = True
                    SelectedFileName = fileBrowser.TextBoxFileName.Text
                    ' A bare file name typed in the browser is joined to the shown directory with
                    ' the remote OS separator. For example, directory C:\Cfg and name a give
                    ' C:\Cfg\a, which later becomes C:\Cfg\a.UDPBroadcast.
                    If Not SelectedFileName.Contains(fileBrowser.m_OSSepChar) Then
                        SelectedFileName = fileBrowser.TextBoxDirectory.Text & fileBrowser.m_OSSepChar & SelectedFileName
                    End If
                End If
            Else
                SaveFileDialogFENREVEL.FileName = FileNameFormConfiguration
                If SaveFileDialogFENREVEL.ShowDialog().Value Then
                    fileLoaded = True
                    SelectedFileName = SaveFileDialogFENREVEL.FileName
                End If
            End If

            If fileLoaded Then
                ' A trailing slash of either kind means only a directory was given, so the save is
                ' refused before any request is sent.
                If SelectedFileName.EndsWith("\") Or SelectedFileName.EndsWith("/") Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' The check is case-insensitive, so x.udpbroadcast is kept as typed, while x.txt
                ' becomes x.txt.UDPBroadcast.
                If Not SelectedFileName.ToLower.EndsWith(".udpbroadcast") Then
                    SelectedFileName += ".UDPBroadcast"
                End If

                Dim ErrorArray As String() = Nothing
                ' Below version 128 no save request is sent and no message is shown.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim ClassUserAndPasswordBaseOrRemoteSCADA As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        ' Builds the same credential and path payload as the load handler,
                        ' following the credential rule described there.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim STR_UserName_Pass As New Ver_User_Pass_String
                            STR_UserName_Pass.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then

                                STR_UserName_Pass.UserName = ClassUserAndPasswordBaseOrRemoteSCADA.User
                                STR_UserName_Pass.EncryptedPassword = ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                STR_UserName_Pass.UserName = ""
                                STR_UserName_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted)
                            End If
                            STR_UserName_Pass.StringValue = SelectedFileName
                            Dim ms As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(ms, STR_UserName_Pass)
                            Dim data = ms.ToArray()
                            Dim msAck As New MemoryStream
                            Dim ack As New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected = "" Then
                                ack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            Else
                                ack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ack.LDCMode = LDC_Handling_Modes.Remote_Request
                                ack.LDCHost = m_RemoteSCADAHostNameSelected
                            End If
                            ' Command 82 requests the save, with the path in StringValue.
                            ack.CommandNumber = 82
                            ack.DataAsBytes = data
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msAck, ack)
                            Dim packet = msAck.ToArray()
                            Dim msAlg = m_OPCWCF.SecureFENREVELProtobuf(packet, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim msOut As New MemoryStream(msAlg)
                            ErrorArray = ProtoBuf.Serializer.Deserialize(Of String())(msOut)
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy form names SaveUDPBroadcastConfiguration as the
                                ' operation. Routing is otherwise identical to the load call.
                                ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "SaveUDPBroadcastConfiguration", SelectedFileName}})))
                            Else
                                ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "SaveUDPBroadcastConfiguration", SelectedFileName}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                    ' A Nothing reply means the request threw or returned nothing. The handler
                    ' exits without touching the unsaved flag.
                    If ErrorArray Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error Saving UDP Broadcast Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                    ' Only an exact Success status clears the unsaved flag. There is no Warning
                    ' case here, so any other status is shown as an error.
                    If ErrorArray(0) = "Success" Then
                        PromptForSaveChanges = False
                        ' Passes the saved path so CheckDefaultConfiguration can decide whether it
                        ' should become the default broadcast configuration. The two string keys
                        ' identify the load-default setting and the path setting.
                        CheckDefaultConfiguration("LoadDefaultUDPBroadcastConfiguration", "UDPBroadcastConfigurationFilePath", SelectedFileName)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ErrorArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "UDP Receive Helper Functions"

    ''' <summary>
    ''' Registers PortNumber as a UDP receive port on the service. Versions below 97 get an upgrade
    ''' message. Versions 97 to 127 send nothing, so they fall through to the "not added" message.
    ''' From 128 the port is sent in protobuf or legacy form, chosen the same way as for broadcast
    ''' files.
    ''' </summary>
    Friend Sub AddUDPReceive(Sender As Object, e As System.Windows.RoutedEventArgs, PortNumber As Integer)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK)
        Else
            Dim ErrList(-1) As String
            Try
                Dim ClassUserAndPassword As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Dim ErrorArray As String() = Nothing
                ' Below version 97 the handler exits after the upgrade message and skips the
                ' receive refresh at the end.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 97 Then
                    Dim ClassUserAndPasswordBaseOrRemoteSCADA As QuameFen.ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    ' Between 97 and 127 ErrorArray stays Nothing, which leads to the "Port was
                    ' not added" message and then a refresh.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                                ' Only the credential fields and Port are set in this message; the
                                ' IP address part is left at its default.
                                Dim STR_UserName_Pass As New Add_IPAddress_And_Port
                                STR_UserName_Pass.Version = 1

                                ' Same credential rule as the load handler: plain credentials
                                ' below 311, a combined value with a blank user for a remote host
                                ' from 311, otherwise unset.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then

                                    STR_UserName_Pass.UserName = ClassUserAndPasswordBaseOrRemoteSCADA.User
                                    STR_UserName_Pass.EncryptedPassword = ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    STR_UserName_Pass.UserName = ""
                                    STR_UserName_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted)

                                End If
                                STR_UserName_Pass.Port = PortNumber
                                Dim ms As New MemoryStream
                                ProtoBuf.Serializer.Serialize(Of Add_IPAddress_And_Port)(ms, STR_UserName_Pass)
                                Dim data = ms.ToArray()
                                Dim msAck As New MemoryStream
                                Dim ack As New FENREVELPacket()
                                If m_RemoteSCADAHostNameSelected = "" Then
                                    ack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                Else
                                    ack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    ack.LDCMode = LDC_Handling_Modes.Remote_Request
                                    ack.LDCHost = m_RemoteSCADAHostNameSelected
                                End If
                                ' Command 192 carries the port payload in DataAsBytes.
                                ack.CommandNumber = 192
                                ack.DataAsBytes = data
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msAck, ack)
                                Dim packet = msAck.ToArray()
                                Dim msAlg = m_OPCWCF.SecureFENREVELProtobuf(packet, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim msOut As New MemoryStream(msAlg)
                                ErrorArray = ProtoBuf.Serializer.Deserialize(Of String())(msOut)
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' The legacy argument list passes PortNumber followed by
                                    ' Nothing inside the AddUDPReceiveIPAddress call.
                                    ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "AddUDPReceiveIPAddress", New Object() {1, PortNumber, Nothing}}})))
                                Else
                                    ErrorArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, ClassUserAndPasswordBaseOrRemoteSCADA.User, ClassUserAndPasswordBaseOrRemoteSCADA.PasswordEncrypted, "AddUDPReceiveIPAddress", New Object() {1, PortNumber, Nothing}}})))
                                End If
                            End If

                        Catch ex As Exception
                            ' This inner catch covers only the request. The handler still goes on
                            ' to the Nothing check and the final refresh.
                            SetAsOffline()
                        End Try
                    End If

                    ' Adding a port is an unsaved change, so Success sets PromptForSaveChanges to
                    ' True, the opposite of what load and save do.
                    If ErrorArray Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Port was not added to " & ModuleNetworkConnect.OEM_Engine_Service, "Error Adding Port Number", MessageBoxButton.OK, MessageBoxImage.Error)
                    ElseIf ErrorArray(0) = "Success" Then
                        PromptForSaveChanges = True
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ErrorArray(1), "Error Port Number", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Update " & ModuleNetworkConnect.OEM_Engine_Service & " to obtain new feature", "This version of the " & ModuleNetworkConnect.OEM_Engine_Service & " does not support UDP Receive", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

            Catch ex As Exception
                ' The outer catch handles failures outside the request, such as the credential
                ' lookups. It exits before the refresh because the service state is unknown.
                Xceed.Wpf.Toolkit.MessageBox.Show("Cannot Access " & ModuleNetworkConnect.OEM_Engine_Service, "Port Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
            ' Refreshes the receive list after every path that reaches this line, whether or not
            ' the port was accepted, so the view matches the service.
            SecureGetUDPReceive(True)
        End If
    End Sub


#End Region

End Class
