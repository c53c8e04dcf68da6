Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports ProtoBuf
Imports XceedMessageBox = Xceed.Wpf.Toolkit.MessageBox

Public Class FormBrowseOPCTag
    Private itemforList As ListViewItem
    ''' <summary>
    ''' Cleared while RefreshBrowseView tears down and rebuilds the tree, and set again at its end.
    ''' OPCServerSelected and OPCNodeSelect return at once while it is False, so selection changes
    ''' raised by clearing or adding items send no requests against a half-built tree.
    ''' </summary>
    Private EnableBrowseSelection As Boolean

    Private m_OPCWCF As IOPCWCF ' OPCWCF
    ''' <summary>
    ''' The connection that was current when CheckIfDifferentWelreZo last recorded a node or host
    ''' change. It stays Nothing until that first recording, and while it is Nothing the disconnect
    ''' step there is skipped. The disconnect for the previous node goes through this object, not
    ''' through m_OPCWCF.
    ''' </summary>
    Private mLastUsedOPCWCF As IOPCWCF
    ''' <summary>
    ''' Read only by SetLastSelectedNode, which does nothing while this is Nothing.
    ''' </summary>
    Private LastSelectedNode As TreeViewItem

    ''' <summary>
    ''' False from construction until the first TimerSetLastSelectedNode tick. While it is False,
    ''' ShowServers, ShowNetworkNodes, OPCServerSelected and OPCNodeSelect return before sending
    ''' anything, so selections made before that tick leave the tree unfilled.
    ''' </summary>
    Private EnableOPCCalls As Boolean
    ''' <summary>
    ''' True only after OPCNodeSelect has put at least one name/tag pair into ListViewOPCItems.
    ''' RefreshBrowseView and each OPCNodeSelect call clear it first, and GetPropertyItems does
    ''' nothing while it is False, so properties are only requested for items of the list currently
    ''' shown.
    ''' </summary>
    Private m_GetPropertiesForOPCItemReady As Boolean = False
    ''' <summary>
    ''' Node and server of the list currently in ListViewOPCItems, written together by
    ''' OPCNodeSelect. The server name may carry the node prefix, e.g. 'Plant2.Srv'.
    ''' GetPropertyItems strips this server name from the item text and picks the 'L' or 'R' app
    ''' GUID by whether the node name is empty.
    ''' </summary>
    Private m_LastNodeNameForOPCItems As String
    Private m_LastServerNameForOPCItems As String
    ''' <summary>
    ''' Outputs of the last GetPropertyItems run, for callers to read. Both flags are reset at the
    ''' very start of every run, even one that returns early. LastEUTypeIsEnum becomes True when the
    ''' EU type value is 2 or more, and LastEUInfoSet becomes True only together with
    ''' LastEUInfoStrings, when the EU info arrives as an array of strings.
    ''' </summary>
    Friend LastEUTypeIsEnum As Boolean = False
    Friend LastEUInfoSet As Boolean = False
    Friend LastEUInfoStrings() As String
    ''' <summary>
    ''' Every feature choice in this class compares against this number, using the thresholds 2, 9,
    ''' 12, 45, 60, 128, 300 and 311. A value below 1 makes the next version probe try the protobuf
    ''' request first, which is why several failure paths set it back to 0.
    ''' </summary>
    Friend m_LastSelectedWelreZoVersion As Integer = 0 'This is the most recent OPC Systems version

    'for multiple network nodes
    Private m_NetworkNodeNameSelected As String = ""
    ''' <summary>
    ''' The node and remote host pair as of the last change handled by CheckIfDifferentWelreZo. When
    ''' either name differs from the current selection, that method disconnects the session on this
    ''' old pair and then copies the current pair here.
    ''' </summary>
    Private m_LastUsedNetworkNodeSelected As String = ""

    'for LDC
    Private m_RemoteSCADAHostNameSelected As String = ""
    Private m_LastUsedRemoteSCADAHostNameSelected As String = ""

    ''' <summary>
    ''' Lookup from a key string to its tree item: 'Local' and 'Network' for the two roots, raw
    ''' network node names from ShowNetworkNodes, and folder names from the pre-9 branch format.
    ''' RefreshBrowseView clears it together with the tree, because Dictionary.Add throws on a key
    ''' that is already present and the roots are added again on every refresh.
    ''' </summary>
    Private m_OPCTreeViewItems As New Dictionary(Of String, FrameworkElement)

    ''' <summary>
    ''' One-shot timer: Loaded enables it and its Tick handler disables it again. That handler is
    ''' the only place in this class that sets EnableOPCCalls, so no browse request runs before it
    ''' fires.
    ''' </summary>
    Friend WithEvents TimerSetLastSelectedNode As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Empty until LocalInstanceGUID first runs; after that it holds the same GUID string for the
    ''' life of this instance.
    ''' </summary>
    Private m_InstanceGUIDFromForm As String = ""


    ''' <summary>
    ''' Set from the header of every item OPCServerSelected handles, before its early returns. It
    ''' can therefore hold a folder name or a root label as well as a server name, including any
    ''' added leading underscore.
    ''' </summary>
    Private m_SelectedOPCServerName As String
    ''' <summary>
    ''' Guards ShowNetworkNodes so the node list is fetched once per refresh. Besides saving a
    ''' request, this keeps node names from being added a second time to m_OPCTreeViewItems.
    ''' RefreshBrowseView resets it.
    ''' </summary>
    Private m_NetworkSelected As Boolean
    ''' <summary>
    ''' AandE mode, switched on by BrowseAEServers. It changes which server list is requested, what
    ''' a server click does, and whether closing hides the window or really closes it.
    ''' </summary>
    Private m_BrowseAandEServers As Boolean = False
    ''' <summary>
    ''' Turns on recycling virtualization so the browse tree reuses item containers while long
    ''' branch lists scroll. The tree itself stays empty here; Loaded and the first timer tick fill
    ''' it.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
        TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)
    End Sub
    ''' <summary>
    ''' Entry point for callers that change the node or the remote host. It returns at once when
    ''' both names are unchanged, so repeated calls with the same pair send nothing.
    ''' </summary>
    Friend Sub CheckIfNewServer(NewNetworkNodeSelected As String, NewRemoteSCADAHostNameSelected As String)
        If m_NetworkNodeNameSelected = NewNetworkNodeSelected And m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected Then Return
        m_NetworkNodeNameSelected = NewNetworkNodeSelected
        m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected
        ' Must follow the two assignments: CheckIfDifferentWelreZo compares the new names with the
        ' last-used pair and disconnects the old session before anything new is fetched.
        CheckIfDifferentWelreZo()
        ' Rebuilds the tree even in the case where CheckIfDifferentWelreZo found no change against
        ' its last-used pair and so did not refresh.
        RefreshBrowseView()
    End Sub
    ''' <summary>
    ''' Switches into AandE mode. ShowServers then requests the AandE server list with spec version
    ''' 0, a server click only fills TextBoxOPCItem with a path, and closing really closes the
    ''' window instead of hiding it.
    ''' </summary>
    Friend Sub BrowseAEServers()
        m_BrowseAandEServers = True
    End Sub
    ''' <summary>
    ''' The connection every request goes through. CheckIfDifferentWelreZo compares node and host
    ''' names, not this object.
    ''' </summary>
    Friend Property OPCWCF As IOPCWCF
        Get
            ' WCF Connection
            Return m_OPCWCF
        End Get
        Set(value As IOPCWCF)
            ' Taking a new connection changes where the next request goes but triggers nothing
            ' itself; mLastUsedOPCWCF keeps the previous one until CheckIfDifferentWelreZo next
            ' sees a name change.
            m_OPCWCF = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this bypasses CheckIfNewServer, so nothing is refreshed at once. The change is
    ''' noticed the next time CheckIfDifferentWelreZo runs (from Loaded, ShowServers or
    ''' ShowNetworkNodes), which then disconnects the old host's session and rebuilds the tree.
    ''' </summary>
    Public Property RemoteSCADAHostNameSelected As String
        Get
            Return m_RemoteSCADAHostNameSelected
        End Get
        Set(value As String)
            m_RemoteSCADAHostNameSelected = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the per-dialog part of every app GUID on first use: sixteen bytes from the
    ''' cryptographic random generator become a Guid, and its string form is cached in
    ''' m_InstanceGUIDFromForm. Later calls return the cached string, so the 'L' and 'R' GUIDs built
    ''' in the browse methods match those built in CheckIfDifferentWelreZo.
    ''' </summary>
    Private Function LocalInstanceGUID() As String
        If m_InstanceGUIDFromForm = "" Then
            Dim GUIDBytes(15) As Byte
            Dim NG As New System.Security.Cryptography.RNGCryptoServiceProvider()
            NG.GetBytes(GUIDBytes)
            Dim NewGUID As New Guid(GUIDBytes)
            m_InstanceGUIDFromForm = (NewGUID.ToString)
        End If
        Return m_InstanceGUIDFromForm
    End Function
    ''' <summary>
    ''' Resets the tree to its two fixed roots, Local and Network, and drops everything fetched
    ''' before: the item list, the node and server kept for properties, and the fetched-once flag
    ''' for network nodes. It sends no request; children are fetched lazily when a root is selected.
    ''' </summary>
    Private Sub RefreshBrowseView()

        Dim mOPCBrowseSelectedNode As New TreeViewItem

        EnableBrowseSelection = False
        ' Clearing happens while EnableBrowseSelection is False, since removing the selected item
        ' can change the selection and raise handlers.
        TreeViewOPCBrowseItems.Items.Clear()
        ListViewOPCItems.Items.Clear()
        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_GetPropertiesForOPCItemReady = False
        m_NetworkSelected = False
        ' Cleared before the roots are added again; otherwise Dictionary.Add would throw on
        ' 'Local' and 'Network' from the previous build.
        m_OPCTreeViewItems.Clear()

        ' Headers are Labels so the styles from the window's resources apply; FindResource throws
        ' if a style key cannot be found.
        Dim label = New Label With {
                .Style = FindResource("LabelStyleMonitor"),
                .Content = "Local"
            }
        Dim mTreeViewItemA = New TreeViewItem
        ' WPF raises Selected on the clicked item and lets it bubble through the ancestor items,
        ' so this handler also runs when any server or folder under Local is chosen.
        ' LocalOPCSelected therefore checks the selected item's Tag before doing anything.
        AddHandler mTreeViewItemA.Selected, Sub()
                                                LocalOPCSelected()
                                            End Sub
        ' Tags are the routing keys every handler reads: 'Local', 'Network', 'NetworkNode',
        ' 'Server', or 'Folder!' followed by a suffix used as a reference path.
        mTreeViewItemA.Tag = "Local"
        mTreeViewItemA.Header = label
        TreeViewOPCBrowseItems.Items.Add(mTreeViewItemA)
        ' Stored under the same string as its Tag; LocalOPCSelected fetches the root from here
        ' rather than through the selection.
        m_OPCTreeViewItems.Add("Local", mTreeViewItemA)

        Dim labelNetwork = New Label With {
                .Style = FindResource("LabelStyleNetwork"),
                .Content = "Network"
            }
        Dim mTreeViewItemNetwork = New TreeViewItem
        AddHandler mTreeViewItemNetwork.Selected, Sub()
                                                      NetworkOPCSelected()
                                                  End Sub
        mTreeViewItemNetwork.Tag = "Network"
        mTreeViewItemNetwork.Header = labelNetwork
        TreeViewOPCBrowseItems.Items.Add(mTreeViewItemNetwork)
        m_OPCTreeViewItems.Add("Network", mTreeViewItemNetwork)

        ' Selection handlers work again from here, while the tree holds only the two empty roots.
        EnableBrowseSelection = True

    End Sub
    ''' <summary>
    ''' Fetches the local server list when the Local root itself is selected and has no children
    ''' yet. Because the check is on the child count, a fetch that failed and added nothing is tried
    ''' again on the next selection, while a successful one is not repeated until a refresh.
    ''' </summary>
    Private Sub LocalOPCSelected()
        If TreeViewOPCBrowseItems.SelectedItem.Tag = "Local" Then
            ' Only show servers if there are valid connections to them
            If CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count < 1 Then
                ShowServers(m_OPCTreeViewItems("Local"))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Handler for network node items; like LocalOPCSelected it acts only when the selection is a
    ''' node item that has no children yet.
    ''' </summary>
    Private Sub NetworkOPCServerSelected()
        If TreeViewOPCBrowseItems.SelectedItem.Tag = "NetworkNode" Then
            ' Only show servers if there are valid connections to them
            If CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count < 1 Then

                ' Labels get an extra leading underscore when the name contains one, while
                ' m_OPCTreeViewItems is keyed by the raw name, so the underscore is stripped
                ' first. Example: node 'Line_2' is shown from '_Line_2' and looked up as 'Line_2'.
                Dim NodeName As String = CStr(TreeViewOPCBrowseItems.SelectedItem.Header.Content)
                If NodeName.StartsWith("_") Then NodeName = NodeName.Remove(0, 1)
                ShowServers(m_OPCTreeViewItems(NodeName))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Fetches the OPC server list for a Local or NetworkNode root and adds one 'Server' child per
    ''' name. The steps are: settle the node and host pair, probe the server version, pick protobuf
    ''' or legacy request by that version, strip the 'Success' marker, then build items. A failure
    ''' shows a message or returns quietly and leaves RootNode without children, so the next
    ''' selection tries again.
    ''' </summary>
    Private Sub ShowServers(ByRef RootNode As TreeViewItem)

        'To connect to a network node, All the connection to the server generally already exists, 
        'so use networkusername and password. In the case of multiple connections to different servers live Wonderware a local network user and password
        'is needed. In the case of a local connection to a server of live wonderware with multiple servers, the empty user/password need to be used for a local connection
        'since the local connection hasn't been made for that server/node. A remote network user and password is needed to connect to a node on a different network.
        If EnableOPCCalls = False Then Return
        ' NetServer is the node name for a network node and empty for the Local root; an empty
        ' value also selects the 'L' app GUID below.
        Dim NetServer As String
        If RootNode.Tag = "NetworkNode" Then
            NetServer = RootNode.Header.Content
            If NetServer.StartsWith("_") Then NetServer = NetServer.Remove(0, 1)
        Else
            NetServer = ""
        End If
        Dim OPCServers() As String
        Dim OPCReturnVal() As String
        ' Runs before the version probe so a pending node or host change disconnects the old
        ' session before this root is queried.
        CheckIfDifferentWelreZo()
        Dim ServerAppGUID As String

        ' Two credential sets are in play: this one, for the node, goes to SecureFENREVELProtobuf
        ' as transport credentials, while UserAndPassword from GetUserAndPassword goes inside the
        ' request payload.
        Dim mNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        ' Try Version 6 if version 5 call was unsuccessful
        Try

            ' And binds tighter than Or and does not short-circuit, so this reads (version >= 300
            ' And UseProtobuf) Or version < 1, and UseProtobuf is called on every pass. Examples:
            ' version 0 tries protobuf first; 150 goes straight to the legacy probe; 320 tries
            ' protobuf only when UseProtobuf returns True.
            If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Or m_LastSelectedWelreZoVersion < 1 Then
                Try
                    Dim bytes As Byte()
                    Dim NewVersionMemStream As New MemoryStream()
                    Dim VersionProt As Integer = 6
                    ' The probe payload is the integer 6 serialized on its own; the legacy probe
                    ' below sends the same 6 as the single element of SendObject2.
                    Protobuf.Serializer.Serialize(Of Integer)(NewVersionMemStream, VersionProt)
                    Dim versionbytes As Byte() = NewVersionMemStream.ToArray
                    Dim serverStream As New MemoryStream
                    Dim serverdata As New FENREVELPacket
                    ' With a remote host the packet is marked V2 and carries that host with
                    ' Remote_Request; otherwise it is a plain V1 packet. Every packet in this
                    ' class makes the same choice.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    serverdata.CommandNumber = command.GetFENREVELVersion
                    serverdata.DataAsBytes = versionbytes
                    Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                    bytes = serverStream.ToArray
                    ' The last argument tells the connection whether a remote host is in use. The
                    ' reply is read as a Response_GetVersion_6; a reply that fails to deserialize
                    ' lands in the Catch and jumps to the legacy probe.
                    bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim VersionResponse As Response_GetVersion_6
                    VersionResponse = Protobuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(bytes))
                    ' A reported version below 1 counts as no answer, and the legacy probe is
                    ' tried instead.
                    If VersionResponse.FENREVELVersion < 1 Then
                        ' Try Old Method
                        GoTo try112
                    Else
                        m_LastSelectedWelreZoVersion = VersionResponse.FENREVELVersion
                    End If

                Catch ex As Exception
                    GoTo try112
                End Try
            Else
                GoTo try112
            End If
            ' Reached only when the protobuf probe stored a version; it skips the legacy probe
            ' below.
            Exit Try

            ' Try Old Method
try112:

            ' Legacy requests are object arrays turned into bytes by ClassByteConvert. The local
            ' layout is {1, 'GetVersion', {6}}. With a remote host the array grows to six slots,
            ' {2, 1, host, '', 'GetVersion', {6}}, so method name and arguments sit at indexes 4
            ' and 5 instead of 1 and 2.
            Dim SendObject(2), SendObject2(0) As Object
            SendObject2(0) = 6
            If m_RemoteSCADAHostNameSelected <> "" Then
                ' ReDim without Preserve is enough because nothing was stored in the three-slot
                ' array yet.
                ReDim SendObject(5)
                SendObject(0) = 2
                SendObject(1) = 1
                SendObject(2) = m_RemoteSCADAHostNameSelected
                SendObject(3) = ""
                SendObject(4) = "GetVersion"
                SendObject(5) = SendObject2
            Else
                SendObject(0) = 1
                SendObject(1) = "GetVersion"
                SendObject(2) = SendObject2
            End If
            Dim Obj As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendObject)))
            ' The first element of the legacy reply is the version. Any exception here, including
            ' a first element that doesn't convert to Integer, reaches the Catch below and the
            ' method returns with the tree unchanged.
            m_LastSelectedWelreZoVersion = CInt(Obj(0))
        Catch ex As Exception
            Return
        End Try
        ' Versions below 2 get nothing at all. From 2 to 11 no list is requested, so OPCServers
        ' stays Nothing and the method returns quietly further down.
        If m_LastSelectedWelreZoVersion >= 2 Then

            ' Servers below 45 hide the Get Properties option and uncheck it in code.
            If m_LastSelectedWelreZoVersion >= 45 Then
                CheckBoxGetProperties.Visibility = Visibility.Visible
            Else
                CheckBoxGetProperties.Visibility = Visibility.Hidden
                CheckBoxGetProperties.IsChecked = False
            End If
            If NetServer = "" Then
                ' The app GUID is "L" or "R", then InstanceGUID, then this dialog's cached random
                ' GUID. CheckIfDifferentWelreZo rebuilds both forms to disconnect, so the
                ' cached part must stay the same for the whole life of the dialog.
                ServerAppGUID = ("L" & InstanceGUID & LocalInstanceGUID())
            Else
                ServerAppGUID = ("R" & InstanceGUID & LocalInstanceGUID())
            End If
            If m_LastSelectedWelreZoVersion >= 12 Then
                'Get New List of OPC Servers
                Dim OPCAESpecifcation As Integer = ComboBoxOPCSpecification.SelectedIndex
                If m_LastSelectedWelreZoVersion >= 60 Then
                    If m_LastSelectedWelreZoVersion >= 128 Then
                        Dim UserAndPassword As ClassUserAndPassword
                        ' Payload credentials for the node and remote host pair, kept apart from
                        ' the transport credentials above.
                        UserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                        Try
                            If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Then
                                Dim bytes As Byte()
                                Dim memStream As New MemoryStream()
                                Dim data As New Get_List_Of_OPCServers_3
                                ' Below 311 the plain user name and encrypted password go in the
                                ' payload. From 311 on, with a remote host, the user name is empty
                                ' and the password field carries ABFunctions.ComputeABAsString of
                                ' the pair; without a remote host both fields keep their defaults.
                                If (m_LastSelectedWelreZoVersion < 311) Then
                                    data.UserName = UserAndPassword.User
                                    data.EncryptedPassword = UserAndPassword.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        data.UserName = ""
                                        data.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                    End If
                                End If
                                ' Empty for the Local root, the node name for a network node.
                                data.NodeName = NetServer
                                ' These 'L'/'R' GUIDs are the same ones CheckIfDifferentWelreZo
                                ' sends when the node changes, since both come from InstanceGUID
                                ' and the cached LocalInstanceGUID.
                                data.SendAppGUID = ServerAppGUID
                                If m_BrowseAandEServers Then
                                    data.SpecVersion = 0
                                Else
                                    ' OPCAESpecifcation is the combo box's SelectedIndex, so it
                                    ' would be -1 with nothing selected; Loaded sets it to 0 in
                                    ' that case.
                                    data.SpecVersion = OPCAESpecifcation
                                End If
                                Protobuf.Serializer.Serialize(Of Get_List_Of_OPCServers_3)(memStream, data)
                                bytes = memStream.ToArray

                                Dim serverStream As New MemoryStream
                                Dim serverdata As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                    serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 283 is sent in AandE mode and 282 otherwise, both
                                ' wrapping the same Get_List_Of_OPCServers_3 payload.
                                If m_BrowseAandEServers Then
                                    serverdata.CommandNumber = 283
                                Else
                                    serverdata.CommandNumber = 282
                                End If
                                serverdata.DataAsBytes = bytes
                                Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                                bytes = serverStream.ToArray
                                bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim ConfigUnPackError As Boolean = False
                                ' From 311 on the reply is packed and goes through
                                ' ABFunctions.ConfigUnPack first. Its first argument is the
                                ' ComputeABAsString value; the second is that same value with a
                                ' remote host and the connection's BaseInstanceID without one.
                                If m_LastSelectedWelreZoVersion >= 311 Then
                                    Dim NewEncryptedKey As String = ""
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        NewEncryptedKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                    Else
                                        NewEncryptedKey = m_OPCWCF.BaseInstanceID()
                                    End If
                                    Try
                                        bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), NewEncryptedKey, bytes)
                                    Catch ex As Exception
                                        ' An unpack failure becomes an ordinary error reply, so it
                                        ' is shown through the same path as a server-side error.
                                        OPCReturnVal = {"Error", "Invalid security access."}
                                        ConfigUnPackError = True
                                    End Try
                                End If

                                If ConfigUnPackError = False Then
                                    ' The decoded reply starts with 'Success' followed by server
                                    ' names, or with another marker followed by a message.
                                    OPCReturnVal = Protobuf.Serializer.Deserialize(Of String())(New MemoryStream(bytes))
                                End If

                            Else
                                'Has not been tested
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' Legacy remote form: {2, 1, host, '', method, args}, where
                                    ' args is {1, user, encrypted password, node, app GUID, spec}.
                                    ' The method name picks the AandE or the normal server list.
                                    Dim Obj(5), SendObj(5) As Object
                                    Obj(0) = 2
                                    Obj(1) = 1
                                    Obj(2) = m_RemoteSCADAHostNameSelected
                                    Obj(3) = ""
                                    If m_BrowseAandEServers Then
                                        Obj(4) = "SecureGetListOfAEOPCServers"
                                    Else
                                        Obj(4) = "SecureGetListOfOPCServers3"
                                    End If
                                    SendObj(0) = 1
                                    SendObj(1) = UserAndPassword.User
                                    SendObj(2) = UserAndPassword.PasswordEncrypted
                                    SendObj(3) = NetServer
                                    SendObj(4) = ServerAppGUID
                                    If m_BrowseAandEServers Then
                                        SendObj(5) = 0
                                    Else
                                        SendObj(5) = OPCAESpecifcation
                                    End If
                                    Obj(5) = SendObj
                                    OPCReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                                Else
                                    ' Legacy local form: {1, method, args}, with the same
                                    ' six-element args as the remote form.
                                    Dim Obj(2), SendObj(5) As Object
                                    Obj(0) = 1
                                    If m_BrowseAandEServers Then
                                        Obj(1) = "SecureGetListOfAEOPCServers"
                                    Else
                                        Obj(1) = "SecureGetListOfOPCServers3"
                                    End If
                                    SendObj(0) = 1
                                    SendObj(1) = UserAndPassword.User
                                    SendObj(2) = UserAndPassword.PasswordEncrypted
                                    SendObj(3) = NetServer
                                    SendObj(4) = ServerAppGUID
                                    If m_BrowseAandEServers Then
                                        SendObj(5) = 0
                                    Else
                                        SendObj(5) = OPCAESpecifcation
                                    End If
                                    Obj(2) = SendObj
                                    OPCReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                                End If
                            End If
                        Catch ex As Exception
                            ' Setting the version to 0 makes the next call probe again with the
                            ' protobuf request first; OPCReturnVal stays Nothing, so the message
                            ' below is shown.
                            m_LastSelectedWelreZoVersion = 0
                        End Try

                    End If
                    ' Nothing here means the request threw, or the version is between 60 and 127
                    ' and no request was made.
                    If OPCReturnVal Is Nothing Then
                        XceedMessageBox.Show("Error Returning OPC Server List", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
                        Return
                    Else
                        If OPCReturnVal(0) = "Success" Then
                            ' Drops the leading 'Success' marker. Example: {'Success', 'SrvA',
                            ' 'SrvB'} gives a two-element OPCServers; a bare {'Success'} gives
                            ' ReDim OPCServers(-1), an empty array, so no server items are added
                            ' but the root still expands.
                            ReDim OPCServers(OPCReturnVal.GetLength(0) - 2)
                            Dim iitem As Integer
                            For iitem = 1 To OPCReturnVal.GetLength(0) - 1
                                OPCServers(iitem - 1) = OPCReturnVal(iitem)
                            Next
                        Else
                            ' Any first element other than 'Success' is an error whose text is at
                            ' index 1, including the 'Invalid security access.' set when unpacking
                            ' fails.
                            XceedMessageBox.Show(OPCReturnVal(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
                            TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
                            Return
                        End If
                    End If
                End If
            End If
            ' Reached with Nothing for versions 2 to 59: no list was requested, so the method ends
            ' without a message.
            If OPCServers Is Nothing Then
                TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
                Return

            Else
                ' A second check on the stripped list, for an 'Error' marker that came after
                ' 'Success'.
                If OPCServers.GetLength(0) > 1 Then
                    If OPCServers(0) = "Error" Then
                        XceedMessageBox.Show(OPCServers(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
                        TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
                        Return
                    End If
                End If
                For Each server As String In OPCServers
                    Dim label = New Label With {
                                .Style = FindResource("LabelStyleDarkOPC")
                            }
                    ' A WPF Label treats an underscore as an access-key marker and hides the first
                    ' one, so an extra leading underscore keeps the name's own underscore visible.
                    ' Each handler that reads Header.Content back strips this one character again.
                    ' Example: 'My_Server' is shown from '_My_Server'.
                    If server.Contains("_") Then
                        label.Content = "_" & server
                    Else
                        label.Content = server
                    End If
                    Dim node As New TreeViewItem
                    ' Also runs when Selected bubbles up from a folder below this server, which is
                    ' how folder clicks reach OPCServerSelected.
                    AddHandler node.Selected, Sub()
                                                  OPCServerSelected()
                                              End Sub
                    node.Tag = "Server"
                    node.Header = label
                    RootNode.Items.Add(node)
                Next
                ' Expanding shows the new children; it runs even when the list was empty.
                RootNode.IsExpanded = True
            End If

        End If


    End Sub
    ''' <summary>
    ''' Handles selections on server items and, through event bubbling, on every folder beneath
    ''' them. It finds the owning server, builds the server name and the selected reference path,
    ''' requests the child branches, optionally filters them, and adds them as 'Folder!' items. An
    ''' item that already has children returns early, so branches are fetched once per item.
    ''' </summary>
    Private Sub OPCServerSelected()
        Dim BranchCombined As String
        Dim OPCBranchServers() As String
        Dim OPCBranchReturnVal() As String
        Dim Tag As String
        Dim ReferencePath, NetServer, selectedNetServer As String
        Dim mTreeViewItem As TreeViewItem
        Dim tvTemp As TreeViewItem
        ' Taken before the early returns, so it records whatever was selected.
        m_SelectedOPCServerName = TreeViewOPCBrowseItems.SelectedItem.Header.Content
        If CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count > 0 Then Return
        If Not EnableBrowseSelection = True Then Return
        Dim mOPCBrowseSelectedNode As TreeViewItem = CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem) 'OPCBrowseSelectedNode

        ' Only get child nodes if we haven't done so before
        If (mOPCBrowseSelectedNode.Tag = "Local" Or mOPCBrowseSelectedNode.Tag = "NetworkNode") Then
            ' Root and node items can reach this handler by bubbling too, and are passed to the
            ' server or node list fetches instead.
            ShowServers(mOPCBrowseSelectedNode)
            TreeViewOPCBrowseItems.SelectedItem.Node.Expand()
            TreeViewOPCBrowseItems.SelectedItem.Node = TreeViewOPCBrowseItems.SelectedItem.Node
            Return
        ElseIf mOPCBrowseSelectedNode.Tag = "Network" Then
            'Show network entries
            ShowNetworkNodes(mOPCBrowseSelectedNode)
            TreeViewOPCBrowseItems.SelectedItem.Node.Expand()
            TreeViewOPCBrowseItems.SelectedItem.Node = TreeViewOPCBrowseItems.SelectedItem.Node
            Return
        Else
            ' For a folder, walk up the logical parents to the owning 'Server' item; a chain that
            ' reaches the top without one ends the method.
            While Not mOPCBrowseSelectedNode Is Nothing
                ' Find Node of "Server" ParentNode
                If Not mOPCBrowseSelectedNode.Tag = "Server" Then
                    mOPCBrowseSelectedNode = mOPCBrowseSelectedNode.Parent
                    If mOPCBrowseSelectedNode Is Nothing Then
                        Return
                    End If
                Else
                    Exit While

                End If
            End While
        End If

        ' The server's display name without the added underscore is the base of the server name
        ' sent below.
        BranchCombined = mOPCBrowseSelectedNode.Header.Content


        If BranchCombined.StartsWith("_") Then
            BranchCombined = BranchCombined.Remove(0, 1)

        End If
        ' The server's parent is either the Local root or a network node item, and it decides the
        ' node prefix.
        tvTemp = mOPCBrowseSelectedNode.Parent

        If tvTemp.Tag = "NetworkNode" Then
            Dim tempserver As Object = tvTemp.Header.Content
            If tempserver.StartsWith("_") Then
                tempserver = tempserver.Remove(0, 1)
            End If

            ' In AandE mode the name becomes a UNC-like path, e.g. node 'Plant2' and server 'Srv'
            ' give '\\Plant2\Srv'.
            If m_BrowseAandEServers Then
                BranchCombined = "\\" + tempserver + "\" + BranchCombined
            Else
                If tempserver <> "127.0.0.1" Then
                    BranchCombined = tempserver & "." & BranchCombined
                End If
            End If
            selectedNetServer = tempserver
        Else
            selectedNetServer = ""
        End If

        ' When the server item itself is selected the reference path is empty. In AandE mode that
        ' click also copies the server path into TextBoxOPCItem, and the method returns before any
        ' request.
        If TreeViewOPCBrowseItems.SelectedItem.Tag = "Server" Then
            If m_BrowseAandEServers Then
                TextBoxOPCItem.Text = BranchCombined
            End If

            ReferencePath = ""
        Else
            Tag = TreeViewOPCBrowseItems.SelectedItem.Tag
            ' The text after 'Folder!' is used as the reference path: the branch name in the pre-9
            ' format, the second string of each pair from 9 on. An empty suffix falls back to the
            ' selected item's full path minus the server's full path and its backslash. Example:
            ' server 'Local\Srv' and selection 'Local\Srv\A\B' give 'A\B'.
            If Tag.Substring(0, 7) = "Folder!" Then
                ReferencePath = Tag.Substring(7)
                If ReferencePath = "" Then
                    ReferencePath = GetFullPath(TreeViewOPCBrowseItems.SelectedItem).Remove(0, GetFullPath(mOPCBrowseSelectedNode).Length + 1)
                End If
            Else
                ' Tags without the 'Folder!' prefix use the full-path difference directly.
                ReferencePath = GetFullPath(TreeViewOPCBrowseItems.SelectedItem).Remove(0, GetFullPath(mOPCBrowseSelectedNode).Length + 1)
            End If
        End If

        ' Now get the Branches inside the selected branch/server

        If m_BrowseAandEServers Then Return
        ' Requests wait for the first timer tick.
        If EnableOPCCalls = False Then Return
        Dim mNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        ' Try Version 6 if version 5 call was unsuccessful
        Try

            ' Same version probe as in ShowServers; unlike ShowServers, this method doesn't run
            ' CheckIfDifferentWelreZo first.
            If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Or m_LastSelectedWelreZoVersion < 1 Then
                Try
                    Dim bytes As Byte()
                    Dim NewVersionMemStream As New MemoryStream()
                    Dim VersionProt As Integer = 6
                    Protobuf.Serializer.Serialize(Of Integer)(NewVersionMemStream, VersionProt)
                    Dim versionbytes As Byte() = NewVersionMemStream.ToArray
                    Dim serverStream As New MemoryStream
                    Dim serverdata As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    serverdata.CommandNumber = command.GetFENREVELVersion
                    serverdata.DataAsBytes = versionbytes
                    Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                    bytes = serverStream.ToArray
                    bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim VersionResponse As Response_GetVersion_6
                    VersionResponse = Protobuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(bytes))
                    If VersionResponse.FENREVELVersion < 1 Then
                        ' Try Old Method
                        GoTo try112
                    Else
                        m_LastSelectedWelreZoVersion = VersionResponse.FENREVELVersion
                    End If

                Catch ex As Exception
                    GoTo try112
                End Try
            Else
                GoTo try112
            End If
            Exit Try

            ' Try Old Method
try112:

            Dim SendObject(2), SendObject2(0) As Object
            SendObject2(0) = 6
            If m_RemoteSCADAHostNameSelected <> "" Then
                ReDim SendObject(5)
                SendObject(0) = 2
                SendObject(1) = 1
                SendObject(2) = m_RemoteSCADAHostNameSelected
                SendObject(3) = ""
                SendObject(4) = "GetVersion"
                SendObject(5) = SendObject2
            Else
                SendObject(0) = 1
                SendObject(1) = "GetVersion"
                SendObject(2) = SendObject2
            End If
            Dim Obj As Object()
            Obj = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendObject)))
            ' A failure of the legacy probe ends the method with the tree unchanged.
            m_LastSelectedWelreZoVersion = CInt(Obj(0))
        Catch ex As Exception
            Return
        End Try
        If selectedNetServer = "" Then
            NetServer = ("L" & InstanceGUID & LocalInstanceGUID())
        Else
            NetServer = ("R" & InstanceGUID & LocalInstanceGUID())
        End If
        ' Below 60 nothing is requested and the method returns quietly at the Nothing check; from
        ' 60 to 127 the error message below is shown.
        If m_LastSelectedWelreZoVersion >= 12 Then
            If m_LastSelectedWelreZoVersion >= 60 Then
                If m_LastSelectedWelreZoVersion >= 128 Then
                    Dim UserAndPassword As ClassUserAndPassword
                    UserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            ' Get_OPCBranches_4 carries payload version 1, credentials by the same
                            ' 311 rule as in ShowServers, the node, the app GUID, the
                            ' node-prefixed server name and the reference path.
                            Dim data As New Get_OPCBranches_4
                            data.Version = 1
                            If m_LastSelectedWelreZoVersion < 311 Then
                                data.UserName = UserAndPassword.User
                                data.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    data.UserName = ""
                                    data.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            data.NodeName = selectedNetServer
                            data.SendAppGUID = NetServer
                            data.ServerName = BranchCombined
                            data.ReferencePath = ReferencePath
                            Protobuf.Serializer.Serialize(Of Get_OPCBranches_4)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 284 carries the branch request.
                            serverdata.CommandNumber = 284
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ConfigUnPackError As Boolean = False
                            If m_LastSelectedWelreZoVersion >= 311 Then
                                Dim NewEncryptedKey As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    NewEncryptedKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                Else
                                    NewEncryptedKey = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    ' Same unpack rule as in ShowServers: the key is the
                                    ' ComputeABAsString value with a remote host and
                                    ' BaseInstanceID without one.
                                    bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), NewEncryptedKey, bytes)
                                Catch ex As Exception
                                    OPCBranchReturnVal = {"Error", "Invalid security access."}
                                    ConfigUnPackError = True
                                End Try
                            End If

                            If ConfigUnPackError = False Then
                                OPCBranchReturnVal = Protobuf.Serializer.Deserialize(Of String())(New MemoryStream(bytes))
                            End If

                        Else
                            'Has not been tested
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' Legacy form with seven arguments, {1, user, encrypted password,
                                ' node, app GUID, server name, reference path}, prefixed by the
                                ' remote host fields when one is set.
                                Dim Obj(5), SendObj(6) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_RemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "SecureGetOPCBranches4"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = selectedNetServer
                                SendObj(4) = NetServer
                                SendObj(5) = BranchCombined
                                SendObj(6) = ReferencePath
                                Obj(5) = SendObj
                                OPCBranchReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            Else
                                Dim Obj(2), SendObj(6) As Object
                                Obj(0) = 1
                                Obj(1) = "SecureGetOPCBranches4"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = selectedNetServer
                                SendObj(4) = NetServer
                                SendObj(5) = BranchCombined
                                SendObj(6) = ReferencePath
                                Obj(2) = SendObj
                                OPCBranchReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' Nothing means the request threw, since the Catch above swallows the exception,
                ' or the version is between 60 and 127.
                If OPCBranchReturnVal Is Nothing Then
                    XceedMessageBox.Show("Error Returning OPC Branches", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                Else
                    If OPCBranchReturnVal(0) = "Success" Then
                        ' Strips 'Success' as for servers; {'Success'} alone becomes an empty
                        ' array and adds no folders.
                        ReDim OPCBranchServers(OPCBranchReturnVal.GetLength(0) - 2)
                        Dim iitem As Integer
                        For iitem = 1 To OPCBranchReturnVal.GetLength(0) - 1
                            OPCBranchServers(iitem - 1) = OPCBranchReturnVal(iitem)
                        Next
                    Else
                        XceedMessageBox.Show(OPCBranchReturnVal(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return

                    End If
                End If
            End If
        End If

        ' Check to see if OPCBranchServers Was Initialized

        If OPCBranchServers Is Nothing Then Return

        If Not OPCBranchServers Is Nothing Then
            ' Add these branches to the selected branch
            If TextBoxFilter.Text <> "" Then
                ' Keeps only branch names that match TextBoxFilter according to the radio buttons:
                ' starts with, contains, or, when neither is checked, ends with. Matching is
                ' case-sensitive.
                Dim FilterText As String = TextBoxFilter.Text
                Dim ItemName, ItemType As String
                Dim itermAlist As New ArrayList
                Dim itermindex As Integer = 0
                ' From version 9 the list is name/type pairs, and both strings are kept or dropped
                ' together. Example: {'Pump', 'T1', 'Valve', 'T2'} with starts-with and filter
                ' 'Pu' leaves {'Pump', 'T1'}.
                While itermindex < (OPCBranchServers.GetLength(0) - 1)
                    ItemName = OPCBranchServers(itermindex)
                    itermindex = itermindex + 1
                    If m_LastSelectedWelreZoVersion >= 9 Then
                        ItemType = OPCBranchServers(itermindex)
                        itermindex = itermindex + 1
                    End If
                    If RadioButtonFilterStartsWith.IsChecked Then
                        If ItemName.StartsWith(FilterText) Then
                            itermAlist.Add(ItemName)
                            If m_LastSelectedWelreZoVersion >= 9 Then itermAlist.Add(ItemType)
                        End If
                    ElseIf RadioButtonFilterContains.IsChecked Then
                        If ItemName.Contains(FilterText) Then
                            itermAlist.Add(ItemName)
                            If m_LastSelectedWelreZoVersion >= 9 Then itermAlist.Add(ItemType)
                        End If
                    Else
                        If ItemName.EndsWith(FilterText) Then
                            itermAlist.Add(ItemName)
                            If m_LastSelectedWelreZoVersion >= 9 Then itermAlist.Add(ItemType)
                        End If
                    End If
                End While
                ' The list is replaced by the kept entries; when nothing matched, ReDim(-1) gives
                ' an empty array and CopyTo is skipped, so no folders are added.
                ReDim OPCBranchServers(itermAlist.Count - 1)
                If itermAlist.Count > 0 Then itermAlist.CopyTo(OPCBranchServers)
            End If
            ' An 'Error' marker may still arrive inside a successful reply and is reported here.
            If OPCBranchServers.GetLength(0) > 1 Then
                If OPCBranchServers(0) = "Error" Then
                    XceedMessageBox.Show(OPCBranchServers(1), "Error Returning Branches", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            End If
            Dim SelectedNode As TreeViewItem
            ' New folders go under the selected item, which may be the server or a folder below
            ' it.
            SelectedNode = CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)

            ' Pre-9 servers send plain names; the tag stores the name itself after 'Folder!',
            ' which later becomes the reference path, and the item is also registered in
            ' m_OPCTreeViewItems under that name.
            If m_LastSelectedWelreZoVersion < 9 Then
                For Each Branch As String In OPCBranchServers
                    mTreeViewItem = New TreeViewItem

                    Dim label = New Label With {
                        .Style = FindResource("LabelStyleFolder")
                        }
                    If Branch.Contains("_") Then
                        label.Content = "_" & Branch
                    Else
                        label.Content = Branch
                    End If
                    AddHandler mTreeViewItem.Selected, Sub()
                                                           BranchSelected()
                                                       End Sub
                    mTreeViewItem.Tag = "Folder!" + Branch
                    mTreeViewItem.Header = label
                    mTreeViewItem.Items.Add(mTreeViewItem)
                    m_OPCTreeViewItems.Add(Branch, mTreeViewItem)
                    SelectedNode.Items.Add(mTreeViewItem)
                Next
            Else
                'New implementation with SymbolType provided as part of List
                If OPCBranchServers.GetLength(0) > 1 Then
                    ' From 9 on the list is read two strings at a time, name then type, and the
                    ' type goes into the tag after 'Folder!'. The loop condition skips an odd
                    ' trailing string, e.g. five strings yield two folders.
                    Dim iterm As Integer = 0
                    mTreeViewItem = New TreeViewItem
                    While iterm < OPCBranchServers.GetLength(0) - 1
                        Dim ResultOPCBranchServers As String = OPCBranchServers(iterm)
                        iterm = iterm + 1
                        Dim ResultOPCItemType As String = OPCBranchServers(iterm)
                        iterm = iterm + 1
                        mTreeViewItem = New TreeViewItem
                        Dim label = New Label With {
                                .Style = FindResource("LabelStyleFolder")
                            }
                        If ResultOPCBranchServers.Contains("_") Then
                            label.Content = "_" & ResultOPCBranchServers
                        Else
                            label.Content = ResultOPCBranchServers
                        End If
                        mTreeViewItem.Header = label
                        AddHandler mTreeViewItem.Selected, Sub()
                                                               BranchSelected()
                                                           End Sub
                        mTreeViewItem.Tag = "Folder!" + ResultOPCItemType
                        SelectedNode.Items.Add(mTreeViewItem)
                    End While
                End If
            End If

            ' Expands the item so the added folders show; with an empty result the item expands
            ' with nothing under it and, having no children, fetches again when next selected.
            SelectedNode.IsExpanded = True
        End If


    End Sub
    ''' <summary>
    ''' Handler for folder items. It passes the current selection, not the item that raised
    ''' Selected, because Selected bubbles and the same handler also fires on each folder above the
    ''' selected one; each of those runs lists the selected item's OPC items again.
    ''' </summary>
    Private Sub BranchSelected()
        OPCNodeSelect(TreeViewOPCBrowseItems.SelectedItem)

    End Sub
    ''' <summary>
    ''' Lists the OPC items under the selected server or folder in ListViewOPCItems. It finds the
    ''' owning server and its node, builds the node-prefixed server name and the reference path as
    ''' OPCServerSelected does, probes the version, requests the items, and fills the list with
    ''' name/tag pairs. On success it records the node and server that GetPropertyItems works
    ''' against.
    ''' </summary>
    Private Sub OPCNodeSelect(ByRef SelectedNode As TreeViewItem)
        If EnableBrowseSelection = False Then Return
        If EnableOPCCalls = False Then Return

        ' The old list and the property context are cleared before the fetch, so a failed fetch
        ' leaves an empty list with properties disabled.
        ListViewOPCItems.Items.Clear()
        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_GetPropertiesForOPCItemReady = False

        Dim OPCServerName As String
        Dim ReferencePath As String = ""
        Dim ParentServerNode As TreeViewItem

        Dim NetNode As String = ""
        Dim OPCItemServers() As String
        Dim OPCReturnVal() As String


        If SelectedNode Is Nothing Then Return
        ' Find Node of "Server" ParentNode
        Dim oPCNodeSelected As TreeViewItem

        oPCNodeSelected = SelectedNode 'OPCBrowseSelectedNode

        ' Roots and network node items have no items of their own.
        If (oPCNodeSelected.Tag = "Local") Or (oPCNodeSelected.Tag = "Network") Or (oPCNodeSelected.Tag = "NetworkNode") Then Return
        ' Walks up logical parents to the owning 'Server' item; the Try covers the late-bound Tag
        ' and Parent access, and both a missing parent and an exception end the method.
        Do While oPCNodeSelected.Tag <> "Server"
            Try
                oPCNodeSelected = oPCNodeSelected.Parent
                If oPCNodeSelected Is Nothing Then Return
            Catch
                Return
            End Try
        Loop

        ParentServerNode = oPCNodeSelected
        ' Confirms that the server sits under one of the three root kinds; a detached chain ends
        ' the method.
        Do While (ParentServerNode.Tag <> "Local") And (ParentServerNode.Tag <> "Network") And (ParentServerNode.Tag <> "NetworkNode")
            ParentServerNode = ParentServerNode.Parent
            If ParentServerNode Is Nothing Then Return
        Loop
        OPCServerName = oPCNodeSelected.Header.Content

        If OPCServerName.StartsWith("_") Then
            OPCServerName = OPCServerName.Remove(0, 1)
        End If
        ' Uses the server's direct parent for the node prefix, as OPCServerSelected does, but
        ' without the AandE path form.
        ParentServerNode = oPCNodeSelected.Parent
        If ParentServerNode.Tag = "NetworkNode" Then

            Dim tempNetNode As Object = ParentServerNode.Header.Content
            If tempNetNode.StartsWith("_") Then
                tempNetNode = tempNetNode.Remove(0, 1)
            End If

            If tempNetNode <> "127.0.0.1" Then
                OPCServerName = tempNetNode & "." & OPCServerName
            End If
            NetNode = tempNetNode
        Else
            NetNode = ""
        End If

        ' Selecting the server itself means an empty reference path; folder tags resolve the same
        ' way as in OPCServerSelected.
        If SelectedNode.Tag = "Server" Then
            ReferencePath = ""
        Else

            Dim fulltagtemp As String = SelectedNode.Tag
            If fulltagtemp.Substring(0, 7) = "Folder!" Then
                ReferencePath = fulltagtemp.Substring(7)
                If ReferencePath = "" Then
                    ReferencePath = GetFullPath(TreeViewOPCBrowseItems.SelectedItem).Remove(0, GetFullPath(oPCNodeSelected).Length + 1)
                End If
            Else
                ReferencePath = GetFullPath(TreeViewOPCBrowseItems.SelectedItem).Remove(0, GetFullPath(oPCNodeSelected).Length + 1)
            End If
        End If

        Dim mNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        ' Try Version 6 if version 5 call was unsuccessful
        Try

            ' Same version probe as in ShowServers.
            If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Or m_LastSelectedWelreZoVersion < 1 Then
                Try
                    Dim bytes As Byte()
                    Dim NewVersionMemStream As New MemoryStream()
                    Dim VersionProt As Integer = 6
                    Protobuf.Serializer.Serialize(Of Integer)(NewVersionMemStream, VersionProt)
                    Dim versionbytes As Byte() = NewVersionMemStream.ToArray
                    Dim serverStream As New MemoryStream
                    Dim serverdata As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    serverdata.CommandNumber = command.GetFENREVELVersion
                    serverdata.DataAsBytes = versionbytes
                    Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                    bytes = serverStream.ToArray
                    bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim VersionResponse As Response_GetVersion_6
                    VersionResponse = Protobuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(bytes))
                    If VersionResponse.FENREVELVersion < 1 Then
                        ' Try Old Method
                        GoTo try112
                    Else
                        m_LastSelectedWelreZoVersion = VersionResponse.FENREVELVersion
                    End If

                Catch ex As Exception
                    GoTo try112
                End Try
            Else
                GoTo try112
            End If
            Exit Try

            ' Try Old Method
try112:

            Dim SendObject(2), SendObject2(0) As Object
            SendObject2(0) = 6
            If m_RemoteSCADAHostNameSelected <> "" Then
                ReDim SendObject(5)
                SendObject(0) = 2
                SendObject(1) = 1
                SendObject(2) = m_RemoteSCADAHostNameSelected
                SendObject(3) = ""
                SendObject(4) = "GetVersion"
                SendObject(5) = SendObject2
            Else
                SendObject(0) = 1
                SendObject(1) = "GetVersion"
                SendObject(2) = SendObject2
            End If
            Dim Obj As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendObject)))
            m_LastSelectedWelreZoVersion = CInt(Obj(0))
        Catch ex As Exception
            Return
        End Try
        Dim NetServer As String
        If NetNode = "" Then
            NetServer = ("L" & InstanceGUID & LocalInstanceGUID())
        Else
            NetServer = ("R" & InstanceGUID & LocalInstanceGUID())
        End If

        ' Same gates as for branches: below 60 the method returns quietly, from 60 to 127 it shows
        ' 'Error Returning OPC Items'.
        If m_LastSelectedWelreZoVersion >= 12 Then
            If m_LastSelectedWelreZoVersion >= 60 Then
                If m_LastSelectedWelreZoVersion >= 128 Then
                    Dim UserAndPassword As ClassUserAndPassword
                    UserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            ' The item request reuses the Get_OPCBranches_4 payload with version
                            ' 1; the command number 285 is what sets it apart from the branch
                            ' request.
                            Dim data As New Get_OPCBranches_4
                            data.Version = 1
                            If m_LastSelectedWelreZoVersion < 311 Then
                                data.UserName = UserAndPassword.User
                                data.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    data.UserName = ""
                                    data.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            data.NodeName = NetNode
                            data.SendAppGUID = NetServer
                            data.ServerName = OPCServerName
                            data.ReferencePath = ReferencePath
                            Protobuf.Serializer.Serialize(Of Get_OPCBranches_4)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            serverdata.CommandNumber = 285
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ConfigUnPackError As Boolean = False
                            If m_LastSelectedWelreZoVersion >= 311 Then
                                Dim NewEncryptedKey As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    NewEncryptedKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                Else
                                    NewEncryptedKey = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), NewEncryptedKey, bytes)
                                Catch ex As Exception
                                    OPCReturnVal = {"Error", "Invalid security access."}
                                    ConfigUnPackError = True
                                End Try
                            End If

                            If ConfigUnPackError = False Then
                                OPCReturnVal = Protobuf.Serializer.Deserialize(Of String())(New MemoryStream(bytes))
                            End If

                        Else
                            'Has not been tested
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy item request uses the method
                                ' 'SecureGetBrowseOPCItems3' with the same seven-argument layout
                                ' as the legacy branch request.
                                Dim Obj(5), SendObj(6) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_RemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "SecureGetBrowseOPCItems3"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = NetNode
                                SendObj(4) = NetServer
                                SendObj(5) = OPCServerName
                                SendObj(6) = ReferencePath
                                Obj(5) = SendObj
                                OPCReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            Else
                                Dim Obj(2), SendObj(6) As Object
                                Obj(0) = 1
                                Obj(1) = "SecureGetBrowseOPCItems3"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = NetNode
                                SendObj(4) = NetServer
                                SendObj(5) = OPCServerName
                                SendObj(6) = ReferencePath
                                Obj(2) = SendObj
                                OPCReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If OPCReturnVal Is Nothing Then
                    XceedMessageBox.Show("Error Returning OPC Items", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                Else
                    ' Strips 'Success'; the rest is read below as display name/tag pairs.
                    If OPCReturnVal(0) = "Success" Then
                        ReDim OPCItemServers(OPCReturnVal.GetLength(0) - 2)
                        Dim iitem As Integer
                        For iitem = 1 To OPCReturnVal.GetLength(0) - 1
                            OPCItemServers(iitem - 1) = OPCReturnVal(iitem)
                        Next
                    Else
                        XceedMessageBox.Show(OPCReturnVal(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return

                    End If
                End If
            End If
        End If

        If OPCItemServers Is Nothing Then Return

        ' An 'Error' marker after 'Success' collapses the item. For a folder the selected item is
        ' passed to Remove on the tree's top-level Items inside a Try; for a server only its
        ' children are cleared, so OPCServerSelected fetches its branches again next time.
        If OPCItemServers.GetLength(0) > 1 AndAlso OPCItemServers(0) = "Error" Then
            XceedMessageBox.Show(OPCItemServers(1), "Error Returning OPC Items", MessageBoxButton.OK, MessageBoxImage.Error)
            SelectedNode.IsExpanded = False
            If SelectedNode.Tag <> "Server" Then
                Try
                    TreeViewOPCBrowseItems.Items.Remove(TreeViewOPCBrowseItems.SelectedItem)
                Catch
                End Try
            Else
                Try
                    SelectedNode.Items.Clear()
                Catch
                End Try
            End If
        Else
            Dim UpperTag As String
            Dim TVItemA As ListViewItem
            Dim ItemNameTemp As String
            ' Recorded only on the non-error path, so GetPropertyItems works against this server
            ' from now on.
            m_LastNodeNameForOPCItems = NetNode
            m_LastServerNameForOPCItems = OPCServerName

            Dim TotalCount As Integer = 0
            Dim SelectOpcItem As Integer = 0
            Try
                ' Pairs are read as display text then tag; an odd trailing string is skipped.
                ' Example: {'Temp', 'Srv.Area.Temp', 'Flow', 'Srv.Area.Flow'} gives two rows
                ' showing 'Temp' and 'Flow', each carrying its full name in Tag.
                If OPCItemServers.GetLength(0) > 1 Then
                    While SelectOpcItem < OPCItemServers.GetLength(0) - 1
                        UpperTag = OPCItemServers(SelectOpcItem)
                        SelectOpcItem = SelectOpcItem + 1
                        ItemNameTemp = OPCItemServers(SelectOpcItem)
                        SelectOpcItem = SelectOpcItem + 1
                        TVItemA = New ListViewItem With {
                            .Content = UpperTag,
                            .Tag = ItemNameTemp
                        }

                        TotalCount = TotalCount + 1

                        ListViewOPCItems.Items.Add(TVItemA)
                    End While
                    ' Set only when at least one pair arrived, since with fewer than two strings
                    ' the loop does not run.
                    m_GetPropertiesForOPCItemReady = True
                End If

            Catch
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Copies the chosen row's Tag, the full item name, into TextBoxOPCItem and reads its
    ''' properties. When the list is cleared and the selection becomes Nothing, nothing happens
    ''' here.
    ''' </summary>
    Private Sub ListViewOPCItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListViewOPCItems.SelectionChanged
        If Not ListViewOPCItems.SelectedItem Is Nothing Then
            Dim NewName As String = ListViewOPCItems.SelectedItem.Tag
            TextBoxOPCItem.Text = NewName
            GetPropertyItems()
        End If
    End Sub
    ''' <summary>
    ''' Reads the properties chosen by the check boxes for the item in TextBoxOPCItem and writes
    ''' them into the property controls. It turns the item text into a name relative to the last
    ''' listed server, then uses the protobuf or the legacy request depending on the version.
    ''' Request failures show a message and return; properties the item lacks are collected and
    ''' reported together at the end.
    ''' </summary>
    Private Sub GetPropertyItems()
        ' Reset before any early return, so the flags only read True after a run that actually set
        ' them.
        LastEUTypeIsEnum = False
        LastEUInfoSet = False
        Dim finalErrorString As String = ""
        If CheckBoxGetProperties.IsChecked = False Then Return
        Dim GetPropertiesMaskSend() As Boolean
        If m_GetPropertiesForOPCItemReady = False Then Return

        If TextBoxOPCItem.Text = "" Then Return
        Dim ValidPropForGetProperties As Boolean = False
        ' Six-slot mask sent with the request: 0 data type, 1 scan rate, 2 description, 3 units, 4
        ' EU type, 5 EU info. One check box drives both 4 and 5.
        ReDim GetPropertiesMaskSend(5)
        If CheckBoxGetPropertiesDataType.IsChecked Then
            GetPropertiesMaskSend(0) = True
            ValidPropForGetProperties = True
        Else
            GetPropertiesMaskSend(0) = False
        End If
        If CheckBoxGetPropertiesScanRate.IsChecked Then
            GetPropertiesMaskSend(1) = True
            ValidPropForGetProperties = True
        Else
            GetPropertiesMaskSend(1) = False
        End If
        If CheckBoxGetPropertiesDescription.IsChecked Then
            GetPropertiesMaskSend(2) = True
            ValidPropForGetProperties = True
        Else
            GetPropertiesMaskSend(2) = False
        End If

        If CheckBoxGetPropertiesUnits.IsChecked Then
            GetPropertiesMaskSend(3) = True
            ValidPropForGetProperties = True
        Else
            GetPropertiesMaskSend(3) = False
        End If

        If CheckBoxGetPropertiesEUType.IsChecked Then
            GetPropertiesMaskSend(4) = True
            GetPropertiesMaskSend(5) = True
            ValidPropForGetProperties = True
        Else
            GetPropertiesMaskSend(4) = False
            GetPropertiesMaskSend(5) = False
        End If

        ' With no property check box ticked there is nothing to request.
        If ValidPropForGetProperties = False Then Return

        Dim OPCItemNameOnly As String = TextBoxOPCItem.Text

        ' A text in the '\\node\rest' form is rewritten by dropping everything up to the first
        ' backslash after the leading two and putting the last listed node and a dot in front.
        ' Example: '\\Plant2\Srv.Tag' with m_LastNodeNameForOPCItems 'Plant2' becomes
        ' 'Plant2.Srv.Tag'; '\\Plant2' with no second backslash is refused as a server.
        If OPCItemNameOnly.StartsWith("\\") Then
            OPCItemNameOnly = OPCItemNameOnly.Remove(0, 2)
            Dim ServerIndexStart As Integer
            ServerIndexStart = OPCItemNameOnly.IndexOf("\")
            If ServerIndexStart < 0 Then
                XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                CheckBoxGetProperties.IsChecked = False
                Return
            End If
            OPCItemNameOnly = OPCItemNameOnly.Remove(0, ServerIndexStart + 1)
            OPCItemNameOnly = m_LastNodeNameForOPCItems & "." & OPCItemNameOnly
        End If


        ' The item must start with the last listed server name, which is then cut off together
        ' with the separator after it. Example: server 'Plant2.Srv' and text
        ' 'Plant2.Srv.Tank1.Level' leave 'Tank1.Level'. Text equal to the server name alone makes
        ' Remove throw, and the Catch reports it as a server.
        If Not OPCItemNameOnly.StartsWith(m_LastServerNameForOPCItems) Then
            XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            CheckBoxGetProperties.IsChecked = False
            Return
        Else
            Try
                OPCItemNameOnly = OPCItemNameOnly.Remove(0, m_LastServerNameForOPCItems.Length + 1)
            Catch ex As Exception
                XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                CheckBoxGetProperties.IsChecked = False
                Return
            End Try
        End If
        ' The app GUID prefix follows the listed node: 'L' for Local, 'R' for any node.
        Dim AppGUID As String
        If m_LastNodeNameForOPCItems = "" Then
            AppGUID = ("L" & InstanceGUID & LocalInstanceGUID())
        Else
            AppGUID = ("R" & InstanceGUID & LocalInstanceGUID())
        End If

        ' Transport credentials for the current node, as in the browse methods.
        Dim mNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try

            ' Below 128 no request is made and the method ends without a message and without
            ' filling anything in.
            If m_LastSelectedWelreZoVersion >= 60 Then

                If m_LastSelectedWelreZoVersion >= 128 Then

                    Dim UserAndPassword As ClassUserAndPassword
                    UserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            Dim data As New Get_Property_Items
                            data.Version = 1
                            If m_LastSelectedWelreZoVersion < 311 Then
                                data.UserName = UserAndPassword.User
                                data.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    data.UserName = ""
                                    data.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            ' The protobuf request names 'localhost' as the node, while the legacy
                            ' request below sends m_LastNodeNameForOPCItems; the server name still
                            ' carries any node prefix.
                            data.NodeName = ("localhost")
                            data.SendAppGUID = AppGUID
                            data.ServerName = m_LastServerNameForOPCItems
                            data.FullItemPath = OPCItemNameOnly
                            ' Sent as is, with False in the slots of unticked properties.
                            data.PropertiesToReturn = GetPropertiesMaskSend
                            Protobuf.Serializer.Serialize(Of Get_Property_Items)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 288 carries the property request.
                            serverdata.CommandNumber = 288
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mNetworkUserAndPassword.User, mNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            If m_LastSelectedWelreZoVersion >= 311 Then
                                Dim NewEncryptedKey As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    NewEncryptedKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                Else
                                    NewEncryptedKey = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), NewEncryptedKey, bytes)
                                Catch ex As Exception
                                    ' Unlike the list requests, an unpack failure here is shown
                                    ' straight away and ends the method.
                                    XceedMessageBox.Show("Network Error", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return
                                End Try
                            End If
                            Dim keyguidPropertiesReturned As KeyGUID_OPC_Properties
                            keyguidPropertiesReturned = Protobuf.Serializer.Deserialize(Of KeyGUID_OPC_Properties)(New MemoryStream(bytes))
                            ' A False status shows the server's ErrorString and unticks Get
                            ' Properties; an empty Properties array is refused the same way.
                            If keyguidPropertiesReturned.Status = True Then
                                If keyguidPropertiesReturned.Properties.Length > 0 Then
                                    Dim iterm As Integer
                                    ' The ascending order matters: case 4 sets
                                    ' ComboBoxGetPropertiesEUType before case 5 reads it. Only the
                                    ' first entry of Properties is used.
                                    For iterm = 0 To GetPropertiesMaskSend.GetLength(0) - 1
                                        If GetPropertiesMaskSend(iterm) = True Then
                                            Select Case iterm
                                                Case 0
                                                    ' DataType
                                                    If keyguidPropertiesReturned.Properties(0).IncludeDataType = True Then
                                                        ' The data type number is used directly as the combo
                                                        ' box index.
                                                        ComboBoxGetPropertiesOPCDataType.SelectedIndex = keyguidPropertiesReturned.Properties(0).DataTypeAsInt
                                                    Else
                                                        finalErrorString = finalErrorString & "Data Type is Not Availble from Item" & vbNewLine
                                                        CheckBoxGetPropertiesDataType.IsChecked = False
                                                    End If
                                                Case 1
                                                    ' ScanRate
                                                    If keyguidPropertiesReturned.Properties(0).IncludeScanRate = True Then
                                                        ' ScanRate is divided by 1000 for display, e.g. 500
                                                        ' shows as 0.5.
                                                        TextBoxGetPropertiesOPCUpdateRate.Text = keyguidPropertiesReturned.Properties(0).ScanRate / 1000
                                                    Else
                                                        finalErrorString = finalErrorString & "Scan Rate is Not Availble from Item" & vbNewLine
                                                        CheckBoxGetPropertiesScanRate.IsChecked = False
                                                    End If
                                                Case 2
                                                    ' Description
                                                    If keyguidPropertiesReturned.Properties(0).IncludeDescription = True Then
                                                        TextBoxGetPropertiesDescription.Text = keyguidPropertiesReturned.Properties(0).Description
                                                    Else
                                                        finalErrorString = finalErrorString & "Description is Not Availble from Item" & vbNewLine
                                                        CheckBoxGetPropertiesDescription.IsChecked = False
                                                    End If
                                                Case 3
                                                    ' Units
                                                    If keyguidPropertiesReturned.Properties(0).IncludeUnits Then
                                                        TextBoxGetPropertiesUnits.Text = keyguidPropertiesReturned.Properties(0).Units
                                                    Else
                                                        finalErrorString = finalErrorString & "Units is Not Availble from Item" & vbNewLine
                                                        CheckBoxGetPropertiesUnits.IsChecked = False
                                                    End If
                                                Case 4
                                                    ' EUType (only)
                                                    If keyguidPropertiesReturned.Properties(0).IncludeEUType = True Then
                                                        ' EU type values of 2 or more select index 1 and
                                                        ' mark the type as enumerated; values below 2 select
                                                        ' index 0.
                                                        If keyguidPropertiesReturned.Properties(0).EUTypeAsInt >= 2 Then
                                                            ComboBoxGetPropertiesEUType.SelectedIndex = 1
                                                            LastEUTypeIsEnum = True
                                                        Else
                                                            ComboBoxGetPropertiesEUType.SelectedIndex = 0
                                                        End If
                                                    Else
                                                        finalErrorString = finalErrorString & "EU Type is Not Availble from Item" & vbNewLine
                                                        CheckBoxGetPropertiesEUType.IsChecked = False
                                                        ComboBoxGetPropertiesEUType.SelectedIndex = 0
                                                    End If
                                                Case 5
                                                    'EUInfo
                                                    If keyguidPropertiesReturned.Properties(0).IncludeEUType And keyguidPropertiesReturned.Properties(0).IncludeEUInfo Then
                                                        If ComboBoxGetPropertiesEUType.SelectedIndex = 1 Then
                                                            Try
                                                                If keyguidPropertiesReturned.Properties(0).EUTypeAsInt >= 2 Then
                                                                    If keyguidPropertiesReturned.Properties(0).EUInfoAsBytes IsNot Nothing Then
                                                                        ' For standard then null string 
                                                                        Dim EUInfoAsObject As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.UTF8.GetString(keyguidPropertiesReturned.Properties(0).EUInfoAsBytes))
                                                                        If TypeOf EUInfoAsObject Is Newtonsoft.Json.Linq.JArray AndAlso CType(EUInfoAsObject, Newtonsoft.Json.Linq.JArray).All(Function(t) t.Type = Newtonsoft.Json.Linq.JTokenType.String) Then
                                                                            EUInfoAsObject = CType(EUInfoAsObject, Newtonsoft.Json.Linq.JArray).ToObject(Of String())()
                                                                        End If
                                                                        ' EUInfoAsBytes holds UTF-8 JSON. Only a string
                                                                        ' array is kept in LastEUInfoStrings; any other
                                                                        ' shape, or a parse error, clears the text and
                                                                        ' leaves LastEUInfoSet false.
                                                                        If EUInfoAsObject.GetType().IsArray Then
                                                                            If EUInfoAsObject.GetType().GetElementType() Is GetType(String) Then
                                                                                LastEUInfoStrings = EUInfoAsObject
                                                                                LastEUInfoSet = True
                                                                                TextBoxEUInfo.Text = ModuleNetworkConnect.GetStringFromArrayOfStrings(LastEUInfoStrings)
                                                                            Else
                                                                                TextBoxEUInfo.Text = ""
                                                                            End If
                                                                        Else
                                                                            TextBoxEUInfo.Text = ""
                                                                        End If
                                                                    Else
                                                                        TextBoxEUInfo.Text = ""
                                                                    End If

                                                                Else
                                                                    TextBoxEUInfo.Text = ""
                                                                End If
                                                            Catch ex As Exception
                                                                TextBoxEUInfo.Text = ""
                                                            End Try


                                                        Else
                                                            TextBoxEUInfo.Text = ""
                                                        End If
                                                    Else
                                                        finalErrorString = finalErrorString & "EU Info is Not Availble from Item" & vbNewLine
                                                        TextBoxEUInfo.Text = ""
                                                    End If


                                            End Select
                                        End If
                                    Next
                                Else
                                    XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    CheckBoxGetProperties.IsChecked = False
                                    Return
                                End If
                            Else
                                XceedMessageBox.Show(keyguidPropertiesReturned.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                CheckBoxGetProperties.IsChecked = False
                                Return
                            End If
                        Else
                            'Has not been tested
                            Dim bytes As Object()
                            ' Legacy request: method 'SecureGetPropertyItems' with eight
                            ' arguments, {1, user, encrypted password, node, app GUID, server,
                            ' item, mask}, prefixed by the remote host fields when one is set.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Obj(5), SendObj(7) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_RemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "SecureGetPropertyItems"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = m_LastNodeNameForOPCItems
                                SendObj(4) = AppGUID
                                SendObj(5) = m_LastServerNameForOPCItems
                                SendObj(6) = OPCItemNameOnly
                                SendObj(7) = GetPropertiesMaskSend
                                Obj(5) = SendObj
                                bytes = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            Else
                                Dim Obj(2), SendObj(7) As Object
                                Obj(0) = 1
                                Obj(1) = "SecureGetPropertyItems"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                SendObj(3) = m_LastNodeNameForOPCItems
                                SendObj(4) = AppGUID
                                SendObj(5) = m_LastServerNameForOPCItems
                                SendObj(6) = OPCItemNameOnly
                                SendObj(7) = GetPropertiesMaskSend
                                Obj(2) = SendObj
                                bytes = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            End If

                            Dim cmd() As Object
                            ' Nothing back, or a first element other than 'Success', ends the
                            ' method; the second case also unticks Get Properties.
                            If bytes Is Nothing Then
                                XceedMessageBox.Show("Error obtaining OPC Properties", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If
                            If bytes(0).ToString = "Success" Then
                                ' Stripping 'Success' leaves cmd as status, message, then one
                                ' availability flag and one value per mask slot.
                                ReDim cmd(bytes.GetLength(0) - 2)
                                Dim iitem As Integer
                                For iitem = 1 To bytes.GetLength(0) - 1
                                    cmd(iitem - 1) = bytes(iitem)
                                Next
                            Else
                                XceedMessageBox.Show(bytes(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                CheckBoxGetProperties.IsChecked = False
                                Return
                            End If

                            ' cmd(0) False means the server refused, and cmd(1) holds the reason.
                            If cmd Is Nothing Then
                                XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                CheckBoxGetProperties.IsChecked = False
                                Return

                            ElseIf Not CBool(cmd(0)) Then
                                XceedMessageBox.Show("Cannot use GetProperties on Server" & vbNewLine & (cmd(1).ToString), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                CheckBoxGetProperties.IsChecked = False
                                Return
                            ElseIf cmd.GetLength(0) <> (GetPropertiesMaskSend.GetLength(0) * 2 + 2) Then
                                XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                CheckBoxGetProperties.IsChecked = False
                                Return
                            Else
                                Dim EUType As Integer = 0
                                Dim iterm As Integer
                                For iterm = 0 To GetPropertiesMaskSend.GetLength(0) - 1
                                    ' Slot i keeps its flag at i * 2 + 2 and its value right
                                    ' after. Example: units, slot 3, have the flag at 8 and the
                                    ' value at 9.
                                    Dim DataLocation As Integer = iterm * 2 + 2
                                    If GetPropertiesMaskSend(iterm) = True Then
                                        ' The flag is read only for ticked slots; a False flag
                                        ' adds a line to finalErrorString and unticks that
                                        ' property below.
                                        Dim MaskValue As Boolean = CBool(cmd(DataLocation))
                                        If MaskValue Then
                                            Select Case iterm
                                                Case 0
                                                    ComboBoxGetPropertiesOPCDataType.SelectedIndex = CInt(cmd(DataLocation + 1))
                                                Case 1
                                                    TextBoxGetPropertiesOPCUpdateRate.Text = (cmd(DataLocation + 1) / 1000)
                                                Case 2
                                                    TextBoxGetPropertiesDescription.Text = (cmd(DataLocation + 1))
                                                Case 3
                                                    TextBoxGetPropertiesUnits.Text = (cmd(DataLocation + 1))
                                                Case 4
                                                    Try
                                                        ' A value that doesn't convert leaves EUType at 0,
                                                        ' so the type shows as index 0.
                                                        EUType = cmd(DataLocation + 1)
                                                    Catch

                                                    End Try
                                                    If EUType >= 2 Then
                                                        ComboBoxGetPropertiesEUType.SelectedIndex = 1
                                                        LastEUTypeIsEnum = True
                                                    Else
                                                        ComboBoxGetPropertiesEUType.SelectedIndex = 0
                                                    End If

                                                Case 5
                                                    Dim EUParam As Object
                                                    ' As in the protobuf path, EU info counts only when
                                                    ' case 4 picked index 1, and only a string array is
                                                    ' kept.
                                                    If ComboBoxGetPropertiesEUType.SelectedIndex = 1 Then
                                                        Try
                                                            EUParam = cmd(DataLocation + 1)
                                                            If EUParam.GetType().IsArray Then
                                                                If EUParam.GetType().GetElementType() Is GetType(String) Then
                                                                    LastEUInfoStrings = EUParam
                                                                    LastEUInfoSet = True
                                                                    TextBoxEUInfo.Text = ModuleNetworkConnect.GetStringFromArrayOfStrings(LastEUInfoStrings)
                                                                Else
                                                                    TextBoxEUInfo.Text = ""
                                                                End If
                                                            Else
                                                                TextBoxEUInfo.Text = ""
                                                            End If
                                                        Catch ex As Exception
                                                            TextBoxEUInfo.Text = ""
                                                        End Try
                                                    Else
                                                        TextBoxEUInfo.Text = ""
                                                    End If

                                            End Select
                                        Else
                                            Select Case iterm
                                                Case 0
                                                    finalErrorString = finalErrorString & "Data Type is Not Availble from Item" & vbNewLine
                                                    CheckBoxGetPropertiesDataType.IsChecked = False
                                                Case 1
                                                    finalErrorString = finalErrorString & "Scan Rate is Not Availble from Item" & vbNewLine
                                                    CheckBoxGetPropertiesScanRate.IsChecked = False
                                                Case 2
                                                    finalErrorString = finalErrorString & "Description is Not Availble from Item" & vbNewLine
                                                    CheckBoxGetPropertiesDescription.IsChecked = False
                                                Case 3
                                                    finalErrorString = finalErrorString & "Units is Not Availble from Item" & vbNewLine
                                                    CheckBoxGetPropertiesUnits.IsChecked = False
                                                Case 4
                                                    finalErrorString = finalErrorString & "EU Type is Not Availble from Item" & vbNewLine
                                                    CheckBoxGetPropertiesEUType.IsChecked = False
                                                    ComboBoxGetPropertiesEUType.SelectedIndex = 0
                                                Case 5
                                                    finalErrorString = finalErrorString & "EU Info is Not Availble from Item" & vbNewLine
                                                    TextBoxEUInfo.Text = ""
                                            End Select
                                        End If


                                    End If
                                Next

                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception while sending or reading the reply lands here, shows a
                        ' generic message and ends the method without unticking Get Properties.
                        XceedMessageBox.Show("Error obtaining OPC Properties", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Failures inside the inner block show their own message there. Only failures
            ' outside it, such as in GetUserAndPassword, reach here and switch Get Properties off.
            XceedMessageBox.Show("Cannot use GetProperties on Server", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            CheckBoxGetProperties.IsChecked = False
            Return
        End Try


        ' All missing properties are shown together in one message after the controls are filled.
        If finalErrorString <> "" Then
            XceedMessageBox.Show(finalErrorString, "Properties Not Available", MessageBoxButton.OK, MessageBoxImage.Error)

        End If

    End Sub
    ''' <summary>
    ''' Builds a backslash path from the tree root down to node by walking the visual tree upward
    ''' and putting each TreeViewItem's HeaderName in front with a backslash, unless that name
    ''' already ends with one. Visuals that aren't TreeViewItems are passed over. Example: Local
    ''' &gt; Srv &gt; Area gives 'Local\Srv\Area'.
    ''' </summary>
    Public Function GetFullPath(ByVal node As TreeViewItem) As String
        Dim Sb As New System.Text.StringBuilder
        Dim curNode As DependencyObject = node
        ' Stops at the TreeView itself, or at Nothing when the item has no visual parent, in which
        ' case the path covers only what was reached.
        While curNode IsNot Nothing AndAlso curNode.GetType IsNot GetType(TreeView)
            Dim item = TryCast(curNode, TreeViewItem)
            If item IsNot Nothing Then
                If Not HeaderName(item).EndsWith("\") Then
                    Sb.Insert(0, HeaderName(item) & "\")
                Else
                    Sb.Insert(0, HeaderName(item))
                End If

            End If
            curNode = VisualTreeHelper.GetParent(curNode)
        End While
        Dim sPathNameSelected As String = Sb.ToString

        ' Removes the backslash added after the last part.
        If sPathNameSelected.EndsWith("\") Then
            sPathNameSelected = sPathNameSelected.Remove(sPathNameSelected.LastIndexOf("\"))
        End If

        Return sPathNameSelected
    End Function
    ''' <summary>
    ''' Handler for the Network root; it also runs by bubbling from node, server and folder items,
    ''' so the Tag check limits it to the root itself.
    ''' </summary>
    Private Sub NetworkOPCSelected()
        If TreeViewOPCBrowseItems.SelectedItem.Tag = "Network" Then
            ShowNetworkNodes(m_OPCTreeViewItems("Network"))
        End If

    End Sub
    ''' <summary>
    ''' Fetches the network node list and adds one 'NetworkNode' item per name under RootNode. It
    ''' sends no version probe of its own and relies on the version set by Loaded or an earlier
    ''' request.
    ''' </summary>
    Private Sub ShowNetworkNodes(ByRef RootNode As TreeViewItem)

        If m_NetworkSelected = True Then Return
        ' The flag is set before the EnableOPCCalls check, so a call before the first timer tick
        ' also marks nodes as fetched; the tick's RefreshBrowseView clears it again.
        m_NetworkSelected = True
        If EnableOPCCalls = False Then Return

        Dim SelectedNetworkNodes() As String, mTreeViewItem As TreeViewItem
        Dim mUserAndPassword As ClassUserAndPassword
        Dim SelectedNetworkNodesList() As String
        Try
            ' A pending node or host change is handled before the list is requested.
            CheckIfDifferentWelreZo()
            mUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
            ' Below 60 nothing happens; from 60 to 127 the error message below is shown.
            If m_LastSelectedWelreZoVersion >= 60 Then
                If m_LastSelectedWelreZoVersion >= 128 Then
                    Dim UserAndPassword As ClassUserAndPassword
                    UserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            ' Ver_User_Pass carries only the payload version and the credentials,
                            ' set by the same 311 rule as elsewhere.
                            Dim data As New Ver_User_Pass
                            data.Version = 1
                            If m_LastSelectedWelreZoVersion < 311 Then
                                data.UserName = UserAndPassword.User
                                data.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    data.UserName = ""
                                    data.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            Protobuf.Serializer.Serialize(Of Ver_User_Pass)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 279 carries the node list request.
                            serverdata.CommandNumber = 279
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            ' mUserAndPassword holds the transport credentials here, in the role
                            ' mNetworkUserAndPassword plays in the other methods.
                            bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mUserAndPassword.User, mUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ConfigUnPackError As Boolean = False
                            If m_LastSelectedWelreZoVersion >= 311 Then
                                Dim NewEncryptedKey As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    NewEncryptedKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                                Else
                                    NewEncryptedKey = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), NewEncryptedKey, bytes)
                                Catch ex As Exception
                                    SelectedNetworkNodesList = {"Error", "Invalid security access."}
                                    ConfigUnPackError = True
                                End Try
                            End If

                            If ConfigUnPackError = False Then
                                SelectedNetworkNodesList = Protobuf.Serializer.Deserialize(Of String())(New MemoryStream(bytes))
                            End If
                        Else

                            ' Legacy request: method 'SecureGetListOfNetworkNodes' with args {1,
                            ' user, encrypted password}, prefixed by the remote host fields when
                            ' one is set.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Obj(5), SendObj(2) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_RemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "SecureGetListOfNetworkNodes"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                Obj(5) = SendObj
                                SelectedNetworkNodesList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            Else
                                Dim Obj(2), SendObj(2) As Object
                                Obj(0) = 1
                                Obj(1) = "SecureGetListOfNetworkNodes"
                                SendObj(0) = 1
                                SendObj(1) = UserAndPassword.User
                                SendObj(2) = UserAndPassword.PasswordEncrypted
                                Obj(2) = SendObj
                                SelectedNetworkNodesList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj)))
                            End If
                        End If
                    Catch ex As Exception
                        ' Resets the version so a later call probes again; the list stays Nothing
                        ' and the message below is shown.
                        m_LastSelectedWelreZoVersion = 0
                    End Try
                End If
                If SelectedNetworkNodesList Is Nothing Then
                    XceedMessageBox.Show("Error obtaining Network Nodes from " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf SelectedNetworkNodesList(0) = "Success" Then
                    ' Strips 'Success', e.g. {'Success', 'NodeA', 'NodeB'} gives two node names.
                    ReDim SelectedNetworkNodes(SelectedNetworkNodesList.GetLength(0) - 2)
                    Dim i As Integer
                    For i = 1 To SelectedNetworkNodesList.GetLength(0) - 1
                        SelectedNetworkNodes(i - 1) = SelectedNetworkNodesList(i)
                    Next
                Else
                    XceedMessageBox.Show(SelectedNetworkNodesList(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Catch ex As Exception
            Return
        End Try
        If SelectedNetworkNodes IsNot Nothing Then
            Dim aNetworkNodeNames As String
            For Each aNetworkNodeNames In SelectedNetworkNodes
                mTreeViewItem = New TreeViewItem
                Dim label = New Label With {
                            .Style = FindResource("LabelStyleFolder")
                        }
                ' Underscore handling as in ShowServers: 'Line_2' is shown from '_Line_2' but
                ' registered under 'Line_2'.
                If aNetworkNodeNames.Contains("_") Then
                    label.Content = "_" & aNetworkNodeNames
                Else
                    label.Content = aNetworkNodeNames
                End If
                mTreeViewItem.Header = label
                AddHandler mTreeViewItem.Selected, Sub()
                                                       NetworkOPCServerSelected()
                                                   End Sub
                mTreeViewItem.Tag = "NetworkNode"
                RootNode.Items.Add(mTreeViewItem)
                ' The raw name is the key NetworkOPCServerSelected looks up after stripping the
                ' underscore.
                m_OPCTreeViewItems.Add(aNetworkNodeNames, mTreeViewItem)
            Next
        End If
        ' Reached with or without nodes; the root is expanded either way.
        TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
        RootNode.IsExpanded = True

    End Sub
    ''' <summary>
    ''' Rebuilds the tree and clears every fetched-once guard, so servers and nodes are requested
    ''' again; it sends no disconnect and keeps the known version.
    ''' </summary>
    Private Sub ButtonRefresh_Click(sender As Object, e As EventArgs) Handles ButtonRefresh.Click
        RefreshBrowseView()
    End Sub
    Private Sub TreeViewOPCBrowseItems_AfterExpand(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Prepares the dialog and settles the server version before the tree is built. The order is:
    ''' default the spec and update rate, start the one-shot timer, probe the version, let
    ''' CheckIfDifferentWelreZo handle a node or host change, then build the roots. Requests stay
    ''' disabled until the timer fires.
    ''' </summary>
    Private Sub FormBrowseOPCTag_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If ComboBoxOPCSpecification.SelectedIndex < 0 Then
            ComboBoxOPCSpecification.SelectedIndex = 0
        End If
        Dim tempDouble As Double = 1
        ' Shows '1.0' to start, on the same scale as the ScanRate / 1000 values GetPropertyItems
        ' writes here.
        TextBoxGetPropertiesOPCUpdateRate.Text = tempDouble.ToString("0.0")
        TimerSetLastSelectedNode.Enabled = True

        ' Try Version 6 if version 5 call was unsuccessful
        Try
            ' Same version probe as in ShowServers, using the current node's transport
            ' credentials.
            Dim mUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

            If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Or m_LastSelectedWelreZoVersion < 1 Then
                Try
                    Dim bytes As Byte()
                    Dim NewVersionMemStream As New MemoryStream()
                    Dim VersionProt As Integer = 6
                    Protobuf.Serializer.Serialize(Of Integer)(NewVersionMemStream, VersionProt)
                    Dim versionbytes As Byte() = NewVersionMemStream.ToArray
                    Dim serverStream As New MemoryStream
                    Dim serverdata As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    serverdata.CommandNumber = command.GetFENREVELVersion
                    serverdata.DataAsBytes = versionbytes
                    Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                    bytes = serverStream.ToArray
                    bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mUserAndPassword.User, mUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim VersionResponse As Response_GetVersion_6
                    VersionResponse = Protobuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(bytes))
                    If VersionResponse.FENREVELVersion < 1 Then
                        ' Try Old Method
                        GoTo try112
                    Else
                        m_LastSelectedWelreZoVersion = VersionResponse.FENREVELVersion
                    End If

                Catch ex As Exception
                    GoTo try112
                End Try
            Else
                GoTo try112
            End If
            Exit Try

            ' Try Old Method
try112:

            Dim SendObject(2), SendObject2(0) As Object
            SendObject2(0) = 6
            If m_RemoteSCADAHostNameSelected <> "" Then
                ReDim SendObject(5)
                SendObject(0) = 2
                SendObject(1) = 1
                SendObject(2) = m_RemoteSCADAHostNameSelected
                SendObject(3) = ""
                SendObject(4) = "GetVersion"
                SendObject(5) = SendObject2
            Else
                SendObject(0) = 1
                SendObject(1) = "GetVersion"
                SendObject(2) = SendObject2
            End If
            Dim Obj As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendObject)))
            m_LastSelectedWelreZoVersion = CInt(Obj(0))
        Catch ex As Exception
            ' Unlike the probes in the browse methods, a failure here stores 0, so the next
            ' request probes again with the protobuf form first.
            m_LastSelectedWelreZoVersion = 0
        End Try

        ' May disconnect the previous session and rebuild the tree when the node or host changed
        ' since its last run.
        CheckIfDifferentWelreZo()
        ' Builds the roots even when nothing changed.
        RefreshBrowseView()
    End Sub

    ''' <summary>
    ''' Runs once per enable: rebuild the roots, stop the timer, restore the last selection, and
    ''' only then allow requests. Rebuilding first resets m_NetworkSelected and every child list, so
    ''' anything selected before requests were allowed can be fetched now.
    ''' </summary>
    Private Sub TimerSetLastSelectedNode_Tick(sender As Object, e As EventArgs) Handles TimerSetLastSelectedNode.Tick
        RefreshBrowseView()
        TimerSetLastSelectedNode.Enabled = False
        SetLastSelectedNode()
        EnableOPCCalls = True
    End Sub
    ''' <summary>
    ''' Restores LastSelectedNode when one is set; any exception from the late-bound calls is
    ''' swallowed, so a failed restore leaves the selection as it was.
    ''' </summary>
    Friend Sub SetLastSelectedNode()
        If LastSelectedNode IsNot Nothing Then
            Try
                SyncLock LastSelectedNode
                    TreeViewOPCBrowseItems.SelectedItem.Node = LastSelectedNode
                    TreeViewOPCBrowseItems.SelectedItem.Collapse()
                End SyncLock
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Detects a change of node or remote host against the last-used pair. On a change with a
    ''' previous connection, it probes the version and, above version 1, ends both the 'L' and the
    ''' 'R' session on the old node or host through mLastUsedOPCWCF. It then records the current
    ''' connection and pair and rebuilds the tree; without a change it does nothing.
    ''' </summary>
    Private Sub CheckIfDifferentWelreZo()


        ' Credentials are looked up for the current node and are also used for the disconnect sent
        ' to the previous one.
        Dim mUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        ' A difference in either name counts as a change, so moving between local use and a remote
        ' host counts too.
        If m_NetworkNodeNameSelected <> m_LastUsedNetworkNodeSelected Or m_LastUsedRemoteSCADAHostNameSelected <> m_RemoteSCADAHostNameSelected Then
            'If user switches to a different node, remove subscriptions
            'New Node also includes LDC vs. local.

            'If the last used WCF is nothing no need to do anything
            If mLastUsedOPCWCF IsNot Nothing Then

                ' Try Version 6 if version 5 call was unsuccessful
                Try
                    ' The probe goes through the current connection and current host, not the
                    ' previous ones; its result decides which form the disconnect below takes.
                    If (m_LastSelectedWelreZoVersion >= 300) And m_OPCWCF.UseProtobuf() Or m_LastSelectedWelreZoVersion < 1 Then
                        Try
                            Dim bytes As Byte()
                            Dim NewVersionMemStream As New MemoryStream()
                            Dim VersionProt As Integer = 6
                            Protobuf.Serializer.Serialize(Of Integer)(NewVersionMemStream, VersionProt)
                            Dim versionbytes As Byte() = NewVersionMemStream.ToArray
                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            serverdata.CommandNumber = command.GetFENREVELVersion
                            serverdata.DataAsBytes = versionbytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            bytes = m_OPCWCF.SecureFENREVELProtobuf(bytes, mUserAndPassword.User, mUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim VersionResponse As Response_GetVersion_6
                            VersionResponse = Protobuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(bytes))
                            If VersionResponse.FENREVELVersion < 1 Then
                                ' Try Old Method
                                GoTo try112
                            Else
                                m_LastSelectedWelreZoVersion = VersionResponse.FENREVELVersion
                            End If

                        Catch ex As Exception
                            GoTo try112
                        End Try
                    Else
                        GoTo try112
                    End If
                    Exit Try

                    ' Try Old Method
try112:

                    Dim SendObject(2), SendObject2(0) As Object
                    SendObject2(0) = 6
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ReDim SendObject(5)
                        SendObject(0) = 2
                        SendObject(1) = 1
                        SendObject(2) = m_RemoteSCADAHostNameSelected
                        SendObject(3) = ""
                        SendObject(4) = "GetVersion"
                        SendObject(5) = SendObject2
                    Else
                        SendObject(0) = 1
                        SendObject(1) = "GetVersion"
                        SendObject(2) = SendObject2
                    End If
                    Dim Obj As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendObject)))
                    m_LastSelectedWelreZoVersion = CInt(Obj(0))
                Catch ex As Exception
                End Try
                ' Exceptions in the probe are swallowed, and the disconnect then uses whatever
                ' version was stored before.
                If m_LastSelectedWelreZoVersion > 1 Then
                    Dim NetServer As String
                    ' Both 'L' and 'R' sessions are ended, since either may have been used on the
                    ' old node; the GUIDs match those built in the browse methods because
                    ' LocalInstanceGUID is cached.
                    NetServer = ("L" & InstanceGUID & LocalInstanceGUID())
                    Try

                        ' The disconnect form is chosen by the old connection's UseProtobuf but by
                        ' the version number from the probe above.
                        If (m_LastSelectedWelreZoVersion >= 300) And mLastUsedOPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            Dim data As New Version_String
                            data.Version = 1
                            data.TheString = NetServer
                            Protobuf.Serializer.Serialize(Of Version_String)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 280 carries the disconnect, with a Version_String payload
                            ' holding the app GUID; the packet is addressed to the previous remote
                            ' host, if there was one.
                            serverdata.CommandNumber = 280
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            ' The reply is ignored and any exception is swallowed, so a failed
                            ' disconnect doesn't stop the switch.
                            mLastUsedOPCWCF.SecureFENREVELProtobuf(bytes, mUserAndPassword.User, mUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                        Else
                            ' Legacy form: method 'DisconnectFromServers' with args {1, app GUID},
                            ' prefixed by the previous host fields when one was set.
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                Dim Obj(5), SendObj(1) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_LastUsedRemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "DisconnectFromServers"
                                SendObj(0) = 1
                                SendObj(1) = NetServer
                                Obj(5) = SendObj
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj))
                            Else
                                Dim Obj(2), SendObj(1) As Object
                                Obj(0) = 1
                                Obj(1) = "DisconnectFromServers"
                                SendObj(0) = 1
                                SendObj(1) = NetServer
                                Obj(2) = SendObj
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj))
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' Second disconnect, for the 'R' session, built the same way.
                    NetServer = ("R" & InstanceGUID & LocalInstanceGUID())
                    Try

                        If (m_LastSelectedWelreZoVersion >= 300) And mLastUsedOPCWCF.UseProtobuf() Then
                            Dim bytes As Byte()
                            Dim memStream As New MemoryStream()
                            Dim data As New Version_String
                            data.Version = 1
                            data.TheString = NetServer
                            Protobuf.Serializer.Serialize(Of Version_String)(memStream, data)
                            bytes = memStream.ToArray

                            Dim serverStream As New MemoryStream
                            Dim serverdata As New FENREVELPacket
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                serverdata.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                serverdata.LDCMode = LDC_Handling_Modes.Remote_Request
                                serverdata.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                            Else
                                serverdata.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            serverdata.CommandNumber = 280
                            serverdata.DataAsBytes = bytes
                            Protobuf.Serializer.Serialize(Of FENREVELPacket)(serverStream, serverdata)
                            bytes = serverStream.ToArray
                            mLastUsedOPCWCF.SecureFENREVELProtobuf(bytes, mUserAndPassword.User, mUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                        Else
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                Dim Obj(5), SendObj(1) As Object
                                Obj(0) = 2
                                Obj(1) = 1
                                Obj(2) = m_LastUsedRemoteSCADAHostNameSelected
                                Obj(3) = ""
                                Obj(4) = "DisconnectFromServers"
                                SendObj(0) = 1
                                SendObj(1) = NetServer
                                Obj(5) = SendObj
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj))
                            Else
                                Dim Obj(2), SendObj(1) As Object
                                Obj(0) = 1
                                Obj(1) = "DisconnectFromServers"
                                SendObj(0) = 1
                                SendObj(1) = NetServer
                                Obj(2) = SendObj
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Obj))
                            End If

                        End If
                    Catch ex As Exception
                    End Try

                End If
            End If
            ' Recorded even when no disconnect was sent, so the next change disconnects through
            ' this connection.
            mLastUsedOPCWCF = m_OPCWCF

            m_LastUsedNetworkNodeSelected = m_NetworkNodeNameSelected
            m_LastUsedRemoteSCADAHostNameSelected = m_RemoteSCADAHostNameSelected

            ' Rebuilding discards every item fetched from the old node or host.
            RefreshBrowseView()
        End If
    End Sub
    Private Sub CheckBoxGetProperties_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxGetProperties.Click
        If CheckBoxGetProperties.IsChecked Then
            ' Rows get 30 pixels each, and the enumerated row 32, when Get Properties is checked,
            ' and 0 when not, which collapses them in the grid.
            RowDataType.Height = New GridLength(30)
            RowOPCUpdate.Height = New GridLength(30)
            RowDescription.Height = New GridLength(30)
            RowUnits.Height = New GridLength(30)
            EnumeratedType.Height = New GridLength(32)
        Else
            RowDataType.Height = New GridLength(0)
            RowOPCUpdate.Height = New GridLength(0)
            RowDescription.Height = New GridLength(0)
            RowUnits.Height = New GridLength(0)
            EnumeratedType.Height = New GridLength(0)
        End If
        ' The enabled state follows the same check box, so the property controls are inactive
        ' while Get Properties is off.
        CheckBoxGetPropertiesDataType.IsEnabled = CheckBoxGetProperties.IsChecked
        CheckBoxGetPropertiesScanRate.IsEnabled = CheckBoxGetProperties.IsChecked
        CheckBoxGetPropertiesDescription.IsEnabled = CheckBoxGetProperties.IsChecked
        CheckBoxGetPropertiesUnits.IsEnabled = CheckBoxGetProperties.IsChecked
        CheckBoxGetPropertiesEUType.IsEnabled = CheckBoxGetProperties.IsChecked
        ComboBoxGetPropertiesOPCDataType.IsEnabled = CheckBoxGetProperties.IsChecked
        TextBoxGetPropertiesOPCUpdateRate.IsEnabled = CheckBoxGetProperties.IsChecked
        TextBoxGetPropertiesDescription.IsEnabled = CheckBoxGetProperties.IsChecked
        TextBoxGetPropertiesUnits.IsEnabled = CheckBoxGetProperties.IsChecked
        ComboBoxGetPropertiesEUType.IsEnabled = CheckBoxGetProperties.IsChecked
        LabelSeconds.IsEnabled = CheckBoxGetProperties.IsChecked
        lblEnumeratedValues.IsEnabled = CheckBoxGetProperties.IsChecked
        TextBoxEUInfo.IsEnabled = CheckBoxGetProperties.IsChecked
        ' Hidden keeps each control's layout space; the zero row heights above are what remove
        ' that space.
        If CheckBoxGetProperties.IsChecked Then
            CheckBoxGetPropertiesDataType.Visibility = Visibility.Visible
            CheckBoxGetPropertiesScanRate.Visibility = Visibility.Visible
            CheckBoxGetPropertiesDescription.Visibility = Visibility.Visible
            CheckBoxGetPropertiesUnits.Visibility = Visibility.Visible
            CheckBoxGetPropertiesEUType.Visibility = Visibility.Visible
            ComboBoxGetPropertiesOPCDataType.Visibility = Visibility.Visible
            TextBoxGetPropertiesOPCUpdateRate.Visibility = Visibility.Visible
            TextBoxGetPropertiesDescription.Visibility = Visibility.Visible
            TextBoxGetPropertiesUnits.Visibility = Visibility.Visible
            ComboBoxGetPropertiesEUType.Visibility = Visibility.Visible
            LabelSeconds.Visibility = Visibility.Visible
            lblEnumeratedValues.Visibility = Visibility.Visible
            TextBoxEUInfo.Visibility = Visibility.Visible

        Else
            CheckBoxGetPropertiesDataType.Visibility = Visibility.Hidden
            CheckBoxGetPropertiesScanRate.Visibility = Visibility.Hidden
            CheckBoxGetPropertiesDescription.Visibility = Visibility.Hidden
            CheckBoxGetPropertiesUnits.Visibility = Visibility.Hidden
            CheckBoxGetPropertiesEUType.Visibility = Visibility.Hidden
            ComboBoxGetPropertiesOPCDataType.Visibility = Visibility.Hidden
            TextBoxGetPropertiesOPCUpdateRate.Visibility = Visibility.Hidden
            TextBoxGetPropertiesDescription.Visibility = Visibility.Hidden
            TextBoxGetPropertiesUnits.Visibility = Visibility.Hidden
            ComboBoxGetPropertiesEUType.Visibility = Visibility.Hidden
            LabelSeconds.Visibility = Visibility.Hidden
            lblEnumeratedValues.Visibility = Visibility.Hidden
            TextBoxEUInfo.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' True only after OK; Cancel leaves it False while also setting DialogResult True, so callers
    ''' tell the two apart by this field.
    ''' </summary>
    Friend OKSelected As Boolean = False
    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        OKSelected = True

        ' In WPF, setting DialogResult on a window opened with ShowDialog starts closing it, which
        ' passes through FormBrowseOPCTag_Closing.
        DialogResult = True
        ' AandE mode also closes the window explicitly.
        If m_BrowseAandEServers Then Me.Close()
        ' Done is set on every exit path: OK, Cancel and closing.
        Done = True
    End Sub



    ''' <summary>
    ''' The filter options row (60 pixels) shows only while TextBoxFilter has text; the filter
    ''' applies at the next branch fetch, not to folders already shown.
    ''' </summary>
    Private Sub TextBoxFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxFilter.TextChanged
        If TextBoxFilter.Text = "" Then
            RowFilter.Height = New GridLength(0)
        Else
            RowFilter.Height = New GridLength(60)
        End If
    End Sub
    Friend Done As Boolean = False
    ''' <summary>
    ''' Outside AandE mode closing is cancelled and the window hidden, so the same instance, with
    ''' its tree, version and cached GUID, is used again the next time it is shown. In AandE mode
    ''' the close goes ahead.
    ''' </summary>
    Private Sub FormBrowseOPCTag_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If m_BrowseAandEServers = False Then
            e.Cancel = True
            Me.Visibility = Visibility.Hidden
        End If
        Done = True
    End Sub

    ''' <summary>
    ''' Cancel closes in AandE mode; otherwise it sets DialogResult True as OK does, but leaves
    ''' OKSelected False.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        If m_BrowseAandEServers Then
            Me.Close()
        Else
            DialogResult = True
        End If

        Done = True
    End Sub

End Class
