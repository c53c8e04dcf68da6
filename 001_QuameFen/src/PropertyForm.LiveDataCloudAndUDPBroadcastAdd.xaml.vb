' Loads and saves a LiveDataCloud (RemoteSCADAHosting) configuration file on the server, and adds
' a UDP broadcast IP address and port. Each handler first checks that m_OPCWCF is set, then picks
' a wire format from the service version. From 300 with UseProtobuf, a payload is nested in a
' FENREVELPacket and sent through SecureFENREVELProtobuf; otherwise a nested Object array is sent
' through SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected routes every request to that
' remote host instead of the node itself. Replies are string arrays with the status first and the
' message second; on success the form's change flags are updated and the matching view is
' refreshed from the server.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json
Imports QuameFen.ModuleNetworkConnect
Imports QuameFen.ModuleLogging
Imports System.Windows.Threading
Imports System.Security.Authentication
Imports OASDVR.OASDVR
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Class PropertyForm : Inherits Control

#Region "Business"

    ''' <summary>
    ''' Asks the server for the last-used configuration path to prefill a file picker, lets the user
    ''' choose a file, then tells the server to load it and reloads the LiveDataCloud view. Only the
    ''' chosen path is sent, as text, and the server reads the file itself.
    ''' </summary>
    Private Sub LoadLiveDataCloudConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' The local Windows dialog is used only when the server-side browser is not, and its
        ' FileName is later replaced with the server's last-used path.
        Dim LiveDataCloudOpen As New Microsoft.Win32.OpenFileDialog()
        LiveDataCloudOpen.FileName = ""                '' Default file name
        LiveDataCloudOpen.Filter = "LiveDataCloud Files | *.RemoteSCADAHosting" '' Filter files by extension
        ' Unapplied edits and unsaved edits are confirmed separately, and answering No to either
        ' ends the load before any request is sent.
        If m_ApplyChanges Then
            If MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Else
                Return
            End If
        End If
        If PromptForSaveChanges Then
            If MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Else
                Return
            End If
        End If
        ' The change flags are cleared only after the server reports that the file was loaded.
        Dim RemoteScadaOpen As String = ""
        Dim ConfigurationFilePath As String = ""
        ' These credentials belong to the network node and authenticate the SecureFENREVELProtobuf
        ' call itself; the per-request credentials fetched later travel inside the payload.
        Dim UserAndPasswordNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        ' Below 128 no last-used path is requested, so RemoteScadaOpen stays empty and the picker
        ' opens with no file name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            Try
                ' The protobuf format needs both a service at 300 or above and UseProtobuf on the
                ' connection; a newer service with UseProtobuf off still gets the Object-array
                ' format.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim MemoryStream As New System.IO.MemoryStream()
                    Dim FENREVELPacket As New FENREVELPacket
                    ' A remote host target switches the packet to the V2 remote form carrying the
                    ' host name, while the V1 form addresses the node's own plugin. The same
                    ' choice repeats in every request in this file.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 134 carries no payload, and its reply is a single serialized string,
                    ' the last-used path that the legacy branch asks for by name.
                    FENREVELPacket.CommandNumber = 134
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MemoryStream, FENREVELPacket)
                    Dim SendDataAsByteArray As Byte() = MemoryStream.ToArray
                    Dim ReceivedDataByteObject As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataAsByteArray, UserAndPasswordNetwork.User, UserAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    RemoteScadaOpen = ProtoBuf.Serializer.Deserialize(Of String)(New System.IO.MemoryStream((ReceivedDataByteObject)))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' Legacy remote form: the leading 2, 1, the host name and an empty string
                        ' wrap the same inner request that the local form sends bare. Element 0 of
                        ' the decoded reply is taken as the path.
                        Dim SendDataObject As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedRemoteSCADAHostServersConfigurationFilePath"}}
                        RemoteScadaOpen = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))(0)
                    Else
                        Dim SendDataObject As Object() = {1, "GetWelreZoObject", New Object() {1, "LastUsedRemoteSCADAHostServersConfigurationFilePath"}}
                        RemoteScadaOpen = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))(0)
                    End If
                End If
            Catch ex As Exception
                ' A failed call marks the connection offline but does not stop the load; the
                ' picker still opens, just without a prefilled path.
                SetAsOffline()
            End Try
        End If
        Dim FileOpenSuccessful As Boolean = False

        ' The server-side browser is used from 310 on, or from 257 when the target is a remote
        ' host or a node other than localhost. Example: version 280 on localhost with no remote
        ' host gives 280 < 310 and a false second term, so the local OpenFileDialog opens. The
        ' same version with a remote host selected opens FormBrowseFile.
        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then

            Dim FileTypeArray() As String = {".RemoteSCADAHosting"}

            ' Multiselect false
            Dim dlg = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, RemoteScadaOpen, FileTypeArray, False, m_IsLinuxOS)
            ' From 310 the browser is limited by BrowseFilesOnly; services from 257 to 309 get its
            ' default mode.
            If m_LastSelectedWelreZoVersion >= 310 Then
                dlg.BrowseFilesOnly()
            End If
            If dlg.ShowDialog().Value Then
                FileOpenSuccessful = True
                ' The text box value is used as is; unlike the save path, no directory is prefixed
                ' here.
                ConfigurationFilePath = dlg.TextBoxFileName.Text
            End If
        Else
            ' Seeds the local dialog with the server's last-used path. Whatever path is chosen is
            ' then sent to the server as text.
            LiveDataCloudOpen.FileName = RemoteScadaOpen
            If LiveDataCloudOpen.ShowDialog().Value Then
                FileOpenSuccessful = True
                ConfigurationFilePath = LiveDataCloudOpen.FileName
            End If
        End If

        If FileOpenSuccessful Then

            Dim OPCSendSecure As String()
            ' Only services at 128 or above receive the load request; otherwise OPCSendSecure is
            ' never assigned and the Nothing check reports an error.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                ' These credentials are looked up for the node and remote host pair and go inside
                ' the request, separate from the transport credentials.
                Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim Ver_User_Pass As New Ver_User_Pass_String
                        Ver_User_Pass.Version = 1
                        ' Below 311 the user name and encrypted password go into the payload
                        ' unchanged. From 311 they are set only for a remote host, as an empty
                        ' user name plus the value ComputeABAsString derives from both. A local
                        ' request at 311 or above leaves them unset.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_User_Pass.UserName = UserAndPassword.User
                            Ver_User_Pass.EncryptedPassword = UserAndPassword.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_User_Pass.UserName = ""
                                Ver_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                            End If
                        End If
                        ' The inner Ver_User_Pass_String is serialized first and then embedded as
                        ' DataAsBytes of the outer packet, so the request holds two protobuf
                        ' layers.
                        Ver_User_Pass.StringValue = ConfigurationFilePath
                        Dim MemoryStream As New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(MemoryStream, Ver_User_Pass)
                        Dim SendDataAsByteArray As Byte() = MemoryStream.ToArray
                        Dim MemoryStream1 As New System.IO.MemoryStream()
                        Dim FENREVELPacket As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 85 loads the configuration, and the reply is a string array with
                        ' the status first.
                        FENREVELPacket.CommandNumber = 85
                        FENREVELPacket.DataAsBytes = SendDataAsByteArray
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MemoryStream1, FENREVELPacket)
                        Dim SendDataAsByteArray1 As Byte() = MemoryStream1.ToArray
                        Dim ReceivedDataByteObject As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataAsByteArray1, UserAndPasswordNetwork.User, UserAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        OPCSendSecure = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream((ReceivedDataByteObject)))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' Legacy load request: the path travels as the argument of
                            ' LoadRemoteSCADAHostServersConfiguration, after the version, user and
                            ' encrypted password.
                            Dim SendDataObject As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "LoadRemoteSCADAHostServersConfiguration", ConfigurationFilePath}}
                            OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))
                        Else
                            Dim SendDataObject As Object() = {1, "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "LoadRemoteSCADAHostServersConfiguration", ConfigurationFilePath}}
                            OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))
                        End If
                    End If
                Catch ex As Exception
                    ' After a failed call OPCSendSecure stays Nothing, so the error message below
                    ' is shown and the method returns without refreshing.
                    SetAsOffline()
                End Try
            End If
            ' Nothing means no reply. Warning and any other non-success status show element 1 as
            ' the message, with a warning or error icon.
            If IsNothing(OPCSendSecure) Then
                MessageBox.Show("Error Loading Live DataCloud Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            ElseIf OPCSendSecure(0) <> "Success" Then
                If OPCSendSecure(0) = "Warning" Then
                    MessageBox.Show(OPCSendSecure(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                Else
                    MessageBox.Show(OPCSendSecure(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
            ' Both Success and Warning count as loaded and clear all three change flags. An error
            ' status leaves the flags set but still falls through to the refresh.
            If OPCSendSecure(0) = "Success" OrElse OPCSendSecure(0) = "Warning" Then
                PromptForSaveChanges = False
                m_NameChanged = False
                m_ApplyChanges = False
            End If
            ' Refetches the LiveDataCloud settings so the form shows what the server now holds; it
            ' runs after every reply that was not Nothing, including errors.
            SecureGetLiveDataCloud()

        End If


    End Sub


    ''' <summary>
    ''' Follows the load flow for saving: fetch the last-used path, let the user pick a target,
    ''' normalise the file name, then ask the server to write its configuration there. Unlike
    ''' loading, it asks for no confirmation about unapplied or unsaved changes.
    ''' </summary>
    Private Sub SaveLiveDataCloudConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim LiveDataCloudSave As New Microsoft.Win32.SaveFileDialog()

        'default Save File name

        LiveDataCloudSave.FileName = ""
        LiveDataCloudSave.Filter = "Live Data Cloud Files | *.RemoteSCADAHosting"

        Dim RemoteScadaSave As String = ""
        Dim ConfigurationFilePath As String = ""
        Dim UserAndPasswordNetwork As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' This is the same last-used path request as in the load, command 134 or GetWelreZoObject.
        ' A failure marks the connection offline and the dialog opens with no file name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim MemoryStream As New System.IO.MemoryStream()
                    Dim FENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = 134
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MemoryStream, FENREVELPacket)
                    Dim SendDataAsByteArray As Byte() = MemoryStream.ToArray
                    Dim ReceivedDataByteObject As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataAsByteArray, UserAndPasswordNetwork.User, UserAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    RemoteScadaSave = ProtoBuf.Serializer.Deserialize(Of String)(New System.IO.MemoryStream((ReceivedDataByteObject)))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim SendDataObject As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedRemoteSCADAHostServersConfigurationFilePath"}}
                        RemoteScadaSave = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))(0)
                    Else
                        Dim SendDataObject As Object() = {1, "GetWelreZoObject", New Object() {1, "LastUsedRemoteSCADAHostServersConfigurationFilePath"}}
                        RemoteScadaSave = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If
        Dim FileSaveSuccessful As Boolean = False

        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then

            Dim FileTypeArray() As String = {".RemoteSCADAHosting"}
            ' The version rule and arguments match the load's browser call except for the True
            ' flag, where the load passes False.
            Dim dlg = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, RemoteScadaSave, FileTypeArray, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                dlg.BrowseFilesOnly()
            End If
            If dlg.ShowDialog().Value Then
                FileSaveSuccessful = True
                ConfigurationFilePath = dlg.TextBoxFileName.Text
                ' A bare file name typed in the browser is joined to the shown directory with the
                ' browser's separator. Example: directory /data, name plant and separator / give
                ' /data/plant.
                If Not ConfigurationFilePath.Contains(dlg.m_OSSepChar) Then
                    ConfigurationFilePath = dlg.TextBoxDirectory.Text + dlg.m_OSSepChar + ConfigurationFilePath
                End If

            End If
        Else
            LiveDataCloudSave.FileName = RemoteScadaSave
            If LiveDataCloudSave.ShowDialog().Value Then
                FileSaveSuccessful = True
                ConfigurationFilePath = LiveDataCloudSave.FileName
            End If
        End If
        If FileSaveSuccessful Then
            ' Save Document
            If ConfigurationFilePath.EndsWith("\") Or ConfigurationFilePath.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' The extension check ignores case, so plant.remotescadahosting is kept as is, while
            ' /data/plant becomes /data/plant.RemoteSCADAHosting.
            If Not ConfigurationFilePath.ToLower.EndsWith(".remotescadahosting") Then
                ConfigurationFilePath = ConfigurationFilePath + ".RemoteSCADAHosting"
            End If

            ' Only services at 128 or above receive the save request; below that the method ends
            ' with no request and no message.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim OPCSendSecure As String()
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim Ver_User_Pass As New Ver_User_Pass_String
                        Ver_User_Pass.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_User_Pass.UserName = UserAndPassword.User
                            Ver_User_Pass.EncryptedPassword = UserAndPassword.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_User_Pass.UserName = ""
                                Ver_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                            End If
                        End If
                        Ver_User_Pass.StringValue = ConfigurationFilePath
                        Dim MemoryStream As New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(MemoryStream, Ver_User_Pass)
                        Dim SendDataAsByteArray As Byte() = MemoryStream.ToArray
                        Dim MemoryStream1 As New System.IO.MemoryStream()
                        Dim FENREVELPacket As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 84 is the save counterpart of the load's 85 and takes the same
                        ' Ver_User_Pass_String payload carrying the target path.
                        FENREVELPacket.CommandNumber = 84
                        FENREVELPacket.DataAsBytes = SendDataAsByteArray
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MemoryStream1, FENREVELPacket)
                        Dim SendDataAsByteArray1 As Byte() = MemoryStream1.ToArray
                        Dim ReceivedDataByteObject As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataAsByteArray1, UserAndPasswordNetwork.User, UserAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        OPCSendSecure = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream((ReceivedDataByteObject)))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim SendDataObject As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "SaveRemoteSCADAHostServersConfiguration", ConfigurationFilePath}}
                            OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))
                        Else
                            Dim SendDataObject As Object() = {1, "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "SaveRemoteSCADAHostServersConfiguration", ConfigurationFilePath}}
                            OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObject)))
                        End If
                    End If

                Catch ex As Exception
                    ' A failed call leaves OPCSendSecure as Nothing, which the check below reports
                    ' as a save error.
                    SetAsOffline()
                End Try
                If IsNothing(OPCSendSecure) Then
                    MessageBox.Show("Error Saving LiveDataCloud Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                ElseIf OPCSendSecure(0) = "Success" Then
                    ' Only Success clears the unsaved flag; m_NameChanged and m_ApplyChanges are
                    ' left as they were.
                    PromptForSaveChanges = False
                    ' The saved path is handed to CheckDefaultConfiguration together with the
                    ' names of two server settings.
                    CheckDefaultConfiguration("LoadDefaultRemoteSCADAServersConfiguration", "RemoteSCADAHostServersConfigurationFilePath", ConfigurationFilePath)
                Else
                    ' Any other status, Warning included, is shown as an error here, unlike in the
                    ' load.
                    MessageBox.Show(OPCSendSecure(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends one IP address and port to the server's UDP broadcast list, then reloads that list.
    ''' The address and port are sent exactly as given, with no check in this method.
    ''' </summary>
    Friend Sub AddUDPBroadcast(Sender As Object, e As System.Windows.RoutedEventArgs, ByVal IpAddress As String, ByVal PortNumber As Integer)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK)
            Return
        End If

        Dim OPCSendSecure As String()

        Try
            ' UDP broadcast needs 97 or above; older services get an update message and return
            ' without refreshing.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 97 Then
                Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim UserAndPasswordNetwork As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

                ' From 97 to 127 no request is sent, so OPCSendSecure stays Nothing and the
                ' not-added message is shown.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim Add_IP_And_Port As New Add_IPAddress_And_Port
                            Add_IP_And_Port.Version = 1
                            ' The same credential rule as the load applies: fields are filled
                            ' directly below 311, and from 311 only for a remote host.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                Add_IP_And_Port.UserName = UserAndPassword.User
                                Add_IP_And_Port.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    Add_IP_And_Port.UserName = ""
                                    Add_IP_And_Port.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            Add_IP_And_Port.IPAddress = IpAddress                   ' ByVal IpAddress As String, ByVal PortNumber As Integer
                            Add_IP_And_Port.Port = PortNumber
                            Dim MemoryStream As New System.IO.MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Add_IPAddress_And_Port)(MemoryStream, Add_IP_And_Port)
                            Dim SendDataAsByteArray As Byte() = MemoryStream.ToArray
                            Dim MemoryStream1 As New System.IO.MemoryStream()
                            Dim FENREVELPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 190 adds the address; its payload is Add_IPAddress_And_Port
                            ' with its own version, credential, address and port fields.
                            FENREVELPacket.CommandNumber = 190
                            FENREVELPacket.DataAsBytes = SendDataAsByteArray
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MemoryStream1, FENREVELPacket)
                            Dim SendDataAsByteArray1 As Byte() = MemoryStream1.ToArray
                            Dim ReceivedDataByteObject As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataAsByteArray1, UserAndPasswordNetwork.User, UserAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            OPCSendSecure = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream((ReceivedDataByteObject)))
                        Else
                            ' Legacy payload: a 1 followed by address and port, passed as the
                            ' argument of AddUDPBroadcastIPAddress inside the remote or local
                            ' shell.
                            Dim SendDataObject As Object() = {1, IpAddress, PortNumber}
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim SendDataObjectShell As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "AddUDPBroadcastIPAddress", SendDataObject}}
                                OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObjectShell)))
                            Else
                                Dim SendDataObjectShell As Object() = {1, "SecureSetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "AddUDPBroadcastIPAddress", SendDataObject}}
                                OPCSendSecure = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendDataObjectShell)))
                            End If
                        End If
                    Catch ex As Exception
                        ' The inner catch keeps a failed call away from the outer handler: the
                        ' connection is marked offline and the Nothing check reports the failure.
                        SetAsOffline()

                    End Try
                End If

                If IsNothing(OPCSendSecure) Then
                    MessageBox.Show("IP Address and Port were not added to " + OEM_Engine_Service, "Error Adding IP Address and Port Number", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf OPCSendSecure(0) = "Success" Then
                    ' A successful add sets PromptForSaveChanges, so a later configuration load
                    ' asks before discarding it.
                    PromptForSaveChanges = True
                Else
                    MessageBox.Show(OPCSendSecure(1), "Error Adding IP Address and Port Number", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            Else
                MessageBox.Show("Update " + OEM_Engine_Service + " to obtain new feature", "This version of the " + OEM_Engine_Service + " does not support UDP Broadcast", MessageBoxButton.OK, MessageBoxImage.Error)

                Return
            End If
        Catch ex As Exception
            ' Reached only by exceptions outside the inner call, such as during the credential
            ' lookups; it returns without refreshing the list.
            MessageBox.Show("Cannot Access " + OEM_Engine_Service, "Time Frame Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        ' Refreshes the broadcast list after any reply, success or failure, once the version check
        ' has passed.
        SecureGetUDPBroadcast(True)
    End Sub

#End Region

End Class
