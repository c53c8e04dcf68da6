Imports System.IO
Imports MahApps.Metro.Controls
Imports ProtoBuf

''' <summary>
''' One Click import of OPC UA items. The engine browses the OPC UA server; this window shows the
''' server's folders, and the folder selected last becomes LastNodeID (empty means the server
''' root). After ShowDialog returns True the caller reads LastNodeID, the tag settings of the
''' right-hand panel and the connection fields given to New.
''' </summary>
Partial Public Class FormBrowseMultipleOPCUAItems
    Inherits MetroWindow

    ''' <summary>
    ''' The service proxy for every browse. While it is Nothing, RefreshBrowseView still clears the
    ''' tree on a full refresh but sends nothing.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    Private m_NetworkNodeNameSelected As String = ""
    ''' <summary>
    ''' An empty host name sends each browse to the directly connected node. Any other value routes
    ''' it through that remote host.
    ''' </summary>
    Private m_RemoteSCADAHostNameSelected As String = ""
    ''' <summary>
    ''' Set by the caller after New and before ShowDialog; the browse runs on Loaded with it.
    ''' </summary>
    Friend m_LastSelectedWelreZoVersion As Integer = 0
    ''' <summary>
    ''' These connection settings are copied unchanged into every browse request, so they must be
    ''' set before the window loads.
    ''' </summary>
    Friend m_UseOPCUASecurity As Boolean = False
    Friend m_DomainNameSecurityOverride As String = ""
    Friend m_UseUsername As Boolean = False
    Friend m_Username As String = ""
    Friend m_Password As String = ""
    Friend DriverInterface As String = ""
    ''' <summary>
    ''' Empty means the server root. UAFolderSelected sets it to the selected folder's node id, and
    ''' a full refresh resets it.
    ''' </summary>
    Friend LastNodeID As String = ""

    ''' <summary>
    ''' Only stores the connection settings and fills the labels and the data-type list. No network
    ''' call happens here. The first browse waits for Loaded.
    ''' </summary>
    Friend Sub New(ByRef OPCWCF As IOPCWCF, NetworkNodeSelected As String, RemoteSCADAHostNameSelected As String, OPCUAServerURL As String,
                   UseOPCUASecurity As Boolean, DomainNameSecurityOverride As String, UseUsername As Boolean, Username As String, Password As String,
                   DriverInterfaceName As String, OPCUAEndPoint As String)

        InitializeComponent()

        m_OPCWCF = OPCWCF
        m_NetworkNodeNameSelected = NetworkNodeSelected
        m_RemoteSCADAHostNameSelected = RemoteSCADAHostNameSelected
        m_UseOPCUASecurity = UseOPCUASecurity
        m_DomainNameSecurityOverride = DomainNameSecurityOverride
        m_UseUsername = UseUsername
        m_Username = Username
        m_Password = Password
        DriverInterface = DriverInterfaceName

        ' A Label takes the first underscore as an access-key marker, so one extra leading
        ' underscore keeps the text whole; the caller strips it again before sending.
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

        ' Clearing first makes the list hold exactly the entries below, even if the designer
        ' supplied items.
        ComboBoxGetPropertiesOPCDataType.Items.Clear()
        ComboBoxGetPropertiesOPCDataType.Items.Add("Double Float")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Single Float")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Signed Byte")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Byte")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Short Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Short Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Long Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Long Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Boolean")
        ComboBoxGetPropertiesOPCDataType.Items.Add("String")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array Double")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array Integer")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array String")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array Single")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array Byte")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Array Bool")
        ComboBoxGetPropertiesOPCDataType.Items.Add("Object")
        ' Index 18 is "Object", the last of the 19 entries above.
        ComboBoxGetPropertiesOPCDataType.SelectedIndex = 18
    End Sub

    ''' <summary>
    ''' An empty name shows the root-level text. Otherwise the same underscore doubling as in New
    ''' applies. For example, "Line_1" becomes "Add Tags to group _Line_1", which displays as "Add
    ''' Tags to group Line_1".
    ''' </summary>
    Friend Sub SetGroupName(NewGroupNameToAddTags As String)
        If NewGroupNameToAddTags = "" Then
            Me.LabelAddTagsToGroup.Content = "Add Tags to root level of service"
        Else
            If NewGroupNameToAddTags.Contains("_") Then NewGroupNameToAddTags = "_" & NewGroupNameToAddTags
            Me.LabelAddTagsToGroup.Content = "Add Tags to group " & NewGroupNameToAddTags
        End If
    End Sub

    Private Sub FormBrowseMultipleOPCUAItems_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The "0.0" format follows the current culture, so 1.0 may show as "1.0" or "1,0".
        TextBoxGetPropertiesOPCUpdateRate.Text = (1.0).ToString("0.0")
        TextBoxGain.Text = (1.0).ToString("0.0")
        TextBoxHighRange.Text = (100.0).ToString("0.0")
        TextBoxLowRange.Text = (0.0).ToString("0.0")
        TextBoxOffset.Text = (0.0).ToString("0.0")
        ' The first browse starts from the root. m_LastSelectedWelreZoVersion is read here, so it
        ' must already be set.
        RefreshBrowseView(Nothing)
    End Sub

    ''' <summary>
    ''' A full rebuild: the tree is cleared, LastNodeID returns to the root and the expanded folders
    ''' are lost.
    ''' </summary>
    Private Sub ButtonRefresh_Click(sender As Object, e As RoutedEventArgs) Handles ButtonRefresh.Click
        RefreshBrowseView(Nothing)
    End Sub

    ''' <summary>
    ''' With RootNode Nothing the tree is cleared, LastNodeID goes back to the server root and the
    ''' root folders are listed. Otherwise the folders under RootNode are added to it.
    ''' </summary>
    Private Sub RefreshBrowseView(RootNode As TreeViewItem)
        If RootNode Is Nothing Then
            TreeViewOPCBrowseItems.Items.Clear()
            ' This reset happens before the connection and version checks, so even a failed
            ' refresh leaves the tree empty and LastNodeID at the root.
            LastNodeID = ""
        End If
        If m_OPCWCF Is Nothing Then Exit Sub
        ' Below 218 nothing is sent. The user gets the upgrade message and the tree stays as
        ' cleared.
        If m_LastSelectedWelreZoVersion < 218 Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " Version needs to be upgraded to support OPC UA", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End If

        Dim ServerTemp As String = CType(LabelOPCUAServer.Content, String)
        ' Only the one added underscore is removed. A URL can start with "_" only if it contains
        ' one, and then New prefixed it, so the round trip is exact: "_a" is shown as "__a" and
        ' sent as "_a".
        If ServerTemp.StartsWith("_") Then ServerTemp = ServerTemp.Remove(0, 1)
        Dim EndPointTemp As String = CType(LabelOPCUAEndPoint.Content, String)
        If EndPointTemp.StartsWith("_") Then EndPointTemp = EndPointTemp.Remove(0, 1)
        Dim StartingNodeID As String = ""
        ' The folder's node id, stored in its Tag when it was added, becomes the start of this
        ' browse.
        If RootNode IsNot Nothing Then StartingNodeID = CType(RootNode.Tag, String)

        ' Transport credentials are the node's; the ones inside the request are those of the node
        ' and remote host pair.
        Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
        Dim FolderNames() As String = Nothing
        Dim FolderNodeIDs() As String = Nothing
        Try
            ' And evaluates both operands, but m_OPCWCF is already known to be non-null here.
            ' Versions from 300 use the protobuf path only when the proxy also reports
            ' UseProtobuf; otherwise the legacy array path runs.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Dim UABrowse As New OPC_UA_Browse
                ' For example, version 312 sends request Version 5 and version 315 sends 6.
                If m_LastSelectedWelreZoVersion >= 315 Then
                    UABrowse.Version = 6
                Else
                    UABrowse.Version = 5
                End If
                ' Below 311 the plain user and the encrypted password go in the request. From 311
                ' with a remote host, the user name is left empty and the password field carries
                ' ComputeABAsString of both. From 311 with no remote host, neither field is set
                ' here.
                If m_LastSelectedWelreZoVersion < 311 Then
                    UABrowse.UserName = UserAndPassword.User
                    UABrowse.EncryptedPassword = UserAndPassword.PasswordEncrypted
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    UABrowse.UserName = ""
                    UABrowse.EncryptedPassword = ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                End If
                UABrowse.ServerURL = ServerTemp
                UABrowse.UseSecurtiy = m_UseOPCUASecurity
                UABrowse.DomainNameSecurityOverride = m_DomainNameSecurityOverride
                UABrowse.StartingNodeID = StartingNodeID
                UABrowse.GetOnlyVariables = False
                UABrowse.UseUsername = m_UseUsername
                UABrowse.OPCUAUsername = m_Username
                UABrowse.OPCUAPassword = m_Password
                UABrowse.GetAllItems = False
                UABrowse.EndPoint = EndPointTemp
                UABrowse.AllowInvalidCertificate = False
                Dim BrowseStream As New MemoryStream()
                Serializer.Serialize(BrowseStream, UABrowse)

                Dim packet As New FENREVELPacket()
                ' A remote host selects the V2 packet with the host name and remote-request mode.
                ' Without one, the V1 packet goes to the main plugin.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    packet.LDCMode = LDC_Handling_Modes.Remote_Request
                    packet.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                packet.CommandNumber = 13
                ' The packet carries the already serialized browse request as its payload, so the
                ' request is encoded twice: once alone and once inside the packet.
                packet.DataAsBytes = BrowseStream.ToArray
                Dim PacketStream As New MemoryStream()
                Serializer.Serialize(PacketStream, packet)

                ' The last argument is True only when a remote host is selected. The reply is read
                ' directly as an OPC_UA_Browse_Result.
                Dim ReturnValueAsBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(PacketStream.ToArray, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim BrowseResult As OPC_UA_Browse_Result = Serializer.Deserialize(Of OPC_UA_Browse_Result)(New MemoryStream(ReturnValueAsBytes))
                ' A failed result shows the server's error text and adds nothing to the tree.
                If Not BrowseResult.Success Then
                    Xceed.Wpf.Toolkit.MessageBox.Show(BrowseResult.ErrorString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    Exit Sub
                End If
                FolderNames = BrowseResult.FolderNames
                FolderNodeIDs = BrowseResult.FolderNodeIDs
            Else
                ' Legacy argument array, in the slot order of the OPC_UA_Browse fields above.
                Dim BrowseArgs As Object() = {4, ServerTemp, m_UseOPCUASecurity, m_DomainNameSecurityOverride, StartingNodeID, False, m_UseUsername, m_Username, m_Password, False, EndPointTemp}
                Dim SendArgs As Object() = {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, BrowseArgs}
                Dim BrowseReply As Object()
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' The remote path wraps the same command and arguments with the remote host
                    ' name. The local path sends them directly.
                    BrowseReply = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "OPCUABrowse", SendArgs})))
                Else
                    BrowseReply = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "OPCUABrowse", SendArgs})))
                End If
                If BrowseReply Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning OPC UA List", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    Exit Sub
                End If
                ' The reply layout is: element 0 holds "Success" or a failure marker, element 1
                ' holds the error text, element 2 the folder names and element 3 the matching node
                ' ids.
                If BrowseReply(0).ToString <> "Success" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show(BrowseReply(1).ToString, "Error Returning OPC UA Nodes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    Exit Sub
                End If
                FolderNames = CType(BrowseReply(2), String())
                FolderNodeIDs = CType(BrowseReply(3), String())
            End If
        Catch ex As Exception
            ' Any exception from the call, the deserializing or the casts above ends here. The
            ' tree keeps whatever it held before this browse.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning OPC UA Nodes" & vbCrLf & ex.Message, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End Try

        ' Missing arrays add nothing, silently.
        If FolderNames Is Nothing OrElse FolderNodeIDs Is Nothing Then Exit Sub
        ' Names and ids are paired by index, and only as many as both arrays hold are used. For
        ' example, 5 names and 4 ids give 4 folders.
        For x As Integer = 0 To Math.Min(FolderNames.Length, FolderNodeIDs.Length) - 1
            Dim labelTemp As New Label
            ' FindResource searches this window and its ancestors. A missing key throws.
            labelTemp.Style = CType(FindResource("LabelStyleFolder"), Style)
            If FolderNames(x).Contains("_") Then
                labelTemp.Content = "_" & FolderNames(x)
            Else
                labelTemp.Content = FolderNames(x)
            End If
            Dim FolderItem As New TreeViewItem
            FolderItem.Header = labelTemp
            ' The Tag holds the folder's node id: the StartingNodeID of its own browse and the
            ' LastNodeID once it is selected.
            FolderItem.Tag = FolderNodeIDs(x)
            ' Each new item gets its own handler, so sub-folders added later behave like root
            ' folders.
            AddHandler FolderItem.Selected, AddressOf UAFolderSelected
            If RootNode Is Nothing Then
                TreeViewOPCBrowseItems.Items.Add(FolderItem)
            Else
                RootNode.Items.Add(FolderItem)
                ' Expanding makes the newly fetched sub-folders visible at once.
                RootNode.IsExpanded = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selected bubbles up through the ancestors, so only the item that is itself selected acts. Its
    ''' sub-folders are fetched the first time it is selected.
    ''' </summary>
    Private Sub UAFolderSelected(sender As Object, e As RoutedEventArgs)
        Dim FolderItem As TreeViewItem = CType(sender, TreeViewItem)
        ' Only the item that is itself selected acts on the bubbled event; its ancestors receive
        ' it too and skip here.
        If Not FolderItem.IsSelected Then Exit Sub
        LastNodeID = CType(FolderItem.Tag, String)
        ' A folder that already has children is not browsed again. A folder whose browse returned
        ' nothing stays empty and is browsed again each time it is selected.
        If FolderItem.Items.Count < 1 Then
            RefreshBrowseView(FolderItem)
        End If
    End Sub

    Private Sub CheckBoxGetPropertiesDataType_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxGetPropertiesDataType.Click
        ' While "From Server" is checked, the manual value is disabled, since the server supplies it.
        ComboBoxGetPropertiesOPCDataType.IsEnabled = Not CheckBoxGetPropertiesDataType.IsChecked
    End Sub

    ''' <summary>
    ''' Same rule as the data type: checking the box disables the manual description.
    ''' </summary>
    Private Sub CheckBoxGetPropertiesDescription_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxGetPropertiesDescription.Click
        TextBoxGetPropertiesDescription.IsEnabled = Not CheckBoxGetPropertiesDescription.IsChecked
    End Sub

    ''' <summary>
    ''' Nothing is validated here. The caller reads LastNodeID and the panel fields as they stand,
    ''' and LastNodeID may still be empty, meaning the root.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        ' Setting DialogResult closes the window; this requires the dialog to have been opened with
        ' ShowDialog.
        Me.DialogResult = True
    End Sub

End Class
