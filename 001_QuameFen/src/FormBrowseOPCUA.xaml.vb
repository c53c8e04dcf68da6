' Browses an OPC UA server's address space through the service reached via the IOPCWCF connection,
' and lets the user pick one variable node. CheckIfNewServer stores the connection settings and
' browses the root. Selecting a folder in the tree expands it and reloads the variable list.
' Selecting a variable fills the node ID, namespace, description, data type and ID type fields.
' Each browse first learns the service version, and that cached version decides whether the
' request goes out as a protobuf OPC_UA_Browse inside a FENREVELPacket or as a legacy object
' array. Closing only hides the window, and the Done and OKSelected flags report the outcome to
' the caller.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.ComponentModel
Imports MahApps.Metro.Controls
Imports System.ServiceModel
Imports System.IO
Imports ProtoBuf

''' <summary>
''' The window is built to be reused: closing hides it, and CheckIfNewServer skips the round trip
''' when the settings have not changed, so the browsed tree survives between showings.
''' </summary>
Public Class FormBrowseOPCUA
    Inherits MetroWindow

    Dim itemforList As ListViewItem
    Private EnableBrowseSelection As Boolean

    ''' <summary>
    ''' Service connection used for every request in this window. Assign it through OPCWCF before
    ''' CheckIfNewServer runs. The version checks read m_OPCWCF.UseProtobuf with VB's
    ''' non-short-circuit And/Or, so the property is dereferenced even on the first browse, when the
    ''' version is still 0.
    ''' </summary>
    Dim m_OPCWCF As IOPCWCF
    Dim mLastUsedOPCWCF As IOPCWCF
    Friend Property OPCWCF As IOPCWCF
        Get
            Return m_OPCWCF
        End Get
        Set(value As IOPCWCF)
            m_OPCWCF = value
        End Set
    End Property
    Dim LastSelectedNode As TreeViewItem
    Private m_LastNodeNameForOPCItems As String
    Private m_LastServerNameForOPCItems As String
    ''' <summary>
    ''' Version number last reported by the service. 0 means unknown. It chooses between the
    ''' protobuf and legacy formats, and which OPC_UA_Browse version and credential fields get sent.
    ''' It is set back to 0 after any browse failure, so the next browse asks for the version again.
    ''' </summary>
    Friend m_LastSelectedWelreZoVersion As Integer = 0
    ''' <summary>
    ''' Network node whose credentials are looked up for each request. It is part of the settings
    ''' compared in CheckIfNewServer.
    ''' </summary>
    Private m_NetworkNodeNameSelected As String = ""
    Private m_LastUsedNetworkNodeSelected As String = ""
    ''' <summary>
    ''' When this is non-empty, every request takes its remote-host form: a V2 packet with
    ''' Remote_Request and LDCHost set, or the six-slot legacy envelope.
    ''' </summary>
    Private m_RemoteSCADAHostNameSelected As String = ""
    Private m_LastUsedRemoteSCADAHostNameSelected As String = ""
    ''' <summary>
    ''' Cache for LocalInstanceGUID. The empty string means no value has been generated yet.
    ''' </summary>
    Private m_InstanceGUIDFromForm As String = ""
    Private m_UseOPCUASecurity As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Turns on recycling virtualization for the tree. Only visible TreeViewItem containers are
        ' realized, and scrolled-away ones are reused, which keeps large address spaces
        ' responsive.
        TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
        TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)
    End Sub

    ''' <summary>
    ''' Entry point used by the caller each time the window is about to be shown. If every setting
    ''' matches what was last stored, it returns at once and the existing tree stays. Otherwise it
    ''' stores all settings, forgets the last handled folder and re-browses from the root.
    ''' </summary>
    Friend Sub CheckIfNewServer(NewNetworkNodeSelected As String, NewRemoteSCADAHostNameSelected As String, OPCUAServerURL As String, UseOPCUASecurity As Boolean, DomainNameSecurityOverride As String, UseUsername As Boolean, Username As String, Password As String, OPCUAEndPoint As String)
        ' The labels may hold the URL or endpoint with an extra leading underscore (see below), so
        ' both the raw and the prefixed form count as equal. For example, a stored label "_A_B"
        ' matches a new value "A_B".
        If m_NetworkNodeNameSelected = NewNetworkNodeSelected And m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected And (LabelOPCUAServer.Content = OPCUAServerURL Or LabelOPCUAServer.Content = "_" & OPCUAServerURL) And (LabelOPCUAEndPoint.Content = OPCUAEndPoint Or LabelOPCUAEndPoint.Content = "_" & OPCUAEndPoint) And m_UseOPCUASecurity = UseOPCUASecurity And m_DomainNameSecurityOverride = DomainNameSecurityOverride And m_UseUsername = UseUsername And m_Username = Username And m_Password = Password Then
            Exit Sub
        End If
        m_NetworkNodeNameSelected = NewNetworkNodeSelected
        m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected
        ' WPF Label text treats its first underscore as an access-key marker and hides it. Adding
        ' one in front means that marker is consumed, and an underscore inside the URL stays
        ' visible. "A_B" becomes "_A_B" and displays as "A_B". Every reader of the label strips
        ' that one leading underscore again.
        If OPCUAServerURL.Contains("_") Then
            LabelOPCUAServer.Content = "_" & OPCUAServerURL
        Else
            LabelOPCUAServer.Content = OPCUAServerURL
        End If
        If OPCUAEndPoint.Contains("_") Then
            LabelOPCUAEndPoint.Content = "_" & OPCUAEndPoint
        Else
            LabelOPCUAEndPoint.Content = OPCUAEndPoint
        End If
        m_UseOPCUASecurity = UseOPCUASecurity
        m_DomainNameSecurityOverride = DomainNameSecurityOverride
        m_UseUsername = UseUsername
        m_Username = Username
        m_Password = Password
        ' Clears the folder de-duplication key so that a folder with the same node ID on the new
        ' server is still handled when selected.
        m_LastTreeViewItemSelected = ""
        RefreshBrowseView(Nothing)
    End Sub

    ''' <summary>
    ''' Returns a per-instance identifier built from 16 bytes of cryptographic random data. It is
    ''' generated lazily on the first call and returned unchanged for the life of this form.
    ''' </summary>
    Private Function LocalInstanceGUID() As String
        If m_InstanceGUIDFromForm = "" Then
            Dim b As Byte() = New Byte(16 - 1) {}
            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()

            rng.GetBytes(b)
            Dim id As New Guid(b)

            m_InstanceGUIDFromForm = id.ToString
        End If

        Return m_InstanceGUIDFromForm
    End Function
    Dim m_LastRefreshBrowseViewTreeNode As TreeViewItem
    ''' <summary>
    ''' Browses one level of the address space. Nothing means the server root, in which case the
    ''' whole tree is rebuilt. A TreeViewItem means that folder, in which case child folders are
    ''' added under it. Both cases replace the variable list. It records RootNode first so that
    ''' UAFolderSelected can ignore re-entrant selection of the node being refreshed.
    ''' </summary>
    Private Sub RefreshBrowseView(ByRef RootNode As TreeViewItem)
        m_LastRefreshBrowseViewTreeNode = RootNode

        EnableBrowseSelection = False
        ' Expanding a folder keeps the rest of the tree. Only a root browse starts the tree from
        ' empty.
        If RootNode Is Nothing Then
            TreeViewOPCBrowseItems.Items.Clear()
        End If

        ListViewOPCItems.Items.Clear()

        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""

        ' These network credentials go to the transport call itself. The credentials placed inside
        ' the browse message are fetched separately below.
        Dim MyClassUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        Try
            Dim m_GetVersionNotSupported As Boolean = False
            ' Protobuf is tried when the cached version is at least 300 and the connection uses
            ' protobuf, or when no version is known yet. For example, 0 tries protobuf first. 250
            ' goes straight to the legacy query. 320 with UseProtobuf False also goes to the
            ' legacy query.
            If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Or (m_LastSelectedWelreZoVersion < 1) Then
                'get version using protobuf
                Try
                    Dim outputStreamProtobuf_GetVersion As New MemoryStream()
                    ' The request body is just this integer serialized with protobuf-net. It pairs
                    ' with the Response_GetVersion_6 reply deserialized below.
                    Dim Version As Integer = 6
                    ProtoBuf.Serializer.Serialize(outputStreamProtobuf_GetVersion, Version)
                    Dim dataProtobuf_GetVersion As Byte() = outputStreamProtobuf_GetVersion.ToArray

                    Dim outputStream As New MemoryStream()
                    Dim packet As New FENREVELPacket()
                    ' A remote SCADA host is addressed through the packet header. Without one, the
                    ' packet goes to the main plugin.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = command.GetFENREVELVersion
                    packet.DataAsBytes = dataProtobuf_GetVersion
                    ProtoBuf.Serializer.Serialize(outputStream, packet)
                    Dim data As Byte() = outputStream.ToArray

                    ' The final argument tells the transport whether the packet is meant for a
                    ' remote host.
                    Dim ReturnValueAsBytes As Byte() = (m_OPCWCF.SecureFENREVELProtobuf(data, MyClassUserAndPassword.User, MyClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> ""))

                    Dim ReturnGetVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(ReturnValueAsBytes))
                    ' A reply version below 1 is treated as "protobuf version query not
                    ' supported", and the legacy query below is used instead of the value.
                    If ReturnGetVersion.FENREVELVersion < 1 Then
                        m_GetVersionNotSupported = True
                    Else
                        m_LastSelectedWelreZoVersion = ReturnGetVersion.FENREVELVersion
                    End If
                Catch ex As Exception
                    m_GetVersionNotSupported = True
                End Try
            Else
                m_GetVersionNotSupported = True
            End If
            If m_GetVersionNotSupported Then 'old system selected....but could be OPC Point Server Selected
                'get version of OPC Systems

                Dim outSend(2) As Object

                Dim SendVersion(0) As Object

                SendVersion(0) = 6
                If m_RemoteSCADAHostNameSelected <> "" Then

                    ' ReDim without Preserve discards the three-slot local envelope. The remote
                    ' form is [2, 1, host, "", "GetVersion", [6]], and the local form is [1,
                    ' "GetVersion", [6]].
                    ReDim outSend(5)
                    outSend(0) = 2
                    outSend(1) = 1
                    outSend(2) = m_RemoteSCADAHostNameSelected
                    outSend(3) = ""
                    outSend(4) = "GetVersion"
                    outSend(5) = SendVersion

                Else
                    outSend(0) = 1
                    outSend(1) = "GetVersion"
                    outSend(2) = SendVersion

                End If

                Dim VersionReply As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                ' Slot 0 of the reply becomes the cached version. A failed call or cast lands in
                ' the Catch below.
                m_LastSelectedWelreZoVersion = CType(VersionReply(0), Integer)
            End If
        Catch ex As Exception
            ' Any failure of the legacy version query ends here with a message. When browsing
            ' the root, the tree and list are already cleared, and EnableBrowseSelection stays
            ' False.
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Return
        End Try

        ' A version still at 0 skips browsing without any message. Versions 1 to 217 are rejected
        ' as too old for OPC UA, and 218 and above proceed.
        If m_LastSelectedWelreZoVersion >= 1 Then
            If m_LastSelectedWelreZoVersion < 218 Then
                Xceed.Wpf.Toolkit.MessageBox.Show(OEM_Engine_Service & " Version needs to be upgraded to support OPC UA", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)

                Exit Sub
            End If
            ' Argument array for the legacy browse. Slot 1 holds the server URL, 2 the security
            ' flag, 3 the domain override, 4 the starting node ID, 5 the variables-only flag, 6 to
            ' 8 the OPC UA user settings, 9 is False and 10 holds the endpoint.
            Dim sen2(10) As Object

            sen2(0) = 4
            ' Removes the display-only underscore added in CheckIfNewServer, so the server gets
            ' the URL exactly as it was supplied.
            Dim ServerTemp As String = CType(LabelOPCUAServer.Content, String)
            If ServerTemp.StartsWith("_") Then
                ServerTemp = ServerTemp.Remove(0, 1)
            End If
            Dim EndPointTemp As String = CType(LabelOPCUAEndPoint.Content, String)
            If EndPointTemp.StartsWith("_") Then
                EndPointTemp = EndPointTemp.Remove(0, 1)
            End If

            sen2(1) = ServerTemp
            sen2(2) = m_UseOPCUASecurity
            sen2(3) = m_DomainNameSecurityOverride
            ' An empty starting node ID asks for the server root. Otherwise the folder's Tag
            ' carries its node ID.
            If RootNode Is Nothing Then
                sen2(4) = ""
            Else
                sen2(4) = RootNode.Tag
            End If

            sen2(5) = False 'This is GetOnlyVariables - needs to be updated!
            sen2(6) = m_UseUsername
            sen2(7) = m_Username
            sen2(8) = m_Password
            sen2(9) = False
            sen2(10) = EndPointTemp

            Try
                Dim FolderNames() As String
                Dim FolderNodeIDs() As String
                Dim VariableNames() As String
                Dim VariableNodeIDs() As String
                Dim VariableNamespaces() As String
                Dim VariableDescriptions() As String
                Dim VariableDataTypes() As String
                ' Starts empty rather than Nothing, so a legacy reply older than version 2 passes
                ' the length check below and every item gets the "String" ID type.
                Dim VariableIdTypes As String() = New String() {}
                Dim readReturnedVar As Boolean = False

                ' Credentials resolved for the network node plus the remote host. These go inside
                ' the browse message, while the transport call keeps using MyClassUserAndPassword.
                Dim MyClassUserAndPassword2 As ClassUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Then
                    Dim outputStreamProtobuf As New MemoryStream()
                    Dim UABrowse As New OPC_UA_Browse
                    ' The browse message version follows the service version. For example, 312
                    ' sends version 5, and 315 or higher sends version 6.
                    If m_LastSelectedWelreZoVersion >= 315 Then
                        UABrowse.Version = 6
                    Else
                        UABrowse.Version = 5
                    End If
                    ' Below 311, the user and encrypted password travel in the message. From 311
                    ' on, only a remote-host request fills them, with a blank user and the
                    ' ComputeABAsString value. A local request at 311 or higher leaves both fields
                    ' at their defaults.
                    If m_LastSelectedWelreZoVersion < 311 Then
                        UABrowse.UserName = MyClassUserAndPassword2.User
                        UABrowse.EncryptedPassword = MyClassUserAndPassword2.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            UABrowse.UserName = ""
                            UABrowse.EncryptedPassword = ComputeABAsString(MyClassUserAndPassword2.User, MyClassUserAndPassword2.PasswordEncrypted)
                        End If
                    End If
                    UABrowse.ServerURL = ServerTemp
                    UABrowse.UseSecurtiy = m_UseOPCUASecurity
                    UABrowse.DomainNameSecurityOverride = m_DomainNameSecurityOverride
                    If RootNode Is Nothing Then
                        UABrowse.StartingNodeID = ""
                    Else
                        UABrowse.StartingNodeID = CType(RootNode.Tag, String)
                    End If
                    UABrowse.GetOnlyVariables = False
                    UABrowse.UseUsername = m_UseUsername
                    UABrowse.OPCUAUsername = m_Username
                    UABrowse.OPCUAPassword = m_Password
                    UABrowse.GetAllItems = False
                    UABrowse.EndPoint = EndPointTemp
                    UABrowse.AllowInvalidCertificate = False

                    Serializer.Serialize(outputStreamProtobuf, UABrowse)
                    Dim dataProtobuf As Byte() = outputStreamProtobuf.ToArray

                    Dim outputStream As New MemoryStream()
                    Dim packet As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 13 carries the serialized OPC_UA_Browse. The same number is used by
                    ' GetVariables and the list-selection handler.
                    packet.CommandNumber = 13
                    packet.DataAsBytes = dataProtobuf
                    ProtoBuf.Serializer.Serialize(outputStream, packet)
                    Dim data As Byte() = outputStream.ToArray

                    Dim ReturnValueAsBytes As Byte() = (m_OPCWCF.SecureFENREVELProtobuf(data, MyClassUserAndPassword.User, MyClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> ""))

                    Dim ReturnGetVariables As OPC_UA_Browse_Result = ProtoBuf.Serializer.Deserialize(Of OPC_UA_Browse_Result)(New System.IO.MemoryStream(ReturnValueAsBytes))

                    ' On failure the server's ErrorString is shown and readReturnedVar stays
                    ' False, so the tree and list stay as cleared above.
                    If ReturnGetVariables.Success Then
                        Dim Version As Integer = ReturnGetVariables.Version
                        FolderNames = ReturnGetVariables.FolderNames
                        FolderNodeIDs = ReturnGetVariables.FolderNodeIDs
                        VariableNames = ReturnGetVariables.VariableNames
                        VariableNodeIDs = ReturnGetVariables.VariableNodeIDs
                        VariableNamespaces = ReturnGetVariables.VariableNamespaces
                        VariableDescriptions = ReturnGetVariables.VariableDescriptions
                        VariableDataTypes = ReturnGetVariables.VariableDataTypes
                        VariableIdTypes = ReturnGetVariables.VariableIdTypes
                        readReturnedVar = True
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ReturnGetVariables.ErrorString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    End If

                Else
                    ' Legacy browse. The argument array is wrapped as [1, user, encrypted
                    ' password, sen2] and sent inside the same local or remote envelope as the
                    ' legacy version query.
                    Dim tempBack As Object()

                    If m_RemoteSCADAHostNameSelected <> "" Then

                        Dim outSend(5) As Object

                        Dim SendVersion(3) As Object

                        SendVersion(0) = 1
                        SendVersion(1) = MyClassUserAndPassword2.User
                        SendVersion(2) = MyClassUserAndPassword2.PasswordEncrypted
                        SendVersion(3) = sen2

                        outSend(0) = 2
                        outSend(1) = 1
                        outSend(2) = m_RemoteSCADAHostNameSelected
                        outSend(3) = ""
                        outSend(4) = "OPCUABrowse"
                        outSend(5) = SendVersion

                        tempBack = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                    Else
                        Dim outSend(2) As Object

                        Dim SendVersion(3) As Object

                        SendVersion(0) = 1
                        SendVersion(1) = MyClassUserAndPassword2.User
                        SendVersion(2) = MyClassUserAndPassword2.PasswordEncrypted
                        SendVersion(3) = sen2

                        outSend(0) = 1
                        outSend(1) = "OPCUABrowse"
                        outSend(2) = SendVersion

                        tempBack = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                    End If

                    ' A missing reply ends the browse after the message, before
                    ' EnableBrowseSelection is set.
                    If tempBack Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning OPC UA List", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        Exit Sub
                    Else
                        ' The legacy reply is "Success" or an error text in slot 0. On success,
                        ' slot 1 is the reply version, 2 and 3 are folder names and IDs, 4 to 8
                        ' are the variable arrays, and 9 holds ID types only from reply version 2.
                        If tempBack(0).ToString = "Success" Then
                            Dim Version As Integer
                            Version = CType(tempBack(1), Integer)
                            FolderNames = CType(tempBack(2), String())
                            FolderNodeIDs = CType(tempBack(3), String())
                            VariableNames = CType(tempBack(4), String())
                            VariableNodeIDs = CType(tempBack(5), String())
                            VariableNamespaces = CType(tempBack(6), String())
                            VariableDescriptions = CType(tempBack(7), String())
                            VariableDataTypes = CType(tempBack(8), String())
                            If Version >= 2 Then
                                VariableIdTypes = CType(tempBack(9), String())
                            End If
                            readReturnedVar = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show(tempBack(1).ToString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If
                End If

                If readReturnedVar Then

                    'only create the folder tree when not expanding a node that already has children
                    Dim CreateFolders As Boolean = False
                    ' Folders are added only for a root browse or for a folder with no children
                    ' yet. Selecting an already expanded folder again therefore does not duplicate
                    ' its children.
                    If RootNode Is Nothing Then
                        CreateFolders = True
                    ElseIf RootNode.Items.Count < 1 Then
                        CreateFolders = True
                    End If

                    If CreateFolders Then
                        If FolderNames IsNot Nothing Then
                            For x As Integer = 0 To FolderNames.GetLength(0) - 1
                                Dim labelTemp As New Label
                                labelTemp.Style = CType(FindResource("LabelStyleFolder"), Style)
                                ' Same access-key handling as the server label. A folder name
                                ' "Tank_1" is shown through the content "_Tank_1".
                                If FolderNames(x).Contains("_") Then
                                    labelTemp.Content = "_" & FolderNames(x)
                                Else
                                    labelTemp.Content = FolderNames(x)
                                End If

                                Dim MyNewTreeViewItem As New TreeViewItem
                                ' TreeViewItem.Selected is a bubbling routed event. When a child
                                ' is selected, each ancestor's handler also fires, which is why
                                ' UAFolderSelected checks IsSelected.
                                AddHandler MyNewTreeViewItem.Selected, AddressOf UAFolderSelected

                                MyNewTreeViewItem.Tag = "Empty"
                                MyNewTreeViewItem.Header = labelTemp
                                ' The final Tag is the folder's node ID. UAFolderSelected reads it
                                ' for de-duplication and as the starting node of the next browse,
                                ' which means FolderNodeIDs must be at least as long as
                                ' FolderNames.
                                MyNewTreeViewItem.Tag = FolderNodeIDs(x)

                                If RootNode Is Nothing Then
                                    TreeViewOPCBrowseItems.Items.Add(MyNewTreeViewItem)
                                Else
                                    RootNode.Items.Add(MyNewTreeViewItem)
                                    ' Expanding here shows newly added children under the selected
                                    ' folder without another click.
                                    RootNode.IsExpanded = True
                                End If
                            Next


                            ' Only the children of the currently selected folder are sorted. The
                            ' key is the Label's Content, meaning the displayed text together with
                            ' any added underscore.
                            If CheckBoxSort.IsChecked Then
                                If TreeViewOPCBrowseItems.SelectedItem IsNot Nothing Then
                                    TreeViewOPCBrowseItems.SelectedItem.Items.SortDescriptions.Clear()
                                    TreeViewOPCBrowseItems.SelectedItem.Items.SortDescriptions.Add(New SortDescription("Header.Content", ListSortDirection.Ascending))
                                    TreeViewOPCBrowseItems.SelectedItem.items.Refresh()
                                End If

                            End If
                        End If
                    End If

                    ' VariableNodeIDs and VariableNamespaces are indexed directly by each name's
                    ' position. Description, data type and ID type are used only when their array
                    ' length equals the name count.
                    If VariableNames IsNot Nothing Then
                        If VariableNames.GetLength(0) > 0 Then
                            For X As Integer = 0 To VariableNames.GetLength(0) - 1
                                Dim temp1 As New ClassUAListViewItem

                                temp1.Variable = VariableNames(X)
                                temp1.NodeId = VariableNodeIDs(X)

                                temp1.UANamespace = VariableNamespaces(X)
                                ' For example, with 3 names and 3 descriptions each item gets its
                                ' own description. With 3 names and 0 descriptions every item gets
                                ' "". A missing ID type array defaults each item to "String".
                                If VariableDescriptions.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.Description = VariableDescriptions(X)
                                Else
                                    temp1.Description = ""
                                End If
                                If VariableDataTypes.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.DataType = VariableDataTypes(X)
                                Else
                                    temp1.DataType = ""
                                End If
                                If VariableIdTypes.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.IdType = VariableIdTypes(X)
                                Else
                                    temp1.IdType = "String"
                                End If

                                ListViewOPCItems.Items.Add(temp1)
                            Next
                        End If

                        ' Sorts the top-level folders by label text and the variable list by the
                        ' Variable property of ClassUAListViewItem.
                        If CheckBoxSort.IsChecked Then
                            TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
                            TreeViewOPCBrowseItems.Items.SortDescriptions.Add(New SortDescription("Header.Content", ListSortDirection.Ascending))
                            TreeViewOPCBrowseItems.Items.Refresh()

                            ListViewOPCItems.Items.SortDescriptions.Clear()
                            ListViewOPCItems.Items.SortDescriptions.Add(New SortDescription("Variable", ListSortDirection.Ascending))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Forces a fresh version query on the next browse, in case the failure came from
                ' talking to the wrong protocol or a different service.
                m_LastSelectedWelreZoVersion = 0
                Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            End Try
            ' Reached after success and after a protobuf error reply. The legacy error exits above
            ' leave this flag False.
            EnableBrowseSelection = True
        End If
    End Sub
    ''' <summary>
    ''' Connection settings stored by CheckIfNewServer. They are compared there and copied into
    ''' every browse request.
    ''' </summary>
    Private m_DomainNameSecurityOverride As String = ""
    Private m_UseUsername As Boolean = False
    Private m_Username As String = ""
    Private m_Password As String = ""
    ''' <summary>
    ''' Reloads only the variable list for one node ID. It uses the same version negotiation and two
    ''' wire formats as RefreshBrowseView but sets the variables-only flag, and the tree is left
    ''' untouched.
    ''' </summary>
    Private Sub GetVariables(ByVal NodeID As String)
        ListViewOPCItems.Items.Clear()
        Dim MyClassUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        Try
            Dim m_GetVersionNotSupported As Boolean = False
            ' Same version decision as in RefreshBrowseView. This method also works when called on
            ' its own, before any root browse.
            If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Or (m_LastSelectedWelreZoVersion < 1) Then
                'get version using protobuf
                Try
                    Dim outputStreamProtobuf_GetVersion As New MemoryStream()
                    Dim Version As Integer = 6
                    ProtoBuf.Serializer.Serialize(outputStreamProtobuf_GetVersion, Version)
                    Dim dataProtobuf_GetVersion As Byte() = outputStreamProtobuf_GetVersion.ToArray

                    Dim outputStream As New MemoryStream()
                    Dim packet As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = command.GetFENREVELVersion
                    packet.DataAsBytes = dataProtobuf_GetVersion
                    ProtoBuf.Serializer.Serialize(outputStream, packet)
                    Dim data As Byte() = outputStream.ToArray

                    Dim ReturnValueAsBytes As Byte() = (m_OPCWCF.SecureFENREVELProtobuf(data, MyClassUserAndPassword.User, MyClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> ""))

                    Dim ReturnGetVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(ReturnValueAsBytes))
                    If ReturnGetVersion.FENREVELVersion < 1 Then
                        m_GetVersionNotSupported = True
                    Else
                        m_LastSelectedWelreZoVersion = ReturnGetVersion.FENREVELVersion
                    End If
                Catch ex As Exception
                    m_GetVersionNotSupported = True
                End Try
            Else
                m_GetVersionNotSupported = True
            End If
            If m_GetVersionNotSupported Then 'old system selected....but could be OPC Point Server Selected
                'get version of OPC Systems

                Dim outSend(2) As Object

                Dim SendVersion(0) As Object

                SendVersion(0) = 6
                If m_RemoteSCADAHostNameSelected <> "" Then

                    ReDim outSend(5)
                    outSend(0) = 2
                    outSend(1) = 1
                    outSend(2) = m_RemoteSCADAHostNameSelected
                    outSend(3) = ""
                    outSend(4) = "GetVersion"
                    outSend(5) = SendVersion

                Else
                    outSend(0) = 1
                    outSend(1) = "GetVersion"
                    outSend(2) = SendVersion

                End If

                Dim VersionReply As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                m_LastSelectedWelreZoVersion = CType(VersionReply(0), Integer)
            End If
        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Return
        End Try

        ' Same thresholds as RefreshBrowseView: unknown versions skip, and 1 to 217 are rejected.
        If m_LastSelectedWelreZoVersion >= 1 Then
            If m_LastSelectedWelreZoVersion < 218 Then
                Xceed.Wpf.Toolkit.MessageBox.Show(OEM_Engine_Service & " Version needs to be upgraded to support OPC UA", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                Exit Sub
            End If
            Dim x1 As String = "L" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()

            Dim sen2(10) As Object

            sen2(0) = 4
            Dim ServerTemp As String = CType(LabelOPCUAServer.Content, String)
            If ServerTemp.StartsWith("_") Then
                ServerTemp = ServerTemp.Remove(0, 1)
            End If
            Dim EndPointTemp As String = CType(LabelOPCUAEndPoint.Content, String)
            If EndPointTemp.StartsWith("_") Then
                EndPointTemp = EndPointTemp.Remove(0, 1)
            End If

            sen2(1) = ServerTemp
            sen2(2) = m_UseOPCUASecurity
            sen2(3) = m_DomainNameSecurityOverride
            ' Starting node is the caller's node ID. Slot 5 is True, so the server returns only
            ' variables.
            sen2(4) = NodeID
            sen2(5) = True 'This is GetOnlyVariables
            sen2(6) = m_UseUsername
            sen2(7) = m_Username
            sen2(8) = m_Password
            sen2(8) = m_Password
            sen2(8) = m_Password
            sen2(9) = False
            sen2(10) = EndPointTemp

            Try
                Dim VariableNames() As String
                Dim VariableNodeIDs() As String
                Dim VariableNamespaces() As String
                Dim VariableDescriptions() As String
                Dim VariableDataTypes() As String
                Dim VariableIdTypes() As String = New String() {}
                Dim MyClassUserAndPassword2 As ClassUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
                Dim readReturnedVar As Boolean = False
                If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Then
                    Dim outputStreamProtobuf As New MemoryStream()
                    Dim UABrowse As New OPC_UA_Browse
                    If m_LastSelectedWelreZoVersion >= 315 Then
                        UABrowse.Version = 6
                    Else
                        UABrowse.Version = 5
                    End If
                    If m_LastSelectedWelreZoVersion < 311 Then
                        UABrowse.UserName = MyClassUserAndPassword2.User
                        UABrowse.EncryptedPassword = MyClassUserAndPassword2.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            UABrowse.UserName = ""
                            UABrowse.EncryptedPassword = ComputeABAsString(MyClassUserAndPassword2.User, MyClassUserAndPassword2.PasswordEncrypted)
                        End If
                    End If
                    UABrowse.ServerURL = ServerTemp
                    UABrowse.UseSecurtiy = m_UseOPCUASecurity
                    UABrowse.DomainNameSecurityOverride = m_DomainNameSecurityOverride
                    ' Same StartingNodeID and GetOnlyVariables pair as the legacy sen2 slots 4 and
                    ' 5.
                    UABrowse.StartingNodeID = NodeID
                    UABrowse.GetOnlyVariables = True
                    UABrowse.UseUsername = m_UseUsername
                    UABrowse.OPCUAUsername = m_Username
                    UABrowse.OPCUAPassword = m_Password
                    UABrowse.GetAllItems = False
                    UABrowse.EndPoint = EndPointTemp
                    UABrowse.AllowInvalidCertificate = False

                    Serializer.Serialize(outputStreamProtobuf, UABrowse)
                    Dim dataProtobuf As Byte() = outputStreamProtobuf.ToArray

                    Dim outputStream As New MemoryStream()
                    Dim packet As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 13
                    packet.DataAsBytes = dataProtobuf
                    ProtoBuf.Serializer.Serialize(outputStream, packet)
                    Dim data As Byte() = outputStream.ToArray

                    Dim ReturnValueAsBytes As Byte() = (m_OPCWCF.SecureFENREVELProtobuf(data, MyClassUserAndPassword.User, MyClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> ""))

                    Dim ReturnGetVariables As OPC_UA_Browse_Result = ProtoBuf.Serializer.Deserialize(Of OPC_UA_Browse_Result)(New System.IO.MemoryStream(ReturnValueAsBytes))

                    If ReturnGetVariables.Success Then
                        Dim Version As Integer = ReturnGetVariables.Version
                        ' Folder arrays come back in the result but are not used, since the tree
                        ' is not modified here.
                        Dim FolderNames() As String = ReturnGetVariables.FolderNames
                        Dim FolderNodeIDs() As String = ReturnGetVariables.FolderNodeIDs
                        VariableNames = ReturnGetVariables.VariableNames
                        VariableNodeIDs = ReturnGetVariables.VariableNodeIDs
                        VariableNamespaces = ReturnGetVariables.VariableNamespaces
                        VariableDescriptions = ReturnGetVariables.VariableDescriptions
                        VariableDataTypes = ReturnGetVariables.VariableDataTypes
                        VariableIdTypes = ReturnGetVariables.VariableIdTypes
                        readReturnedVar = True
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ReturnGetVariables.ErrorString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    End If
                Else
                    Dim tempBack As Object()

                    If m_RemoteSCADAHostNameSelected <> "" Then

                        Dim outSend(5) As Object

                        Dim SendVersion(3) As Object

                        SendVersion(0) = 1
                        SendVersion(1) = MyClassUserAndPassword2.User
                        SendVersion(2) = MyClassUserAndPassword2.PasswordEncrypted
                        SendVersion(3) = sen2

                        outSend(0) = 2
                        outSend(1) = 1
                        outSend(2) = m_RemoteSCADAHostNameSelected
                        outSend(3) = ""
                        outSend(4) = "OPCUABrowse"
                        outSend(5) = SendVersion

                        tempBack = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                    Else
                        Dim outSend(2) As Object

                        Dim SendVersion(3) As Object

                        SendVersion(0) = 1
                        SendVersion(1) = MyClassUserAndPassword2.User
                        SendVersion(2) = MyClassUserAndPassword2.PasswordEncrypted
                        SendVersion(3) = sen2

                        outSend(0) = 1
                        outSend(1) = "OPCUABrowse"
                        outSend(2) = SendVersion

                        tempBack = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(outSend)))
                    End If

                    If tempBack Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning OPC UA List", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        Exit Sub
                    Else
                        If tempBack(0).ToString = "Success" Then
                            Dim Version As Integer
                            Version = CType(tempBack(1), Integer)
                            ' Slots 2 and 3 (folders) are skipped. The other slot positions match
                            ' the legacy reply read in RefreshBrowseView.
                            VariableNames = CType(tempBack(4), String())
                            VariableNodeIDs = CType(tempBack(5), String())
                            VariableNamespaces = CType(tempBack(6), String())
                            VariableDescriptions = CType(tempBack(7), String())
                            VariableDataTypes = CType(tempBack(8), String())
                            If Version >= 2 Then
                                VariableIdTypes = CType(tempBack(9), String())
                            End If
                            readReturnedVar = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show(tempBack(1).ToString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If
                End If

                If readReturnedVar Then

                    If VariableNames IsNot Nothing Then
                        If VariableNames.GetLength(0) > 0 Then
                            For X As Integer = 0 To VariableNames.GetLength(0) - 1
                                Dim temp1 As New ClassUAListViewItem

                                temp1.Variable = VariableNames(X)
                                temp1.NodeId = VariableNodeIDs(X)

                                temp1.UANamespace = VariableNamespaces(X)
                                If VariableDescriptions.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.Description = VariableDescriptions(X)
                                Else
                                    temp1.Description = ""
                                End If
                                If VariableDataTypes.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.DataType = VariableDataTypes(X)
                                Else
                                    temp1.DataType = ""
                                End If
                                If VariableIdTypes.GetLength(0) = VariableNames.GetLength(0) Then
                                    temp1.IdType = VariableIdTypes(X)
                                Else
                                    temp1.IdType = "String"
                                End If

                                ListViewOPCItems.Items.Add(temp1)
                            Next

                            ' Forces the list to lay out the new items immediately rather than at
                            ' the next layout pass.
                            ListViewOPCItems.UpdateLayout()
                        End If

                        If CheckBoxSort.IsChecked Then

                            ListViewOPCItems.Items.SortDescriptions.Clear()
                            ListViewOPCItems.Items.SortDescriptions.Add(New SortDescription("Variable", ListSortDirection.Ascending))
                        End If
                    End If

                End If
            Catch ex As Exception
                ' Same reset as in RefreshBrowseView, so the next request re-queries the service
                ' version.
                m_LastSelectedWelreZoVersion = 0
                Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            End Try

            EnableBrowseSelection = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the folder de-duplication key and rebuilds the whole tree from the server root with
    ''' the current settings.
    ''' </summary>
    Private Sub ButtonRefresh_Click_1(sender As Object, e As EventArgs) Handles ButtonRefresh.Click
        m_LastTreeViewItemSelected = ""
        RefreshBrowseView(Nothing)
    End Sub

    ''' <summary>
    ''' Node ID of the folder last handled by UAFolderSelected. A repeated Selected for the same
    ''' node ID is ignored until this is cleared.
    ''' </summary>
    Dim m_LastTreeViewItemSelected As String = ""
    ''' <summary>
    ''' Handles folder selection. It filters out bubbled and repeated events, then browses the
    ''' selected folder's children and reloads its variables.
    ''' </summary>
    Private Sub UAFolderSelected(sender As Object, e As RoutedEventArgs)
        Try
            Dim FolderItem As TreeViewItem = CType(sender, TreeViewItem)
            ' Ancestors receive the bubbled Selected event with themselves as sender. Only the
            ' item that is actually selected continues.
            If Not FolderItem.IsSelected Then Exit Sub
            ' Selecting a folder whose node ID was just handled does nothing. This also absorbs
            ' repeats raised while the tree is being modified.
            If FolderItem.Tag.ToString = m_LastTreeViewItemSelected Then Exit Sub
            m_LastTreeViewItemSelected = FolderItem.Tag.ToString

        Catch ex As Exception

        End Try
        ' m_LastRefreshBrowseViewTreeNode is set at the start of RefreshBrowseView and cleared
        ' below. A selection event for the node currently being refreshed is therefore skipped
        ' instead of starting a nested refresh.
        If m_LastRefreshBrowseViewTreeNode Is Nothing OrElse TreeViewOPCBrowseItems.SelectedItem IsNot m_LastRefreshBrowseViewTreeNode Then

            ' Order matters. RefreshBrowseView adds the child folders and fills the list with an
            ' unfiltered browse, and then GetVariables replaces the list with the variables-only
            ' result for the same node.
            RefreshBrowseView(CType(TreeViewOPCBrowseItems.SelectedItem, TreeViewItem))
            GetVariables(CType(TreeViewOPCBrowseItems.SelectedItem.tag, String))
            ' Clears the re-entrancy marker so a later selection of this same item can refresh
            ' again once the de-duplication key changes.
            m_LastRefreshBrowseViewTreeNode = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Copies the selected variable into the detail fields and maps its data type and ID type
    ''' strings to the combo boxes. A data type of "ReadProperties" triggers a separate single-node
    ''' request to learn the real description and type.
    ''' </summary>
    Private Sub ListViewOPCItems_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListViewOPCItems.SelectionChanged
        If ListViewOPCItems.SelectedItems.Count >= 1 Then
            Dim temp1 As New ClassUAListViewItem

            temp1 = CType(ListViewOPCItems.SelectedItem, ClassUAListViewItem)
            TextBoxNodeID.Text = temp1.NodeId
            TextBoxNamespace.Text = temp1.UANamespace
            Dim DataTypeDoDone As String = temp1.DataType
            ' "ReadProperties" is a placeholder type from the browse result. A version 7
            ' OPC_UA_Browse starting at this node fetches the actual description and data type
            ' before the combo box is set.
            If DataTypeDoDone = "ReadProperties" Then
                Dim Description As String = ""
                Try

                    ' The variable names are the reverse of the browse methods, but the roles are
                    ' the same. This pair (network node plus remote host) goes into the message,
                    ' and the network-only pair below goes to the transport call.
                    Dim MyClassUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)

                    Dim MyClassUserAndPassword2 As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

                    Dim ServerTemp As String = CType(LabelOPCUAServer.Content, String)
                    If ServerTemp.StartsWith("_") Then
                        ServerTemp = ServerTemp.Remove(0, 1)
                    End If
                    Dim EndPointTemp As String = CType(LabelOPCUAEndPoint.Content, String)
                    If EndPointTemp.StartsWith("_") Then
                        EndPointTemp = EndPointTemp.Remove(0, 1)
                    End If

                    Dim outputStreamProtobuf As New MemoryStream()
                    Dim UABrowse As New OPC_UA_Browse
                    ' Version 7 is sent without checking the cached service version. Only the
                    ' remote-host case fills the user fields, using the same ComputeABAsString
                    ' form as the browse requests.
                    UABrowse.Version = 7
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        UABrowse.UserName = ""
                        UABrowse.EncryptedPassword = ComputeABAsString(MyClassUserAndPassword.User, MyClassUserAndPassword.PasswordEncrypted)
                    End If
                    UABrowse.ServerURL = ServerTemp
                    UABrowse.UseSecurtiy = m_UseOPCUASecurity
                    UABrowse.DomainNameSecurityOverride = m_DomainNameSecurityOverride
                    UABrowse.StartingNodeID = temp1.NodeId
                    UABrowse.GetOnlyVariables = True
                    UABrowse.UseUsername = m_UseUsername
                    UABrowse.OPCUAUsername = m_Username
                    UABrowse.OPCUAPassword = m_Password
                    UABrowse.GetAllItems = False
                    UABrowse.EndPoint = EndPointTemp
                    UABrowse.AllowInvalidCertificate = False

                    Serializer.Serialize(outputStreamProtobuf, UABrowse)
                    Dim dataProtobuf As Byte() = outputStreamProtobuf.ToArray

                    Dim outputStream As New MemoryStream()
                    Dim packet As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 13
                    packet.DataAsBytes = dataProtobuf
                    ProtoBuf.Serializer.Serialize(outputStream, packet)
                    Dim data As Byte() = outputStream.ToArray

                    Dim ReturnValueAsBytes As Byte() = (m_OPCWCF.SecureFENREVELProtobuf(data, MyClassUserAndPassword2.User, MyClassUserAndPassword2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> ""))

                    Dim ReturnGetVariables As OPC_UA_Browse_Result = ProtoBuf.Serializer.Deserialize(Of OPC_UA_Browse_Result)(New System.IO.MemoryStream(ReturnValueAsBytes))
                    If ReturnGetVariables.Success Then
                        Dim VariableDescriptions() As String = ReturnGetVariables.VariableDescriptions
                        Dim VariableDataTypes() As String = ReturnGetVariables.VariableDataTypes

                        ' Only the first description and data type are used, because the request
                        ' starts at this single node. An empty array keeps the defaults.
                        If VariableDescriptions.Length > 0 Then
                            Description = VariableDescriptions(0)
                        End If
                        If VariableDataTypes.Length > 0 Then
                            DataTypeDoDone = VariableDataTypes(0)
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' If the request failed, Description is "" and DataTypeDoDone is still
                ' "ReadProperties", which selects entry 18 below.
                TextBoxDescription.Text = Description
            Else
                TextBoxDescription.Text = temp1.Description
            End If
            ' Maps the type name to the combo entry at the same position: 0 to 11 are scalar
            ' types, 12 to 17 are array types, and anything unrecognised, including "", selects
            ' 18.
            Select Case DataTypeDoDone
                Case "Double Float"
                    ComboBox_Value_DataType.SelectedIndex = 0
                Case "Single Float"
                    ComboBox_Value_DataType.SelectedIndex = 1
                Case "Signed Byte"
                    ComboBox_Value_DataType.SelectedIndex = 2
                Case "Unsigned Byte"
                    ComboBox_Value_DataType.SelectedIndex = 3
                Case "Short Integer"
                    ComboBox_Value_DataType.SelectedIndex = 4
                Case "Unsigned Short Integer"
                    ComboBox_Value_DataType.SelectedIndex = 5
                Case "Integer"
                    ComboBox_Value_DataType.SelectedIndex = 6
                Case "Unsigned Integer"
                    ComboBox_Value_DataType.SelectedIndex = 7
                Case "Long Integer"
                    ComboBox_Value_DataType.SelectedIndex = 8
                Case "Unsigned Long Integer"
                    ComboBox_Value_DataType.SelectedIndex = 9
                Case "Boolean"
                    ComboBox_Value_DataType.SelectedIndex = 10
                Case "String"
                    ComboBox_Value_DataType.SelectedIndex = 11
                Case "Array Double"
                    ComboBox_Value_DataType.SelectedIndex = 12
                Case "Array Integer"
                    ComboBox_Value_DataType.SelectedIndex = 13
                Case "Array String"
                    ComboBox_Value_DataType.SelectedIndex = 14
                Case "Array Single"
                    ComboBox_Value_DataType.SelectedIndex = 15
                Case "Array Byte"
                    ComboBox_Value_DataType.SelectedIndex = 16
                Case "Array Bool"
                    ComboBox_Value_DataType.SelectedIndex = 17
                Case Else
                    ComboBox_Value_DataType.SelectedIndex = 18
            End Select

            ' Maps the OPC UA NodeId identifier type to entries 0 to 3. An unknown value leaves
            ' the combo box on its previous selection.
            Select Case temp1.IdType
                Case "Numeric"
                    ComboBoxIdType.SelectedIndex = 0
                Case "String"
                    ComboBoxIdType.SelectedIndex = 1
                Case "Guid"
                    ComboBoxIdType.SelectedIndex = 2
                Case "Opaque"
                    ComboBoxIdType.SelectedIndex = 3
                Case Else
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Outcome flags read by the caller. Done becomes True on OK, Cancel or close, and OKSelected
    ''' only on OK.
    ''' </summary>
    Friend Done As Boolean = False
    Friend OKSelected As Boolean = False


    ''' <summary>
    ''' Setting DialogResult ends a ShowDialog call. OKSelected is what tells OK apart from Cancel.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        OKSelected = True
        Done = True
        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' Cancel also sets DialogResult to True, so the caller has to check OKSelected, not
    ''' DialogResult, to detect cancellation.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click

        Done = True

        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' Every close is cancelled and the window is hidden instead. The instance, its connection
    ''' settings and its browsed tree stay available for the next time it is shown.
    ''' </summary>
    Private Sub FormBrowseOPCUA_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Visibility = Windows.Visibility.Hidden
        Done = True

    End Sub

End Class
