Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml
Imports System.IO.Compression
Imports QuameFen.OASTCP

''' <summary>
''' Browser dialog for alarm groups. It connects to a network node, either directly or routed
''' through a remote SCADA host that the node reports. It asks the service for its version and uses
''' that to choose between protobuf packets and the legacy object-array calls. It then lists the
''' node's alarm groups in AlarmGroupListView. The user builds a second list,
''' AlarmGroupListViewFinal, and on OK that list is copied into m_LocalAlarmGroupList for the
''' caller.
''' </summary>
Public Class AlarmGroupBrowser
    Private m_BaseGroup As String
    ''' <summary>
    ''' Node string exactly as typed in the combo box. It may carry ":port" or ":primary:backup"
    ''' suffixes, which GetWelreZoService strips off before name resolution.
    ''' </summary>
    Private m_NetworkNode As String
    Private m_TreeViewLoaded As Boolean
    Friend parentMainWindow As MainWindow
    Private m_Props() As String
    Private m_Loaded As Boolean = False
    Private EnableBrowseSelection As Boolean
    ''' <summary>
    ''' Current service channel, either an OASTCPClient or a WCF channel from ChannelFactory. It is
    ''' set to Nothing after every failed connect, so any later call through it must be preceded by
    ''' a successful GetWelreZoService.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Version reported by whichever endpoint requests are currently routed to: the base node, or
    ''' the remote SCADA host when one is selected. RefreshGroups compares it against 300, 140 and
    ''' 128. Failures reset it to 0, which makes every version gate fail.
    ''' </summary>
    Private m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    ''' <summary>
    ''' Version of the base node itself, found in GetWelreZoService. The login paths compare it
    ''' against 302 and 311 to decide how credentials are sent. A value below 1 after probing counts
    ''' as a failed connection.
    ''' </summary>
    Private m_LastSelectedWelreZoVersion As Integer
    ''' <summary>
    ''' Node string that m_OPCWCF was last verified against. Together with a non-Nothing channel it
    ''' lets GetWelreZoService skip reconnecting.
    ''' </summary>
    Private ServiceNodeRetrieved As String
    Private EnableTagSelection As Boolean
    Private ParametersArray() As String
    Private ParameterTypesArray() As String
    Private mLastUsedOPCWCF As IOPCWCF
    ''' <summary>
    ''' Bound as ComboBoxNetworkNodes.ItemsSource in the Loaded handler. It is filled from the saved
    ''' node list without duplicates.
    ''' </summary>
    Friend m_NetworkNodesList As New ObservableCollection(Of String)
    ''' <summary>
    ''' Stays False until the Loaded handler finishes, so selection changes made while the combo is
    ''' being bound do not clear the group list.
    ''' </summary>
    Private m_LoadedOnce As Boolean = False
    ''' <summary>
    ''' Empty means requests go straight to the base node. Non-empty means packets are sent with the
    ''' V2 remote host plugin version and this name as LDCHost, and the secure call's last argument
    ''' becomes True.
    ''' </summary>
    Public m_RemoteSCADAHostNameSelected As String = ""
    Private m_LastUsedRemoteSCADAHostNameSelected As String = ""
    ''' <summary>
    ''' Alarm groups chosen in an earlier use of the dialog. RefreshGroups merges them back into the
    ''' final list, and the OK button replaces them with the final list's contents.
    ''' </summary>
    Friend m_LocalAlarmGroupList As New List(Of ClassAlarmGroup)
    Public Sub New()
        MyBase.New()


        ' This call is required by the designer.
        InitializeComponent()
        Try
            ' Restores the last used primary port. If the assignment throws, the designer's
            ' default text stays.
            TextBoxTCPPort.Text = LastUsedTCPPort
        Catch ex As Exception
        End Try

        ' The port box is painted red whenever it differs from 58727. The LostFocus handler keeps
        ' the same rule, so the colour stays in step with edits.
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Private Sub ButtonSelectNode_Click(sender As Object, e As EventArgs) Handles ButtonSelectNode.Click
        SelectNetworkNode()
    End Sub
    ''' <summary>
    ''' Connects to the node typed in the combo box and logs in if no credentials are stored for it.
    ''' It then reloads the group lists through RefreshGroups. The port boxes are checked first so
    ''' that GetWelreZoService gets numeric text, although it still falls back to defaults when the
    ''' text does not convert to Int32.
    ''' </summary>
    Friend Sub SelectNetworkNode()
        ' IsNumeric also accepts text such as "1.5". Convert.ToInt32 rejects that in
        ' GetWelreZoService, so such a value silently becomes the default port there.
        If Not IsNumeric(TextBoxTCPPort.Text) Then
            MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If Not (IsNumeric(TextBoxBackupPort.Text)) Then
            MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        m_NetworkNode = ComboBoxNetworkNodes.Text
        ' Clears any remote host first, so the connection and the version probe address the base
        ' node directly.
        m_RemoteSCADAHostNameSelected = ""
        ' Reuses the open channel when the node string is unchanged; otherwise it rebuilds the
        ' channel and verifies the version. A False result means no usable channel exists, so the
        ' method stops after showing the error form.
        If Not (GetWelreZoService(m_NetworkNode)) Then
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.ShowDialog()
            Exit Sub
        Else
            Dim CredMan As Boolean
            CredMan = CheckForNetworkUser(m_NetworkNode) ' Check the logon status
            ' No stored credentials for this node, so the user is asked to log in. The dialog's
            ' node selector and second row are hidden because the node is already fixed.
            If Not CredMan Then
                Dim W = New dlgLogin()
                W.Owner = Me
                W.WindowStartupLocation = WindowStartupLocation.CenterOwner
                W.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                Dim LoginNetwork As String = m_NetworkNode
                ' A WPF label treats the first underscore as an access-key marker and hides it.
                ' Adding a leading underscore uses up that marker, so a name like "plant_a" is
                ' shown with its own underscore intact.
                If LoginNetwork.Contains("_") Then
                    LoginNetwork = "_" & LoginNetwork
                End If
                W.labelnetwork.Content = LoginNetwork
                W.row2.Height = New GridLength(0)
                W.Title = "Log Into Network Node"
                If W.ShowDialog Then
                    ' Credentials are checked against the service only for a node of version 302
                    ' or higher that reports protobuf support. In other cases the entered name and
                    ' password are not used by this method.
                    If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                        Dim Username As String = W.tbUser.Text
                        Dim Password As String = W.tbPassword.Password
                        Dim EncryptedPass As String = ""
                        ' An empty password stays an empty string instead of being encrypted, and
                        ' it is sent that way.
                        If Password <> "" Then
                            Dim en As New ClassSecEncrypt("<encryption-key>")
                            EncryptedPass = en.EncryptData(Password)
                        End If
                        Dim ContinueLogingIn As Boolean = True
                        Dim TimesTriedLoggin As Integer = 0
                        ' Each pass sends the current credentials for verification. The counter
                        ' grows at the end of every pass and is tested before the next prompt.
                        ' Failed responses with counts 0 through 5 each open a new prompt, and the
                        ' seventh failure, at count 6, ends the loop with the server's message.
                        ' Cancelling a prompt also ends the loop.
                        Do While ContinueLogingIn = True
                            'Send the new username and pass to verify
                            Dim vup As New Ver_User_Pass
                            vup.Version = 1
                            ' Nodes below version 311 receive the name and encrypted password
                            ' inside the payload. From 311 on the payload fields stay unset, and
                            ' the credentials travel only as arguments of SecureFENREVELProtobuf.
                            If m_LastSelectedWelreZoVersion < 311 Then
                                vup.UserName = Username
                                vup.EncryptedPassword = EncryptedPass
                            End If

                            ' Requests are nested in two layers. The command payload is serialized
                            ' to bytes and placed in FENREVELPacket.DataAsBytes along with a
                            ' command number. The packet is then serialized and passed to the
                            ' secure call, which returns protobuf bytes.
                            Dim protostream As New IO.MemoryStream
                            ProtoBuf.Serializer.Serialize(protostream, vup)
                            Dim bytesvup() As Byte = protostream.ToArray

                            Dim protostreamOP As New IO.MemoryStream
                            Dim OP As New FENREVELPacket
                            OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            OP.CommandNumber = command.Ver_Vefiry_User_Pass
                            OP.DataAsBytes = bytesvup
                            ProtoBuf.Serializer.Serialize(protostreamOP, OP)
                            Dim bytesOP() As Byte = protostreamOP.ToArray
                            Dim bytesOPsecure() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOP, Username, EncryptedPass, False)
                            Dim serStream As New IO.MemoryStream(bytesOPsecure)
                            ' The verification reply is a string array: element 0 is "Success" or
                            ' a failure status, and element 1 holds the message shown to the user.
                            Dim ResponseParams() As String = ProtoBuf.Serializer.Deserialize(Of String())(serStream)
                            If ResponseParams(0) <> "Success" Then
                                If TimesTriedLoggin > 5 Then
                                    ContinueLogingIn = False
                                    MessageBox.Show(ResponseParams(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                Else

                                    Dim W1 = New dlgLogin()
                                    W1.Owner = Me
                                    W1.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                    W1.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                                    ' The retry prompt reuses the node label to show the server's
                                    ' failure text, in yellow.
                                    W1.labelnetwork.Content = ResponseParams(1)
                                    W1.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                    W1.row2.Height = New GridLength(0)
                                    W1.Title = "Authentication Failure"
                                    If W1.ShowDialog Then
                                        Username = W1.tbUser.Text
                                        Password = W1.tbPassword.Password
                                        If Password <> "" Then
                                            Dim en As New ClassSecEncrypt("<encryption-key>")
                                            EncryptedPass = en.EncryptData(Password)
                                        Else
                                            EncryptedPass = ""
                                        End If

                                    Else
                                        ContinueLogingIn = False
                                    End If


                                End If

                            Else
                                'Set the credentials
                                LogIn(Username, Password, m_NetworkNode)
                                ' parentMainWindow has to be assigned by whoever opens this
                                ' dialog, because it is dereferenced here after a successful
                                ' login.
                                parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()
                                ContinueLogingIn = False
                            End If
                            TimesTriedLoggin = TimesTriedLoggin + 1
                        Loop
                    End If
                End If
            End If
        End If
        ' Runs whether or not the login above succeeded. In base mode it also clears and disables
        ' the remote host controls, since any previously selected host has been dropped.
        RefreshGroups(False)

        If EnableBrowseSelection = True Then
            AlarmGroupListView.Items.Clear()
            Me.Title = "Browse Alarm Groups - " & m_NetworkNode
            If GetWelreZoService(m_NetworkNode) = False Then
                Dim FormServiceConnectError As New FormServiceConnectError
                FormServiceConnectError.ShowDialog()
                m_NetworkNode = ""
                Me.Title = "Browse Alarm Groups"
                Exit Sub
            End If

            ' Settings are written only when the remembered node actually changes, which avoids a
            ' save on every repeated selection of the same node.
            Dim SettingsChanged As Boolean = False
            If Settings_LastSelectedAlarmGroupBrowse <> m_NetworkNode Then
                SettingsChanged = True
            End If
            Settings_LastSelectedAlarmGroupBrowse = m_NetworkNode

            If SettingsChanged = True Then
                SaveSettings()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Loads the alarm groups from the current endpoint. The steps are: re-probe the version, list
    ''' connected remote hosts (base mode only), fetch the group names, then merge back groups that
    ''' were already chosen. RemoteSCADAHostMode is True only when called from
    ''' SelectRemoteSCADANode; in that mode the remote host combo is kept and no reconnect is tried
    ''' up front.
    ''' </summary>
    Private Sub RefreshGroups(ByVal RemoteSCADAHostMode As Boolean)
        Dim tempString() As String

        AlarmGroupListView.Items.Clear()
        ' In base mode the remote host controls stay disabled until the connected-hosts query
        ' below finds at least one host.
        If RemoteSCADAHostMode = False Then
            ButtonSelectRemoteSCADANode.IsEnabled = False
            ComboBoxRemoteSCADANodes.IsEnabled = False
            ComboBoxRemoteSCADANodes.Items.Clear()
        End If
        ' Red node button and grey host button mean "not verified". They turn green only after a
        ' successful version probe or host selection.
        If m_RemoteSCADAHostNameSelected = "" Then
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        End If
        If RemoteSCADAHostMode = False Then
            If Not (GetWelreZoService(m_NetworkNode)) Then
                Dim FormServiceConnectError As New FormServiceConnectError
                FormServiceConnectError.ShowDialog()
                Exit Sub
            End If
        End If

        Dim cred As ClassUserAndPassword


        Try

            cred = GetNetworkUserAndPassword(m_NetworkNode)

            Dim secureversion As Object()

            Dim tryver_old As Boolean = False
            ' The protobuf version probe is tried only for endpoints already known to be at
            ' version 300 or higher with protobuf. A thrown exception or a reported version below
            ' 1 sends control to the legacy call below.
            If m_LastSelectedWelreZoVersion >= 300 And CBool(m_OPCWCF.UseProtobuf()) = True Then
                Try
                    Dim protostreamOP As New IO.MemoryStream
                    ' Both the protobuf and the legacy probe send the integer 6 as their request
                    ' argument, and the reply is read as Response_GetVersion_6 here.
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(protostreamOP, VersionRequest)
                    Dim bytesOP() As Byte = protostreamOP.ToArray
                    Dim protostreamVer As New IO.MemoryStream
                    Dim OP As New FENREVELPacket
                    ' When a remote host is selected, the packet is marked for the remote host
                    ' plugin and names the host, so the base node forwards it. The secure call's
                    ' last argument then becomes True.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        OP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        OP.LDCMode = LDC_Handling_Modes.Remote_Request
                        OP.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    OP.CommandNumber = command.GetFENREVELVersion
                    OP.DataAsBytes = bytesOP
                    ProtoBuf.Serializer.Serialize(protostreamVer, OP)
                    Dim bytesOPVer() As Byte = protostreamVer.ToArray
                    Dim bytesOPsecureVer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOPVer, cred.User, cred.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                    Dim serStream As New IO.MemoryStream(bytesOPsecureVer)
                    Dim Response As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(serStream)
                    Dim version As Integer = Response.FENREVELVersion
                    If version < 1 Then
                        tryver_old = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = version
                    End If

                Catch ex As Exception
                    tryver_old = True
                End Try
            Else
                tryver_old = True
            End If

            If tryver_old = True Then
                ' Legacy request layouts. A direct request is {1, "GetVersion", {6}}. A remote
                ' request is {2, 1, host, "", "GetVersion", {6}}; the ReDim without Preserve
                ' replaces the three-slot array with a fresh six-slot one. The first element of
                ' the reply is the version.
                Dim version_params1(2) As Object
                Dim inside_params(0) As Object
                inside_params(0) = 6
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim version_params1(5)
                    version_params1(0) = 2
                    version_params1(1) = 1
                    version_params1(2) = m_RemoteSCADAHostNameSelected
                    version_params1(3) = ""
                    version_params1(4) = "GetVersion"
                    version_params1(5) = inside_params
                Else
                    version_params1(0) = 1
                    version_params1(1) = "GetVersion"
                    version_params1(2) = inside_params
                End If
                secureversion = FromByte(m_OPCWCF.SecureWelreZo(ToByte(version_params1)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = CInt(secureversion(0))

            End If
            ' Reached only when one of the two version probes returned without throwing.
            ButtonSelectNode.Background = Brushes.Green
        Catch ex As Exception
            Try
                ' On failure the channel is discarded and all version state is zeroed, then
                ' GetWelreZoService rebuilds the connection. If that succeeds, the routed version
                ' is still 0, so both query blocks below are skipped and tempString stays Nothing.
                ' The user then sees "Cannot Retrieve Alarm Groups".
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing
            Catch

            End Try

            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0

            If RemoteSCADAHostMode = False Then
                ButtonSelectNode.Background = Brushes.Firebrick
            End If

            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            m_LastSelectedWelreZoVersion = 0
            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
            If GetWelreZoService(m_NetworkNode) = False Then
                Dim FormServiceConnectError As New FormServiceConnectError
                FormServiceConnectError.ShowDialog()
                Exit Sub
            End If

        End Try

        'Retrieve the connected nodes
        Try
            Dim cred1 As ClassUserAndPassword

            cred1 = GetNetworkUserAndPassword(m_NetworkNode)
            ' Remote hosts are listed only for the base node. A remote host's own connections are
            ' never offered, which keeps the host combo showing the base node's hosts.
            If RemoteSCADAHostMode = False Then 'don't display connected on RemoteSCADA Host
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then

                    Dim ResultNodes() As Object
                    Dim Nodes() As String
                    Try

                        ' The connected-hosts query uses protobuf for version 300 or higher with
                        ' protobuf support. Otherwise it uses the legacy "SecureGetWelreZoObject"
                        ' call with the "RemoteSCADAHostingNodesConnected" object name.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And CBool(m_OPCWCF.UseProtobuf()) = True Then
                            Dim protostreamOP As New IO.MemoryStream

                            Dim vup As New Ver_User_Pass
                            vup.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                vup.UserName = cred1.User
                                vup.EncryptedPassword = cred1.PasswordEncrypted
                            End If
                            ProtoBuf.Serializer.Serialize(protostreamOP, vup)
                            Dim bytesVup() As Byte = protostreamOP.ToArray
                            Dim protostreamPacket As New IO.MemoryStream
                            Dim OP As New FENREVELPacket
                            OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            OP.CommandNumber = command.GetConnectedClients
                            OP.DataAsBytes = bytesVup
                            ProtoBuf.Serializer.Serialize(protostreamPacket, OP)
                            Dim bytesOP() As Byte = protostreamPacket.ToArray
                            Dim bytesOPsecure() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOP, cred1.User, cred1.PasswordEncrypted, False)
                            Dim serStreamOP As New IO.MemoryStream(bytesOPsecure)
                            Dim ResultConnected As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(serStreamOP)

                            ' The protobuf reply is reshaped into the legacy two-element form,
                            ' {status, string array}, so one block below handles both. A Nothing
                            ' node list becomes an empty array, so GetLength(0) can be called
                            ' safely.
                            ReDim ResultNodes(1)
                            ResultNodes(0) = ResultConnected.Result
                            If ResultConnected.Nodes Is Nothing Then
                                Dim temparray(-1) As String
                                ResultNodes(1) = temparray
                            Else
                                ResultNodes(1) = ResultConnected.Nodes
                            End If
                        Else
                            Dim parameters(2) As Object
                            parameters(0) = 1
                            parameters(1) = "SecureGetWelreZoObject"


                            Dim inside_params(3) As Object
                            inside_params(0) = 1
                            inside_params(1) = cred1.User
                            inside_params(2) = cred1.PasswordEncrypted
                            inside_params(3) = "RemoteSCADAHostingNodesConnected"
                            parameters(2) = inside_params

                            ResultNodes = FromByte(m_OPCWCF.SecureWelreZo(ToByte(parameters)))
                        End If
                    Catch ex As Exception
                        ' A failed host query drops the channel and any remote host selection, and
                        ' ResultNodes stays Nothing, so no hosts are added.
                        ButtonSelectNode.Background = Brushes.Firebrick
                        ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                        m_RemoteSCADAHostNameSelected = ""
                        CloseService(m_OPCWCF)
                        m_OPCWCF = Nothing
                    End Try
                    If Not ResultNodes Is Nothing Then
                        If ResultNodes(0).ToString = "Success" Then
                            Nodes = CType(ResultNodes(1), String())
                            ' The host controls are enabled, and the first host is preselected,
                            ' only when the reply holds at least one name. An empty list leaves
                            ' them disabled.
                            If Nodes.GetLength(0) > 0 Then
                                For Each Nde As String In Nodes
                                    ComboBoxRemoteSCADANodes.Items.Add(Nde)
                                Next
                                ButtonSelectRemoteSCADANode.IsEnabled = True
                                ComboBoxRemoteSCADANodes.IsEnabled = True
                                ComboBoxRemoteSCADANodes.SelectedIndex = 0
                            End If
                        End If
                    End If

                End If
            End If


            ' Group names are requested only from endpoints at version 128 or higher. Below that,
            ' tempString stays Nothing and the "Cannot Retrieve" message appears.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim cred2 As ClassUserAndPassword

                ' Looked up with both the node and the remote host name, so a remote request can
                ' carry the remote host's credentials while the outer secure call still uses
                ' cred1, the network credentials.
                cred2 = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And CBool(m_OPCWCF.UseProtobuf()) = True Then
                    Dim protostreamOP As New IO.MemoryStream

                    Dim vup As New Ver_User_Pass
                    vup.Version = 1
                    ' Three payload forms exist. Below version 311 it carries the plain user name
                    ' and encrypted password. At 311 or higher through a remote host, the name is
                    ' blank and EncryptedPassword carries ComputeABAsString of the remote
                    ' credentials. At 311 or higher directly, both fields are left unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        vup.UserName = cred2.User
                        vup.EncryptedPassword = cred2.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            vup.UserName = ""
                            vup.EncryptedPassword = ComputeABAsString(cred2.User, cred2.PasswordEncrypted)
                        End If
                    End If
                    ProtoBuf.Serializer.Serialize(protostreamOP, vup)
                    Dim bytesVup() As Byte = protostreamOP.ToArray
                    Dim protostreamPacket As New IO.MemoryStream
                    Dim OP As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        OP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        OP.LDCMode = LDC_Handling_Modes.Remote_Request
                        OP.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    OP.CommandNumber = command.SecureGetAllAlarmGroups
                    OP.DataAsBytes = bytesVup
                    ProtoBuf.Serializer.Serialize(protostreamPacket, OP)
                    Dim bytesOP() As Byte = protostreamPacket.ToArray
                    Dim bytesOPsecure() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOP, cred1.User, cred1.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                    Dim serStreamOP As New IO.MemoryStream(bytesOPsecure)
                    ' Reply layout: element 0 is the status, and on "Success" the remaining
                    ' elements are the group names.
                    tempString = ProtoBuf.Serializer.Deserialize(Of String())(serStreamOP)
                Else
                    ' Legacy group request. The remote form wraps {1, user, password} in the
                    ' six-slot routing layout. The direct form uses the three-slot layout with the
                    ' same inner array.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim parametersOld(5) As Object
                        parametersOld(0) = 2
                        parametersOld(1) = 1
                        parametersOld(2) = m_RemoteSCADAHostNameSelected
                        parametersOld(3) = ""
                        parametersOld(4) = "SecureGetAllAlarmGroups"
                        Dim inside_paramsOld(2) As Object
                        inside_paramsOld(0) = 1
                        inside_paramsOld(1) = cred2.User
                        inside_paramsOld(2) = cred2.PasswordEncrypted
                        parametersOld(5) = inside_paramsOld
                        tempString = DirectCast(FromByte(m_OPCWCF.SecureWelreZo(ToByte(parametersOld))), String())
                    Else

                        Dim parameters(2) As Object
                        parameters(0) = 1
                        parameters(1) = "SecureGetAllAlarmGroups"
                        Dim inside_params(2) As Object
                        inside_params(0) = 1
                        inside_params(1) = cred2.User
                        inside_params(2) = cred2.PasswordEncrypted
                        parameters(2) = inside_params
                        tempString = CType(FromByte(m_OPCWCF.SecureWelreZo(ToByte(parameters))), String())
                    End If
                End If
            End If

            If tempString Is Nothing Then
                MessageBox.Show("Cannot Retrieve Alarm Groups On Selected Network Node", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf tempString(0) = "Success" Then
                Dim count As Integer = 0
                For Each AlarmGroupName As String In tempString

                    If count > 0 Then
                        Dim NewAlarmGroup As New ClassAlarmGroup
                        NewAlarmGroup.AlarmGroupName = AlarmGroupName
                        AlarmGroupListView.Items.Add(NewAlarmGroup)
                    End If
                    count = count + 1

                Next
            Else
                ' On a non-success status, element 1 is expected to hold the error text.
                MessageBox.Show(tempString(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

        Catch ex As Exception

            ' Any failure during the queries clears all routing and version state and forgets the
            ' node. A later refresh therefore needs SelectNetworkNode or the Loaded handler to set
            ' m_NetworkNode again.
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            m_LastSelectedWelreZoVersion = 0
            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.ShowDialog()
            m_NetworkNode = ""
            Exit Sub
        End Try

        'now load groups that were checked before
        Try
            ' Previously chosen groups are the same object instances on every refresh, so the
            ' Contains check stops them being added twice when RefreshGroups runs again.
            For Each AlarmGroupToload As ClassAlarmGroup In m_LocalAlarmGroupList
                If AlarmGroupListViewFinal.Items.Contains(AlarmGroupToload) = False Then 'make sure alarm group is not already in list
                    AlarmGroupListViewFinal.Items.Add(AlarmGroupToload)
                End If
            Next
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Late-bound handler that adds the double-clicked item's Content to the final list. The sender
    ''' must expose a Content property, and a value already in the list is ignored.
    ''' </summary>
    Private Sub AddItemDoubleClick(ByVal Sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)

        If AlarmGroupListViewFinal.Items.Contains(Sender.content) = False Then 'make sure alarm group is not already in list
            AlarmGroupListViewFinal.Items.Add(Sender.content)
        End If

    End Sub
    Private Sub RemoveItemDoubleClick(ByVal Sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)

        ' Removes the double-clicked entry; ItemCollection.Remove does nothing if the item is
        ' absent.
        AlarmGroupListViewFinal.Items.Remove(Sender.content)


    End Sub
    ''' <summary>
    ''' Merges the saved node list into the combo's source without duplicates and selects the last
    ''' browsed node. When no node was set before the dialog opened, it connects to that node and
    ''' loads its groups right away.
    ''' </summary>
    Private Sub AlarmGroupBrowser_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Settings_NodeList.Count > 0 Then
            For Each kvp In Settings_NodeList
                If m_NetworkNodesList.Contains(CStr(kvp)) = False Then
                    m_NetworkNodesList.Add(CStr(kvp))
                End If
            Next
        End If
        ComboBoxNetworkNodes.ItemsSource = m_NetworkNodesList
        For Each citem In ComboBoxNetworkNodes.Items
            ' Matches combo items against the saved node name by plain string equality; the first
            ' match is selected.
            If citem = Settings_LastSelectedAlarmGroupBrowse Then
                ComboBoxNetworkNodes.SelectedItem = citem
                Exit For
            End If
        Next


        ' A node already set before loading is not refreshed automatically.
        If m_NetworkNode = "" Then
            m_NetworkNode = ComboBoxNetworkNodes.Text
            RefreshGroups(False)
        End If

        ' Set last, so SelectionChanged events raised while binding and preselecting above do not
        ' clear the group list.
        m_LoadedOnce = True
    End Sub
    ''' <summary>
    ''' Returns True when m_OPCWCF is a verified channel for NetworkNode. Otherwise it tears down
    ''' the old channel, parses the host and ports, requires an IPv4 address for the host, and opens
    ''' TCP on the primary or backup port, or WCF, as CheckPreferredNetwork decides. It then proves
    ''' the channel by reading a version of at least 1. If primary-port TCP cannot be verified, the
    ''' backup port is tried once.
    ''' </summary>
    Private Function GetWelreZoService(ByVal NetworkNode As String) As Boolean

        ' The cache hit needs an exact string match, so "host" and "host:58727" count as different
        ' nodes and the second forces a reconnect.
        If Not m_OPCWCF Is Nothing And NetworkNode = ServiceNodeRetrieved Then
            Return True
        Else

            Dim cred As ClassUserAndPassword

            cred = GetNetworkUserAndPassword(NetworkNode)

            ' State is reset before reconnecting, so every early return below leaves the dialog
            ' showing "not connected" with no remote host selected.
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            ServiceNodeRetrieved = ""
            Try
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing
            Catch

            End Try

            Try

                ' Defaults used when a port text box does not convert to Int32.
                Dim BackupPortNumber As Integer = 58737
                Dim PortNumber As Integer = 58727
                Try
                    BackupPortNumber = Convert.ToInt32(TextBoxBackupPort.Text)
                Catch ex As Exception

                End Try
                Try
                    PortNumber = Convert.ToInt32(TextBoxTCPPort.Text)
                Catch ex As Exception

                End Try

                Dim PrimaryPortNumber As Integer = PortNumber
                Dim BackupPortNumberUsed As Integer = BackupPortNumber
                Dim HostName As String = NetworkNode
                ' Port suffixes override the text boxes. For "srv:5000", the primary becomes 5000
                ' and the backup comes from its box. For "srv:5000:5001", the first split gives
                ' "5001" and "srv:5000"; the second colon makes 5001 the backup, 5000 the primary,
                ' and "srv" the host. A piece that is not numeric leaves the earlier value in
                ' place.
                Dim LastIndexOfColon As Integer = NetworkNode.LastIndexOf(":")
                If LastIndexOfColon > -1 Then
                    Dim portstr As String = NetworkNode.Remove(0, LastIndexOfColon + 1)
                    HostName = NetworkNode.Remove(LastIndexOfColon)
                    LastIndexOfColon = HostName.LastIndexOf(":")
                    If LastIndexOfColon > -1 Then
                        Try
                            BackupPortNumberUsed = Convert.ToInt32(portstr)
                        Catch

                        End Try
                        portstr = HostName.Remove(0, LastIndexOfColon + 1)
                        HostName = HostName.Remove(LastIndexOfColon)
                    End If
                    Try
                        PrimaryPortNumber = Convert.ToInt32(portstr)
                    Catch

                    End Try
                End If
                ' Name resolution failures throw into the outer catch and return False. The loop
                ' only checks that an IPv4 address exists; the host name, not the address, is what
                ' gets connected.
                Dim ips() As Net.IPAddress = System.Net.Dns.GetHostAddresses(HostName)
                Dim FoundIP As Boolean = False
                For Each tryip As Net.IPAddress In ips
                    If tryip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        FoundIP = True
                        Exit For
                    End If
                Next
                If FoundIP = False Then
                    ButtonSelectNode.Background = Brushes.Firebrick
                    ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                    m_RemoteSCADAHostNameSelected = ""
                    m_OPCWCF = Nothing
                    Return False

                End If


                ' The last argument is False on this first choice. The retry after a failed
                ' primary-port probe passes True to get a backup-port decision.
                Dim CheckResult As Integer = CheckPreferredNetwork(HostName, PrimaryPortNumber, BackupPortNumberUsed, False)

                If CheckResult = ENextConnectionType.NextConnectionType_TryNone Then
                    ' The 214 grey on both checkbox labels shows that neither TCP port is in use;
                    ' lime green marks the port actually chosen.
                    CheckBoxUseTCP.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    CheckBoxUseBackup.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    ButtonSelectNode.Background = Brushes.Firebrick
                    ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                    m_RemoteSCADAHostNameSelected = ""
                    m_OPCWCF = Nothing
                    Return False
                End If

                Select Case CheckResult
                    Case ENextConnectionType.NextConnectionType_UseTCP
                        CheckBoxUseTCP.Foreground = Brushes.LimeGreen
                        CheckBoxUseBackup.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                        Dim tcpC As New OASTCPClient
                        tcpC.Connect(HostName, PrimaryPortNumber)
                        m_OPCWCF = tcpC

                    Case ENextConnectionType.NextConnectionType_UseBackup
                        CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                        CheckBoxUseTCP.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                        Dim tcpC As New OASTCPClient
                        tcpC.Connect(HostName, BackupPortNumberUsed)
                        m_OPCWCF = tcpC


                    ' The WCF path always uses port 58724 on the resolved host name and ignores
                    ' both port numbers. Security is off, and message size and reader quotas are
                    ' raised to Int32.MaxValue.
                    Case ENextConnectionType.NextConnectionType_UseWCF
                        CheckBoxUseTCP.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                        CheckBoxUseBackup.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                        Dim portstr As String = HostName & ":58724"
                        Dim EP As String = "net.tcp://" & portstr & "/WelreZoService/OPCWCF/"
                        Dim EndPointNew As New System.ServiceModel.EndpointAddress(New Uri(EP), New AddressHeader() {})
                        Dim bind = New System.ServiceModel.NetTcpBinding()
                        bind.Security.Mode = SecurityMode.None
                        bind.MaxReceivedMessageSize = Int32.MaxValue

                        Dim quotas As XmlDictionaryReaderQuotas = New XmlDictionaryReaderQuotas()
                        quotas.MaxArrayLength = Int32.MaxValue
                        quotas.MaxBytesPerRead = Int32.MaxValue
                        quotas.MaxDepth = Int32.MaxValue
                        bind.GetType().GetProperty("ReaderQuotas").SetValue(bind, quotas, Nothing)
                        bind.Security.Mode = SecurityMode.None


                        Dim Fact = New ChannelFactory(Of IOPCWCF)(bind, EndPointNew)
                        m_OPCWCF = Fact.CreateChannel()
                        ' The one-hour operation timeout is applied only if the factory reports
                        ' Opened; otherwise the channel keeps the binding's default timeout.
                        If Fact.State = CommunicationState.Opened Then
                            DirectCast(m_OPCWCF, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                        End If
                End Select


                ' Probes the base node's version over the new channel. DoNotHandleLDC keeps the
                ' request on the base node. The result goes into m_LastSelectedWelreZoVersion,
                ' which the login paths check.
                Dim OldMethod As Boolean = False

                Try

                    Dim protostreamOP As New IO.MemoryStream
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(protostreamOP, VersionRequest)
                    Dim bytesOP() As Byte = protostreamOP.ToArray

                    Dim protostreamVer As New IO.MemoryStream
                    Dim OP As New FENREVELPacket

                    OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    OP.LDCMode = LDC_Handling_Modes.DoNotHandleLDC

                    OP.CommandNumber = command.GetFENREVELVersion
                    OP.DataAsBytes = bytesOP
                    ProtoBuf.Serializer.Serialize(protostreamVer, OP)
                    Dim bytesOPVer() As Byte = protostreamVer.ToArray
                    Dim bytesOPsecureVer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOPVer, cred.User, cred.PasswordEncrypted, False)
                    Dim serStream As New IO.MemoryStream(bytesOPsecureVer)
                    Dim Response As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(serStream)
                    Dim version As Integer = Response.FENREVELVersion
                    If version < 1 Then
                        OldMethod = True
                    Else
                        m_LastSelectedWelreZoVersion = version
                    End If

                Catch ex As Exception
                    OldMethod = True
                End Try

                ' Legacy fallback with the direct three-slot layout. If it also throws and the
                ' channel was primary-port TCP, the backup port is asked for. On success the
                ' channel is switched to it and re-probed, but only with the protobuf request.
                If OldMethod = True Then

                    Try
                        Dim version_params1(2) As Object
                        version_params1(0) = 1
                        version_params1(1) = "GetVersion"
                        Dim inside_params1(0) As Object
                        inside_params1(0) = 6
                        version_params1(2) = inside_params1
                        Dim secureversion() As Object = FromByte(m_OPCWCF.SecureWelreZo(ToByte(version_params1)))
                        m_LastSelectedWelreZoVersion = secureversion(0)
                    Catch ex As Exception
                        m_LastSelectedWelreZoVersion = 0

                        If CheckResult = ENextConnectionType.NextConnectionType_UseTCP Then 'We tried to connect with TCP using the Main Port Number
                            'We could not validate (WelreZoVersion>=1) using TCP using the Main Port so try using Backup Port Number
                            CheckResult = CheckPreferredNetwork(HostName, PrimaryPortNumber, BackupPortNumberUsed, True)
                            If CheckResult = ENextConnectionType.NextConnectionType_UseBackup Then
                                CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                                CheckBoxUseTCP.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                                CloseService(m_OPCWCF)
                                Dim tcpC As New OASTCPClient
                                tcpC.Connect(HostName, BackupPortNumberUsed)
                                m_OPCWCF = tcpC

                                Dim protostreamOP As New IO.MemoryStream
                                Dim VersionRequest As Integer = 6
                                ProtoBuf.Serializer.Serialize(protostreamOP, VersionRequest)
                                Dim bytesOP() As Byte = protostreamOP.ToArray

                                Dim protostreamVer As New IO.MemoryStream
                                Dim OP As New FENREVELPacket

                                OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                OP.LDCMode = LDC_Handling_Modes.DoNotHandleLDC

                                OP.CommandNumber = command.GetFENREVELVersion
                                OP.DataAsBytes = bytesOP
                                ProtoBuf.Serializer.Serialize(protostreamVer, OP)
                                Dim bytesOPVer() As Byte = protostreamVer.ToArray
                                Dim bytesOPsecureVer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOPVer, cred.User, cred.PasswordEncrypted, False)
                                Dim serStream As New IO.MemoryStream(bytesOPsecureVer)
                                Dim Response As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(serStream)
                                Dim version As Integer = Response.FENREVELVersion
                                If version < 1 Then
                                    OldMethod = True
                                Else
                                    m_LastSelectedWelreZoVersion = version
                                End If

                            Else
                                CheckBoxUseTCP.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))
                                CheckBoxUseBackup.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 214, 214, 214))

                            End If


                        End If
                    End Try
                End If
                ' Single acceptance gate. Any path above that leaves the version below 1,
                ' including a failed backup probe, ends up in the catch, which closes the channel
                ' and returns False.
                If m_LastSelectedWelreZoVersion < 1 Then Throw New Exception("Unable to retrieve the service version")

                ServiceNodeRetrieved = NetworkNode

            Catch ex As Exception
                ButtonSelectNode.Background = Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing
                Return False
            End Try
            ' Recorded so the next call for the same node string returns the cached channel
            ' without probing again.
            ServiceNodeRetrieved = NetworkNode
            Return True
        End If
    End Function

    Private Sub ComboBoxNetworkNodes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxNetworkNodes.SelectionChanged
        ' After the first load, changing the node clears only the available list. The final list
        ' keeps its choices until OK or Cancel.
        If m_LoadedOnce = True Then
            AlarmGroupListView.Items.Clear()

        End If

    End Sub
    Private Sub ButtonSelectRemoteSCADANode_Click(sender As Object, e As EventArgs) Handles ButtonSelectRemoteSCADANode.Click
        SelectRemoteSCADANode()
    End Sub
    ''' <summary>
    ''' Routes requests through the remote host selected in ComboBoxRemoteSCADANodes. It logs into
    ''' that host if needed, probes the host's version through the base node, and accepts the host
    ''' only at version 140 or higher, then reloads the groups in remote mode. The base node's
    ''' channel must already be connected, since m_OPCWCF is used directly.
    ''' </summary>
    Friend Sub SelectRemoteSCADANode()
        ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        m_RemoteSCADAHostNameSelected = ""
        If ComboBoxRemoteSCADANodes.SelectedItem Is Nothing Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim tempRSCADAstr As String = ComboBoxRemoteSCADANodes.SelectedItem.ToString
        If tempRSCADAstr = "" Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Try
            Dim cred As ClassUserAndPassword

            cred = GetNetworkUserAndPassword(m_NetworkNode)
            If tempRSCADAstr <> "" Then
                ' Logs in only when no credentials are stored for this node and host pair.
                If CheckForLDCUser(m_NetworkNode, tempRSCADAstr) = False Then
                    Dim W = New dlgLogin()
                    W.Owner = Me
                    W.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    W.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                    Dim LoginNetwork As String = tempRSCADAstr
                    If LoginNetwork.Contains("_") Then
                        LoginNetwork = "_" & LoginNetwork
                    End If
                    W.labelnetwork.Content = LoginNetwork
                    W.row2.Height = New GridLength(0)
                    W.Title = "Log Into LDC Node"
                    If W.ShowDialog Then
                        ' This check uses the base node's version, because the base node receives
                        ' and forwards the verification packet.
                        If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then


                            Dim Username As String = W.tbUser.Text
                            Dim Password As String = W.tbPassword.Password
                            Dim EncryptedPass As String = ""
                            If Password <> "" Then
                                Dim en As New ClassSecEncrypt("<encryption-key>")
                                EncryptedPass = en.EncryptData(Password)
                            End If
                            Dim ContinueLogingIn As Boolean = True
                            Dim TimesTriedLoggin As Integer = 0
                            Do While ContinueLogingIn = True
                                'Send the new username and pass to verify
                                Dim vup As New Ver_User_Pass
                                vup.Version = 1
                                ' Below version 311 the host credentials go in plain fields. From
                                ' 311 the name is blank and EncryptedPassword carries
                                ' ComputeABAsString of the entered name and encrypted password.
                                If m_LastSelectedWelreZoVersion < 311 Then
                                    vup.UserName = Username
                                    vup.EncryptedPassword = EncryptedPass
                                Else
                                    If tempRSCADAstr <> "" Then
                                        vup.UserName = ""
                                        vup.EncryptedPassword = ComputeABAsString(Username, EncryptedPass)
                                    End If
                                End If
                                Dim protostream As New IO.MemoryStream
                                ProtoBuf.Serializer.Serialize(protostream, vup)
                                Dim bytesvup() As Byte = protostream.ToArray

                                Dim protostreamOP As New IO.MemoryStream
                                Dim OP As New FENREVELPacket
                                If tempRSCADAstr <> "" Then
                                    OP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    OP.LDCMode = LDC_Handling_Modes.Remote_Request
                                    OP.LDCHost = tempRSCADAstr
                                Else
                                    OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                OP.CommandNumber = command.Ver_Vefiry_User_Pass
                                OP.DataAsBytes = bytesvup
                                ProtoBuf.Serializer.Serialize(protostreamOP, OP)
                                Dim bytesOP() As Byte = protostreamOP.ToArray
                                ' The outer secure call always authenticates with the network
                                ' credentials read before the loop; only the inner payload changes
                                ' between attempts.
                                Dim bytesOPsecure() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOP, cred.User, cred.PasswordEncrypted, (tempRSCADAstr <> ""))
                                Dim serStream As New IO.MemoryStream(bytesOPsecure)
                                Dim ResponseParams() As String = ProtoBuf.Serializer.Deserialize(Of String())(serStream)
                                ' The retry limit is the same as for the network login: the
                                ' seventh failed response ends the loop with the server's message.
                                If ResponseParams(0) <> "Success" Then
                                    If TimesTriedLoggin > 5 Then
                                        ContinueLogingIn = False
                                        MessageBox.Show(ResponseParams(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Else

                                        Dim W1 = New dlgLogin()
                                        W1.Owner = Me
                                        W1.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                        W1.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                                        W1.labelnetwork.Content = ResponseParams(1)
                                        W1.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                        W1.row2.Height = New GridLength(0)
                                        W1.Title = "Authentication Failure"
                                        If W1.ShowDialog Then
                                            Username = W1.tbUser.Text
                                            Password = W1.tbPassword.Password
                                            If Password <> "" Then
                                                Dim en As New ClassSecEncrypt("<encryption-key>")
                                                EncryptedPass = en.EncryptData(Password)
                                            Else
                                                EncryptedPass = ""
                                            End If

                                        Else
                                            ContinueLogingIn = False
                                        End If


                                    End If
                                Else
                                    'Set the credentials
                                    LogInLDC(Username, Password, m_NetworkNode, tempRSCADAstr)
                                    parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()
                                    ContinueLogingIn = False
                                End If
                                TimesTriedLoggin = TimesTriedLoggin + 1
                            Loop
                        End If
                    End If

                End If
            End If


            ' Probes the remote host's version through the base node and stores it as the routed
            ' version, so RefreshGroups's gates then apply to the host.
            Dim OldMethod As Boolean = False

            If m_LastSelectedWelreZoVersion >= 300 And CBool(m_OPCWCF.UseProtobuf()) = True Then
                Try

                    Dim protostreamOP As New IO.MemoryStream
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(protostreamOP, VersionRequest)
                    Dim bytesOP() As Byte = protostreamOP.ToArray

                    Dim protostreamVer As New IO.MemoryStream
                    Dim OP As New FENREVELPacket
                    If tempRSCADAstr <> "" Then
                        OP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        OP.LDCMode = LDC_Handling_Modes.Remote_Request
                        OP.LDCHost = tempRSCADAstr
                    Else
                        OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    OP.CommandNumber = command.GetFENREVELVersion
                    OP.DataAsBytes = bytesOP
                    ProtoBuf.Serializer.Serialize(protostreamVer, OP)
                    Dim bytesOPVer() As Byte = protostreamVer.ToArray
                    Dim bytesOPsecureVer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytesOPVer, cred.User, cred.PasswordEncrypted, (tempRSCADAstr <> ""))
                    Dim serStream As New IO.MemoryStream(bytesOPsecureVer)
                    Dim Response As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(serStream)
                    Dim version As Integer = Response.FENREVELVersion
                    If version < 1 Then
                        OldMethod = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = version
                    End If
                Catch ex As Exception
                    OldMethod = True
                End Try
            Else
                OldMethod = True
            End If

            ' The legacy probe always uses the six-slot remote layout, because tempRSCADAstr is
            ' known to be non-empty here.
            If OldMethod = True Then
                Dim version_params1(5) As Object
                Dim inside_params1(0) As Object
                version_params1(0) = 2
                version_params1(1) = 1
                version_params1(2) = tempRSCADAstr
                version_params1(3) = ""
                version_params1(4) = "GetVersion"
                inside_params1(0) = 6
                version_params1(5) = inside_params1
                Dim secureversion() As Object = FromByte(m_OPCWCF.SecureWelreZo(ToByte(version_params1)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = secureversion(0)
            End If
            ' Version 140 is the same threshold RefreshGroups uses to list remote hosts. Below it,
            ' the host stays unselected and the user is told to upgrade.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                ButtonSelectRemoteSCADANode.Background = Brushes.Green

                ' Set before RefreshGroups(True), which reads it to route the group request to
                ' this host.
                m_RemoteSCADAHostNameSelected = tempRSCADAstr
                RefreshGroups(True)
            Else
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                MessageBox.Show("Upgrade Network SCADA Service to support Remote SCADA Hosting", OEM_Engine_Service & " selected does not support Remote SCADA Hosting", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' The channel reference is dropped, so the next GetWelreZoService call sees Nothing
            ' and rebuilds the connection even for the same node.
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            Try
                m_OPCWCF = Nothing
            Catch

            End Try

        End Try

    End Sub
    ''' <summary>
    ''' Replaces the caller's list with the final list's items in their displayed order. Cancel
    ''' closes without touching m_LocalAlarmGroupList and without setting DialogResult.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        m_LocalAlarmGroupList.Clear()
        For Each AlarmGroupInList As ClassAlarmGroup In AlarmGroupListViewFinal.Items
            m_LocalAlarmGroupList.Add(AlarmGroupInList)
        Next
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Repeats the constructor's rule so that the highlight follows manual edits of the primary
    ''' port.
    ''' </summary>
    Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If
    End Sub


End Class
