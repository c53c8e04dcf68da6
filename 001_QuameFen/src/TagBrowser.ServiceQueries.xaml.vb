Imports System.ServiceModel
Imports BeldaTo.WelreZoService
Imports System.IO
Imports ProtoBuf
Imports System.Net
Imports QuameFen.OASTCP
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TreeView = System.Windows.Controls.TreeView

Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Asks the connected service, or the selected remote node, for its OPC server names. It
    ''' returns them without the leading status element, or returns Nothing after showing an error.
    ''' It first refreshes m_LastSelectedWelreZoVersionBaseOrRemoteSCADA with a version probe,
    ''' because that value decides the path: refusal below 44, no request from 44 to 127, the legacy
    ''' SecureWelreZo call from 128, and the protobuf packet from 300 when the connection has
    ''' UseProtobuf set. In the 44 to 127 range commandRetVal stays Nothing, so the list error is
    ''' shown.
    ''' </summary>
    Private Function ShowOPCServers(NetworkNode As String, Optional ByRef RootNode As TreeViewItem = Nothing) As String()
        ' Groups-only browsing never lists OPC servers, so the method leaves before any connection
        ' is attempted.
        If BrowseGroupsOnly Then
            Return Nothing
        End If

        ' GetWelreZoService reuses the open connection when the node is unchanged. Otherwise it
        ' reconnects, and a failure there ends the call with the connect-error dialog.
        If Not GetWelreZoService(NetworkNode) Then
            Dim ServiceConnectError As New FormServiceConnectError()
            ServiceConnectError.ShowDialog()
            Return Nothing
        End If

        CheckIfDifferentWelreZo()

        ' cu supplies the network-level credentials for every transport call in this method. cu2,
        ' fetched further down, supplies the credentials placed inside the request payload.
        Dim cu As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)

        Try
            Dim UseLastVersionOfGetServers As Boolean = False

            ' The protobuf probe is tried only when the cached version is at least 300 and the
            ' connection uses protobuf. An exception inside it, or a reported version under 1,
            ' sets the flag so that the legacy GetVersion call runs instead.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                Try
                    Dim memStream As IO.MemoryStream
                    Dim parBytes As Byte()

                    'create packet
                    '=======================================================
                    memStream = New IO.MemoryStream
                    Serializer.Serialize(memStream, 6) 'specify version of command
                    parBytes = memStream.ToArray

                    Dim packetMemStream As IO.MemoryStream
                    Dim PacketBytes As Byte()

                    packetMemStream = New IO.MemoryStream

                    Dim newPacket As New FENREVELPacket

                    ' Packets for a selected remote node use version 2, with Remote_Request mode
                    ' and the host name. Packets for the connected service itself use version 1.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        newPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        newPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        newPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    newPacket.CommandNumber = 300
                    newPacket.DataAsBytes = parBytes

                    Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                    PacketBytes = packetMemStream.ToArray

                    Dim returnBytes As Byte()

                    ' The last argument tells the transport whether the packet is addressed to a
                    ' remote node.
                    returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu.User, cu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Dim returnMemStream As New IO.MemoryStream(returnBytes)
                    Dim returnPacket As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(returnMemStream)

                    If returnPacket.FENREVELVersion < 1 Then
                        UseLastVersionOfGetServers = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = returnPacket.FENREVELVersion
                    End If
                Catch ex As Exception
                    UseLastVersionOfGetServers = True
                End Try
            Else
                UseLastVersionOfGetServers = True
            End If

            If UseLastVersionOfGetServers Then
                ' Legacy commands are object arrays. A local call is {1, "GetVersion", params},
                ' while a remote call becomes the six-element {2, 1, host, "", "GetVersion",
                ' params}, which replaces the three-element array.
                Dim cmdCmd(2) As Object
                Dim parCmd(0) As Object

                parCmd(0) = 6 'specify version of packet

                If m_RemoteSCADAHostNameSelected <> "" Then
                    cmdCmd = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", parCmd}
                Else
                    cmdCmd(0) = 1
                    cmdCmd(1) = "GetVersion"
                    cmdCmd(2) = parCmd
                End If

                ' Element 0 of the decoded reply is taken as the version. If this throws, the
                ' outer catch marks the connection offline, but execution continues with the
                ' version value held before the probe.
                Dim retobj() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo((ClassByteConvert.ToByte(cmdCmd))))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = retobj(0)
            End If
        Catch ex As Exception
            SetAsOffline()
        End Try

        ' The value checked here is either the freshly probed version or, if the probe threw, the
        ' previously cached one. For example, a cached 0 ends the call at this point.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 44 Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot Retrieve DirectOPC access on this version of the " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If

        ' Tag selection is disabled while the list is fetched. Each error exit below sets it back
        ' to True, while the successful return leaves it False.
        EnableTagSelection = False
        Dim commandRetVal() As String

        Dim AppGUID As String
        Dim ServerNodeName As String

        If ServerNodeName = "" Then
            AppGUID = "L" + GetInstanceGUID()
        Else
            AppGUID = "R" + GetInstanceGUID()
        End If

        Dim SpecVersion As Integer = 0

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            ' The payload credentials come from GetUserAndPassword with the remote host name, so
            ' they can differ from the network credentials in cu.
            Dim cu2 As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    '=======================================================
                    Dim memStream As IO.MemoryStream
                    Dim parBytes As Byte()

                    'create packet
                    '=======================================================
                    memStream = New IO.MemoryStream

                    Dim newPar As New Get_List_Of_OPCServers_3
                    newPar.Version = 1
                    ' Below 311 the plain user name and encrypted password go into the payload.
                    ' From 311 on, only a remote node gets credentials there: an empty user name
                    ' and a string computed from both values. A local request from 311 on carries
                    ' neither.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        newPar.UserName = cu2.User
                        newPar.EncryptedPassword = cu2.PasswordEncrypted
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        newPar.UserName = ""
                        newPar.EncryptedPassword = ABFunctions.ComputeABAsString(cu2.User, cu2.PasswordEncrypted)
                    End If
                    newPar.NodeName = ServerNodeName
                    newPar.SendAppGUID = AppGUID
                    newPar.SpecVersion = SpecVersion

                    Serializer.Serialize(Of Get_List_Of_OPCServers_3)(memStream, newPar)
                    parBytes = memStream.ToArray

                    Dim packetMemStream As IO.MemoryStream
                    Dim PacketBytes As Byte()

                    packetMemStream = New IO.MemoryStream

                    Dim newPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        newPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        newPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        newPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    newPacket.CommandNumber = 282
                    newPacket.DataAsBytes = parBytes

                    Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                    PacketBytes = packetMemStream.ToArray

                    Dim returnBytes As Byte()

                    ' The transport call still uses the network credentials from cu, not the
                    ' payload credentials from cu2.
                    returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu.User, cu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Dim ErrorSA As Boolean = False

                    ' From 311 on the reply must be unpacked before it can be deserialized. The
                    ' first key is computed from cu2. The second key is that same string for a
                    ' remote node, or the connection's BaseInstanceID for the local service.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim PBPassword As String = ""

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            PBPassword = ABFunctions.ComputeABAsString(cu2.User, cu2.PasswordEncrypted)
                        Else
                            PBPassword = m_OPCWCF.BaseInstanceID
                        End If

                        Try
                            returnBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(cu2.User, cu2.PasswordEncrypted), PBPassword, returnBytes)
                        Catch
                            ' If unpacking fails, a synthetic error reply is built. It then takes
                            ' the non-Success branch below, which shows "Invalid security access."
                            ' as the message.
                            commandRetVal = {"Error", "Invalid security access."}
                            ErrorSA = True
                        End Try
                    End If

                    If ErrorSA = False Then
                        ' The unpacked (or, below 311, raw) bytes are read as a string array whose
                        ' element 0 is the status.
                        commandRetVal = Serializer.Deserialize(Of String())(New IO.MemoryStream(returnBytes))
                    End If
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    ' The legacy remote form wraps the same six parameters in the remote command
                    ' layout. The local form below sends them directly.
                    commandRetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo((ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetListOfOPCServers3", New Object() {1, cu2.User, cu2.PasswordEncrypted, ServerNodeName, AppGUID, SpecVersion}}))))
                Else
                    commandRetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureGetListOfOPCServers3", New Object() {1, cu2.User, cu2.PasswordEncrypted, ServerNodeName, AppGUID, SpecVersion}})))
                End If
            Catch ex As Exception
                ' A failed request leaves commandRetVal Nothing, which produces the generic list
                ' error below.
                SetAsOffline()
            End Try
        End If

        ' commandRetVal is Nothing in two cases: when no request was made (version below 128), or
        ' when the request threw.
        If commandRetVal Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning OPC Server List", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            EnableTagSelection = True
            Return Nothing
        End If

        ' The status element is stripped off. For example, {"Success","S1","S2"} gives ReDim
        ' listOfOPCServers(1), and the loop copies the rest into {"S1","S2"}. A lone {"Success"}
        ' gives ReDim(-1), an empty array.
        Dim listOfOPCServers() As String

        'check for error in command
        If commandRetVal(0) = "Success" Then
            'remove result string return from return array.
            ReDim listOfOPCServers(commandRetVal.GetLength(0) - 2)
            For i As Integer = 1 To commandRetVal.GetLength(0) - 1
                listOfOPCServers(i - 1) = commandRetVal(i)
            Next
        Else
            ' For a non-Success reply, element 1 is read as the error text, so every error reply
            ' must carry at least two elements.
            Xceed.Wpf.Toolkit.MessageBox.Show(commandRetVal(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
            EnableTagSelection = True
            Return Nothing
        End If

        If listOfOPCServers Is Nothing Then
            Return Nothing
        Else
            ' Even after a Success status, a remaining list whose first entry is "Error" is
            ' reported as an error. For example, {"Success","Error","msg"} shows "msg" and returns
            ' Nothing.
            If listOfOPCServers.GetLength(0) > 1 Then
                If listOfOPCServers(0) = "Error" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show(listOfOPCServers(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
                    EnableTagSelection = True
                    Return Nothing
                End If
            End If
            Return listOfOPCServers
        End If

    End Function

    ''' <summary>
    ''' Returns the parameter names for FullTagPath, as reported by the connected service or the
    ''' selected remote node. In values-only mode it returns just {"Value"}. It refreshes the cached
    ''' version with the same probe used for the OPC server list, then picks the protobuf packet
    ''' (300 and up with protobuf) or the legacy call (128 and up). Below 128, or when the call
    ''' throws, it returns Nothing.
    ''' </summary>
    Private Function ShowParameters(NetworkNode As String, Optional FullTagPath As String = "", Optional ByRef RootNode As TreeViewItem = Nothing) As String()
        If BrowseGroupsOnly Then
            Return Nothing
        End If

        If Not GetWelreZoService(NetworkNode) Then
            Dim ServiceConnectError As New FormServiceConnectError()
            ServiceConnectError.ShowDialog()
            Return Nothing
        End If

        'get parameter names
        Dim cu2 As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)

        ' Here the network credentials fetched just above serve as the transport credentials for
        ' both the version probe and the parameter request.
        Try
            Dim UseLastVersionOfGetTags As Boolean = False

            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                Try
                    Dim memStream As IO.MemoryStream
                    Dim parBytes As Byte()

                    'create packet
                    '=======================================================
                    memStream = New IO.MemoryStream
                    Serializer.Serialize(memStream, 6) 'specify version of command
                    parBytes = memStream.ToArray

                    Dim packetMemStream As IO.MemoryStream
                    Dim PacketBytes As Byte()

                    packetMemStream = New IO.MemoryStream

                    Dim newPacket As New FENREVELPacket

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        newPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        newPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        newPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    newPacket.CommandNumber = 300
                    newPacket.DataAsBytes = parBytes

                    Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                    PacketBytes = packetMemStream.ToArray

                    Dim returnBytes As Byte()

                    returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu2.User, cu2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Dim returnMemStream As New IO.MemoryStream(returnBytes)
                    Dim returnPacket As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(returnMemStream)

                    If returnPacket.FENREVELVersion < 1 Then
                        UseLastVersionOfGetTags = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = returnPacket.FENREVELVersion
                    End If
                Catch ex As Exception
                    UseLastVersionOfGetTags = True
                End Try
            Else
                UseLastVersionOfGetTags = True
            End If

            If UseLastVersionOfGetTags Then
                Dim cmdCmd(2) As Object
                Dim parCmd(0) As Object

                parCmd(0) = 6 'specify version of packet

                If m_RemoteSCADAHostNameSelected <> "" Then
                    cmdCmd = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", parCmd}
                Else
                    cmdCmd(0) = 1
                    cmdCmd(1) = "GetVersion"
                    cmdCmd(2) = parCmd
                End If

                Dim retobj() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo((ClassByteConvert.ToByte(cmdCmd))))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = retobj(0)
            End If
        Catch ex As Exception
            SetAsOffline()
        End Try

        Dim commandRetVal() As Object

        ' In values-only browsing the list is fixed at {"Value"}, and no request is sent whatever
        ' the version.
        If BrowseValuesOnly Then
            commandRetVal = {"Value"}
        Else
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        '=======================================================
                        Dim memStream As IO.MemoryStream
                        Dim parBytes As Byte()

                        'create packet
                        '=======================================================
                        memStream = New IO.MemoryStream
                        ' The payload carries only the tag path. Unlike the server-list request,
                        ' it includes no credentials at any version.
                        Dim newPar As New Version_String
                        newPar.Version = 1
                        newPar.TheString = FullTagPath
                        Serializer.Serialize(Of Version_String)(memStream, newPar)
                        parBytes = memStream.ToArray

                        Dim packetMemStream As IO.MemoryStream
                        Dim PacketBytes As Byte()

                        packetMemStream = New IO.MemoryStream

                        Dim newPacket As New FENREVELPacket

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            newPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            newPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            newPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        newPacket.CommandNumber = 50
                        newPacket.DataAsBytes = parBytes

                        Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                        PacketBytes = packetMemStream.ToArray

                        Dim returnBytes As Byte()

                        returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu2.User, cu2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                        Dim returnMemStream As New IO.MemoryStream(returnBytes)
                        ' The deserialized string array is stored in an Object array variable, so
                        ' the copy below converts it back to strings.
                        commandRetVal = Serializer.Deserialize(Of String())(returnMemStream)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        commandRetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "GetParameterNames", New Object() {1, FullTagPath}})))
                    Else
                        commandRetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetParameterNames", New Object() {1, FullTagPath}})))
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
        End If

        ' Nothing here means one of two things: the version was below 128 outside values-only
        ' mode, or the request threw and the connection was marked offline.
        If commandRetVal Is Nothing Then
            Return Nothing
        End If

        ' No status element is removed. The reply is copied into a string array whole, so element
        ' 0 is returned with the rest.
        Dim listOfParameters(commandRetVal.GetLength(0) - 1) As String

        commandRetVal.CopyTo(listOfParameters, 0)

        Return listOfParameters
    End Function

    ''' <summary>
    ''' Makes sure m_OPCWCF is connected to NetworkNode. It returns True at once when that node is
    ''' already the connected one. Otherwise it clears the tree, lists and cached versions, parses
    ''' any ports from the node string, and chooses a TCP, backup or WCF route through
    ''' CheckPreferredNetwork. It then probes the service version, retrying once on the backup port
    ''' if the TCP route fails. ServiceNodeRetrieved is set only after a successful connect, which
    ''' is what enables the early return on the next call.
    ''' </summary>
    Private Function GetWelreZoService(NetworkNode As String) As Boolean
        ' Reconnection is skipped only when a connection exists and the requested node is the one
        ' already recorded. A node that differs only in its port suffix counts as a different
        ' node.
        If m_OPCWCF IsNot Nothing And NetworkNode = ServiceNodeRetrieved Then
            Return True
        End If

        ' A new connection discards the remote-node picker and selection, because those belong to
        ' the previously connected service.
        ButtonSelectRemoteSCADANode.Visibility = Visibility.Collapsed
        ComboBoxRemoteSCADANodes.Visibility = Visibility.Collapsed
        lblLDC.Visibility = Visibility.Collapsed
        m_RemoteSCADAHostNameSelected = ""

        ServiceNodeRetrieved = ""

        TreeViewTags.Items.Clear()
        ListViewVariables.Items.Clear()
        ClearParameterStrings()
        ' Both cached versions are reset to 0. If every version query below fails without
        ' throwing, they stay 0.
        m_LastSelectedWelreZoVersion = 0
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0

        Try
            m_OPCWCF = Nothing
        Catch
        End Try

        Try
            ' These defaults apply when the port text boxes hold no valid integer. Ports written
            ' into the node string override them.
            Dim BackupPort As Integer = 58737
            Dim TCPPort As Integer = 58727

            Try
                BackupPort = Convert.ToInt32(TextBoxBackupPort.Text)
            Catch
            End Try

            Try
                TCPPort = Convert.ToInt32(TextBoxTCPPort.Text)
            Catch
            End Try

            Dim NewTCPPort = TCPPort
            Dim NewBackupPort As Integer = BackupPort

            Dim SplitNode = NetworkNode

            ' The node string may end in ":tcp" or ":tcp:backup". For example, "host:1000:2000"
            ' first splits off "2000". A second colon is then found, so 2000 becomes the backup
            ' port, "1000" the TCP port, and "host" the address. With "host:1000" only the TCP
            ' port is taken from the string.
            Dim LastInd = NetworkNode.LastIndexOf(":")

            If LastInd > -1 Then
                Dim StrAfter0 = NetworkNode.Remove(0, LastInd + 1)

                SplitNode = NetworkNode.Remove(LastInd)

                LastInd = SplitNode.LastIndexOf(":")

                If LastInd > -1 Then
                    Try
                        NewBackupPort = Convert.ToInt32(StrAfter0)
                    Catch
                    End Try

                    StrAfter0 = SplitNode.Remove(0, LastInd + 1)

                    SplitNode = SplitNode.Remove(LastInd)
                End If

                Try
                    NewTCPPort = Convert.ToInt32(StrAfter0)
                Catch
                End Try
            End If

            'CheckPreferredNetwork needs IP address, so we make sure to refresh the IP address.
            Dim listOfIPAddress() As IPAddress = Dns.GetHostAddresses(SplitNode)
            Dim HasFoundV4 As Boolean = False

            ' The host must resolve to at least one IPv4 address. Otherwise the connection is
            ' marked offline and the method returns False. A resolution exception goes to the
            ' outer catch, which gives the same result.
            For Each ipa In listOfIPAddress
                If ipa.AddressFamily = AddressFamily.InterNetwork Then
                    HasFoundV4 = True
                    Exit For
                End If
            Next

            If HasFoundV4 = False Then
                SetAsOffline()
                CheckIfDifferentWelreZo()
                Return False
            End If

            ' The False argument marks this as the first route check. After a failed TCP version
            ' query, the check is repeated with True.
            Dim PreferredNetworkReturn As Integer = CheckPreferredNetwork(SplitNode, NewTCPPort, NewBackupPort, False)

            ' TryNone means no route is available, so the method marks the connection offline and
            ' returns False before creating any client.
            If PreferredNetworkReturn = ENextConnectionType.NextConnectionType_TryNone Then
                SetAsOffline()
                CheckIfDifferentWelreZo()
                Return False
            End If

            Select Case PreferredNetworkReturn
                Case ENextConnectionType.NextConnectionType_UseTCP

                    ' The active route's check box is shown in green, and the other one is reset
                    ' to the grey colour.
                    CheckBoxUseTCP.Foreground = Brushes.LimeGreen
                    CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))

                    Dim NewTCPCommunication As New OASTCPClient
                    NewTCPCommunication.Connect(SplitNode, NewTCPPort)
                    m_OPCWCF = NewTCPCommunication
                Case ENextConnectionType.NextConnectionType_UseBackup
                    CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                    CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                    Dim NewTCPCommunication As New OASTCPClient
                    NewTCPCommunication.Connect(SplitNode, NewBackupPort)
                    m_OPCWCF = NewTCPCommunication
                Case ENextConnectionType.NextConnectionType_UseWCF
                    CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                    CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))


                    ' The WCF route uses its own fixed port and ignores both parsed ports. Only
                    ' the host part of the node string is used.
                    Dim netAddr As String = SplitNode & ":58724"

                    Dim address As New EndpointAddress(New Uri("net.tcp://" & netAddr & "/WelreZoService/OPCWCF/"))
                    Dim binding As New NetTcpBinding()
                    Dim RQ = New System.Xml.XmlDictionaryReaderQuotas
                    binding.Security.Mode = SecurityMode.None
                    ' The message size and the reader quotas are set to Int32.MaxValue so that
                    ' large replies are not rejected by the binding's default limits.
                    binding.MaxReceivedMessageSize = Int32.MaxValue

                    RQ.MaxArrayLength = Int32.MaxValue
                    RQ.MaxBytesPerRead = Int32.MaxValue
                    RQ.MaxDepth = Int32.MaxValue

                    ' The quotas object is applied to the binding's ReaderQuotas property through
                    ' reflection.
                    binding.GetType().GetProperty("ReaderQuotas").SetValue(binding, RQ, Nothing)

                    binding.Security.Mode = SecurityMode.None
                    Dim factory As New ChannelFactory(Of IOPCWCF)(binding, address)

                    m_OPCWCF = factory.CreateChannel()

                    ' The one-hour operation timeout is applied only when the factory reports the
                    ' Opened state.
                    If factory.State = CommunicationState.Opened Then
                        CType(m_OPCWCF, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                    End If

            End Select

            ' This probe always uses a version 1 packet and no remote flag, because the remote
            ' selection was cleared above.
            Dim UseLastVersionOfGetVersion As Boolean = False

            Try
                Dim memStream As IO.MemoryStream
                Dim parBytes As Byte()

                'create packet
                '=======================================================
                memStream = New IO.MemoryStream
                Serializer.Serialize(memStream, 6) 'specify version of command
                parBytes = memStream.ToArray

                Dim packetMemStream As IO.MemoryStream
                Dim PacketBytes As Byte()

                packetMemStream = New IO.MemoryStream

                Dim newPacket As New FENREVELPacket

                newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                newPacket.CommandNumber = 300
                newPacket.DataAsBytes = parBytes

                Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                PacketBytes = packetMemStream.ToArray

                Dim returnBytes As Byte()

                ' The credentials here are looked up by the NetworkNode argument, not by
                ' m_NetworkNode.
                Dim cu2 As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)

                returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu2.User, cu2.PasswordEncrypted, False)

                Dim returnMemStream As New IO.MemoryStream(returnBytes)
                Dim returnPacket As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(returnMemStream)

                If returnPacket.FENREVELVersion < 1 Then
                    UseLastVersionOfGetVersion = True
                Else
                    ' A successful probe sets both the base version and the combined version to
                    ' the same value, since no remote node is selected at this point.
                    m_LastSelectedWelreZoVersion = returnPacket.FENREVELVersion
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                End If
            Catch ex As Exception
                UseLastVersionOfGetVersion = True
            End Try

            ' The legacy query runs when the protobuf probe threw or reported a version under 1.
            If UseLastVersionOfGetVersion Then
                Try
                    Dim retobj() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo((ClassByteConvert.ToByte({1, "GetVersion", New Object() {1}}))))
                    m_LastSelectedWelreZoVersion = retobj(0)
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                Catch ex As Exception
                    ' The backup port is tried only when the first route was plain TCP. A failed
                    ' WCF or backup route leaves the versions at 0 and still continues to the
                    ' success path.
                    If PreferredNetworkReturn = ENextConnectionType.NextConnectionType_UseTCP Then
                        PreferredNetworkReturn = CheckPreferredNetwork(SplitNode, NewTCPPort, NewBackupPort, True)
                        If PreferredNetworkReturn = ENextConnectionType.NextConnectionType_UseBackup Then
                            CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                            ' The failed TCP client is closed before the backup client replaces it
                            ' in m_OPCWCF.
                            CloseService(m_OPCWCF)
                            Dim NewTCPCommunication As New OASTCPClient
                            NewTCPCommunication.Connect(SplitNode, NewBackupPort)
                            m_OPCWCF = NewTCPCommunication

                            Dim memStream As IO.MemoryStream
                            Dim parBytes As Byte()

                            'create packet
                            '=======================================================
                            memStream = New IO.MemoryStream
                            Serializer.Serialize(memStream, 6) 'specify version of command
                            parBytes = memStream.ToArray

                            Dim packetMemStream As IO.MemoryStream
                            Dim PacketBytes As Byte()

                            packetMemStream = New IO.MemoryStream

                            Dim newPacket As New FENREVELPacket

                            newPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            newPacket.CommandNumber = 300
                            newPacket.DataAsBytes = parBytes

                            Serializer.Serialize(Of FENREVELPacket)(packetMemStream, newPacket)

                            PacketBytes = packetMemStream.ToArray

                            Dim returnBytes As Byte()

                            Dim cu As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)

                            returnBytes = m_OPCWCF.SecureFENREVELProtobuf(PacketBytes, cu.User, cu.PasswordEncrypted, False)

                            Dim returnMemStream As New IO.MemoryStream(returnBytes)
                            Dim returnPacket As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(returnMemStream)

                            If returnPacket.FENREVELVersion < 1 Then
                                UseLastVersionOfGetVersion = True
                            Else
                                m_LastSelectedWelreZoVersion = returnPacket.FENREVELVersion
                                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                            End If
                        Else
                            ' When the second check does not select the backup route, both check
                            ' boxes are greyed. The versions remain 0.
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                            CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                        End If
                    End If
                End Try
            End If

            ' Recording the node here lets the next call with the same node take the early return.
            ServiceNodeRetrieved = NetworkNode
            ButtonSelectNode.Background = Brushes.Green
        Catch
            ' Any exception not handled above, including a failure on the backup retry, marks the
            ' connection offline and reports failure.
            SetAsOffline()
            CheckIfDifferentWelreZo()
            Return False
        End Try

        CheckIfDifferentWelreZo()

        ' Parameter strings are loaded again only after a connection attempt has completed without
        ' an exception.
        GetParameterStrings()

        Return True
    End Function

End Class
