' Fills the tag browser tree one level at a time: expanding a group node asks the connected server
' for that group's subgroups and tags and adds them as the node's children. ShowGroupTags first
' re-checks the service and refreshes the server version. It uses a protobuf command when the
' stored version is at least 300 and protobuf is enabled, and a generic byte-converted call
' otherwise; the version then decides how group and tag names are requested. Each group node gets
' a placeholder child and the GroupExpanded handler, so opening it triggers the next load.
' m_TagTreeViewItems maps full dotted names to the created controls, and in group-only browsing
' GroupExpanded also builds the tag path text.
Imports System.IO
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports ProtoBuf

Partial Public Class TagBrowser
    Inherits MetroWindow

    ''' <summary>
    ''' Runs for every group node created by ShowGroupTags. Expanded is a routed event that bubbles
    ''' through ancestor TreeViewItems carrying the same handler, so marking it handled first stops
    ''' parent groups from reloading when a nested group opens.
    ''' </summary>
    Private Sub GroupExpanded(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim Parentnode As TreeViewItem
        Parentnode = sender
        ' The node's Tag holds its full dotted group path, used as the reference group. The node
        ' itself is passed as root, so its children, including the placeholder, are cleared and
        ' refilled.
        ShowGroupTags(m_NetworkNode, Parentnode.Tag, Parentnode)
        If m_EnableAddMultipleTags Then
            ' When adding several tags, the expanded group's path is copied into the group box,
            ' except for the node tagged "Direct OPC".
            If sender.tag <> "Direct OPC" Then
                TextBoxGroup.Text = sender.Tag
            End If
        End If
        ' In group-only browsing the expanded group becomes the tag text, prefixed according to
        ' how the browsed node and remote host relate to the engine's own. Example: node "plant1",
        ' remote host "R1", group "Area.Line", engine on plant1 with a different non-empty remote
        ' host gives \\plant1\RemoteSCADAHosting.R1.Area.Line.
        If BrowseGroupsOnly Then
            If FENREVELEngineNetworkNode = m_NetworkNode Then
                If m_RemoteSCADAHostNameSelected <> "" Then
                    If FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                        TextBoxTag.Text = sender.Tag
                    Else
                        If FENREVELEngineRemoteSCADAHost = "" Then
                            ' With the engine on this node and no engine remote host, the path
                            ' omits the node prefix, e.g. RemoteSCADAHosting.R1.Area.Line.
                            TextBoxTag.Text = "RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." + sender.Tag
                        Else
                            TextBoxTag.Text = "\\" + m_NetworkNode & "\RemoteSCADAHosting." + m_RemoteSCADAHostNameSelected + "." + sender.Tag
                        End If
                    End If
                Else
                    ' No remote host is selected here, so this matches only when the engine has no
                    ' remote host either; then the group path is used alone.
                    If FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                        TextBoxTag.Text = sender.Tag
                    Else
                        ' A localhost node cannot be given a \\node\ prefix, so an error text is
                        ' shown instead of a path.
                        If m_NetworkNode = "localhost" Then
                            TextBoxTag.Text = "Invalid Network Path"
                        Else
                            TextBoxTag.Text = "\\" + m_NetworkNode & "\" + sender.Tag
                        End If
                    End If
                End If
            Else
                ' The engine is on another node, so the node prefix is always added, with the
                ' remote-host segment when one is selected.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    TextBoxTag.Text = "\\" + m_NetworkNode & "\RemoteSCADAHosting." + m_RemoteSCADAHostNameSelected + "." + sender.Tag
                Else
                    TextBoxTag.Text = "\\" + m_NetworkNode & "\" + sender.Tag
                End If
            End If
            ' Climbs to the top-level item. A top-level TreeViewItem's Parent is the TreeView, so
            ' the cast throws and the loop exits with item at the root group. Its Tag then sets
            ' the Direct OPC checkbox; any other failure leaves the checkbox as it was.
            Try
                Dim item As TreeViewItem = CType(sender, TreeViewItem)
                While item.Parent IsNot Nothing
                    Try
                        item = CType(item.Parent, TreeViewItem)
                    Catch
                        Exit While
                    End Try
                End While
                If item.Tag = "Direct OPC" Then
                    CheckBoxDirectOPC.IsChecked = True
                Else
                    CheckBoxDirectOPC.IsChecked = False
                End If
            Catch ex As Exception
            End Try
            ' Runs after both the tag text and the checkbox are set, so the final tag is built
            ' from their new values.
            UpdateFinalTag()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads one level of the tree. Without RootNode, the whole tree and the variable list are
    ''' cleared, and groups and tags are added at top level under their bare names. With RootNode,
    ''' only its children are replaced, and names are prefixed with RootNode.Tag and a dot.
    ''' </summary>
    Private Sub ShowGroupTags(NetworkNode As String, Optional ReferenceGroup As String = "", Optional ByRef RootNode As TreeViewItem = Nothing)
        Dim i As Integer
        Dim n As Integer
        ' If the service cannot be reached, the connection error dialog is shown and the tree is
        ' left untouched.
        If GetWelreZoService(NetworkNode) = False Then
            Dim win As FormServiceConnectError = New FormServiceConnectError()
            win.ShowDialog()
            Exit Sub
        End If
        ' Transport credentials depend only on the network node; the request credentials fetched
        ' later also depend on the remote host.
        Dim ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        Try
            Dim DoError As Boolean = False
            ' Refreshes the server version with command 319, whose reply also carries a runtime
            ' flag and license string that are not used further. A version below 1, any exception,
            ' or a version below 300 without protobuf all fall back to the generic call.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                Try
                    Dim com As System.IO.MemoryStream = New System.IO.MemoryStream
                    Dim c As FENREVELPacket = New FENREVELPacket
                    ' Packet addressing used by every wrapped command here: through a remote host
                    ' it is V2 with a remote request naming the host, otherwise V1 to the main
                    ' plugin.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        c.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        c.LDCMode = LDC_Handling_Modes.Remote_Request
                        c.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        c.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    c.CommandNumber = 319
                    Serializer.Serialize(Of FENREVELPacket)(com, c)
                    Dim dataAsBytes1b = com.ToArray()
                    ' The last argument tells the transport whether the request goes through a
                    ' remote host.
                    Dim returnDataInBytes1 = m_OPCWCF.SecureFENREVELProtobuf(dataAsBytes1b, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ReturnedData As Version_Runtime_License = Serializer.Deserialize(Of Version_Runtime_License)(New MemoryStream(returnDataInBytes1))
                    If ReturnedData.Version < 1 Then
                        DoError = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = ReturnedData.Version
                        Dim Runtime = ReturnedData.Runtime
                        Dim LicenseString = ReturnedData.LicenseString
                    End If
                Catch ex As Exception
                    DoError = True
                End Try
            Else
                DoError = True
            End If
            ' Through a remote host only the base-or-remote version is updated, so
            ' m_LastSelectedWelreZoVersion keeps its earlier value.
            If DoError Then
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' The generic call takes an object array. A remote host gets {2, 1, host, "",
                    ' method, args} and the local base gets {1, method, args}. The reply's first
                    ' element is the version.
                    Dim parms1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersionInRuntimeAndLicenseString", New Object() {1}})))
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = parms1(0)
                    Dim Runtime As Boolean = parms1(1)
                    Dim LicenseString As String = parms1(2)
                Else
                    Dim parms1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetVersionInRuntimeAndLicenseString", New Object() {1}})))
                    m_LastSelectedWelreZoVersion = parms1(0)
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                    Dim Runtime As Boolean = parms1(1)
                    Dim LicenseString As String = parms1(2)
                End If
            End If
        Catch
            ' If the fallback also fails, the browser is marked offline and the service is looked
            ' up again. On success the remote host is reselected and loading continues; otherwise
            ' the method exits with the tree unchanged.
            SetAsOffline()
            If GetWelreZoService(NetworkNode) Then
                If m_RemoteSCADAHostNameSelected <> "" Then
                    SelectRemoteSCADANode()
                End If
            Else
                Exit Sub
            End If
        End Try
        Dim sError As String = ""
        ' Clearing happens only after the version check, so an early exit keeps the old contents.
        If RootNode Is Nothing Then
            TreeViewTags.Items.Clear()
            ListViewVariables.Items.Clear()
        Else
            RootNode.Items.Clear()
        End If
        ' An empty network node skips all listing, leaving the cleared tree empty.
        If NetworkNode <> "" Then
            Dim Groups() As String = {}
            Dim Tags() As String = {}
            Dim ReturnGroupsInString() As String
            Dim ReturnTagsInString() As String
            ' Below version 128 no request is made, ReturnGroupsInString stays Nothing, and
            ' "Cannot obtain Group Names" is reported.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim UserAndPW1 = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                        Dim com1 As System.IO.MemoryStream = New System.IO.MemoryStream
                        Dim c As Get_Group_Names = New Get_Group_Names
                        c.Version = 1
                        ' Request credentials: below 311, the user and encrypted password go in
                        ' their own fields. From 311 through a remote host, the user name is blank
                        ' and the password field holds a value computed from both. From 311 on the
                        ' local base, neither field is set.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            c.UserName = UserAndPW1.User
                            c.EncryptedPassword = UserAndPW1.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                c.UserName = ""
                                c.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPW1.User, UserAndPW1.PasswordEncrypted)
                            End If
                        End If
                        c.ReferenceGroup = ReferenceGroup
                        Serializer.Serialize(Of Get_Group_Names)(com1, c)
                        Dim dataAsBytes As Byte() = com1.ToArray()
                        Dim com As System.IO.MemoryStream = New System.IO.MemoryStream
                        Dim WrappedCommand = New FENREVELPacket()
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            WrappedCommand.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            WrappedCommand.LDCMode = LDC_Handling_Modes.Remote_Request
                            WrappedCommand.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            WrappedCommand.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 76 lists group names; the inner request travels in DataAsBytes,
                        ' and the reply deserializes straight into a string array.
                        WrappedCommand.CommandNumber = 76
                        WrappedCommand.DataAsBytes = dataAsBytes
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(com, WrappedCommand)
                        Dim dataAsBytes1 = com.ToArray()
                        Dim returnDataInBytes = m_OPCWCF.SecureFENREVELProtobuf(dataAsBytes1, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ReturnGroupsInString = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(returnDataInBytes))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ReturnGroupsInString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetGroupNames", New Object() {1, UserAndPW1.User, UserAndPW1.PasswordEncrypted, ReferenceGroup}})))
                        Else
                            ReturnGroupsInString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetGroupNames", New Object() {1, UserAndPW1.User, UserAndPW1.PasswordEncrypted, ReferenceGroup}})))
                        End If
                    End If
                Catch ex As Exception
                    ' A failed request leaves ReturnGroupsInString as Nothing, so the
                    ' missing-names error follows.
                    SetAsOffline()
                End Try
            End If
            If ReturnGroupsInString Is Nothing Then
                sError = sError & "Cannot obtain Group Names" & vbNewLine
            Else
                ' Reply format: element 0 is "Success" followed by the names; otherwise element 1
                ' holds the error text. Example: {"Success","A","B"} has length 3, so Groups gets
                ' upper bound 1 and holds A and B. A bare {"Success"} gives an upper bound of -1,
                ' an empty array.
                If ReturnGroupsInString(0) = "Success" Then
                    ReDim Groups(ReturnGroupsInString.GetLength(0) - 2)
                    For i = 1 To ReturnGroupsInString.GetLength(0) - 1
                        Groups(i - 1) = ReturnGroupsInString(i)
                    Next
                Else
                    sError = sError & ReturnGroupsInString(1) & vbNewLine
                End If
            End If
            ' Group-only browsing skips tags entirely, so only groups appear.
            If Not BrowseGroupsOnly Then
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim UserAndPW1 = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                            Dim DoError As Boolean = False
                            Dim com1 As System.IO.MemoryStream = New System.IO.MemoryStream
                            Dim c As Get_Tag_Names = New Get_Tag_Names
                            c.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                c.UserName = UserAndPW1.User
                                c.EncryptedPassword = UserAndPW1.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    c.UserName = ""
                                    c.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPW1.User, UserAndPW1.PasswordEncrypted)
                                End If
                            End If
                            c.ReferenceGroup = ReferenceGroup
                            Serializer.Serialize(Of Get_Tag_Names)(com1, c)
                            Dim dataAsBytes As Byte() = com1.ToArray()
                            Dim com As System.IO.MemoryStream = New System.IO.MemoryStream
                            Dim WrappedCommand = New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                WrappedCommand.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                WrappedCommand.LDCMode = LDC_Handling_Modes.Remote_Request
                                WrappedCommand.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                WrappedCommand.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 48 lists tag names, with the same wrapping and credential
                            ' rules as the group request.
                            WrappedCommand.CommandNumber = 48
                            WrappedCommand.DataAsBytes = dataAsBytes
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(com, WrappedCommand)
                            Dim dataAsBytes1 = com.ToArray()
                            Dim returnDataInBytes = m_OPCWCF.SecureFENREVELProtobuf(dataAsBytes1, ClassUserAndPassword.User, ClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' From version 311 the tag reply is packed and is unpacked with the
                            ' computed credential value plus a second key. That key is the same
                            ' computed value through a remote host, or the base instance ID
                            ' locally. An unpack failure becomes an "Invalid security access."
                            ' error reply instead of an exception.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim sPW As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    sPW = ABFunctions.ComputeABAsString(UserAndPW1.User, UserAndPW1.PasswordEncrypted)
                                Else
                                    sPW = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    returnDataInBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPW1.User, UserAndPW1.PasswordEncrypted), sPW, returnDataInBytes)
                                Catch ex As Exception
                                    ReturnTagsInString = {"Error", "Invalid security access."}
                                    DoError = True
                                End Try
                            End If
                            If DoError = False Then
                                ' Deserializing is skipped after an unpack failure, so the error
                                ' reply set in the catch is what gets reported.
                                ReturnTagsInString = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(returnDataInBytes))
                            End If


                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ReturnTagsInString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetTagNames", New Object() {1, UserAndPW1.User, UserAndPW1.PasswordEncrypted, ReferenceGroup}})))
                            Else
                                ReturnTagsInString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetTagNames", New Object() {1, UserAndPW1.User, UserAndPW1.PasswordEncrypted, ReferenceGroup}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If
                ' Tag replies follow the same "Success" layout and sizing as group replies.
                If ReturnTagsInString Is Nothing Then
                    sError = sError & "Cannot obtain Tag Names" & vbNewLine
                Else
                    If ReturnTagsInString(0) = "Success" Then
                        ReDim Tags(ReturnTagsInString.GetLength(0) - 2)
                        For i = 1 To ReturnTagsInString.GetLength(0) - 1
                            Tags(i - 1) = ReturnTagsInString(i)
                        Next
                    Else
                        sError = sError & ReturnTagsInString(1) & vbNewLine
                    End If
                End If
                ' Each tag becomes a leaf control, styled from a resource and coloured for the
                ' dark or light theme, with its full name as Tag. Existing map entries are
                ' overwritten, so after a reload the map points at the newest control.
                If Tags.GetLength(0) > 0 Then
                    Dim Tag As String
                    Dim TagArray(Tags.GetLength(0) - 1) As TreeViewItem
                    For Each Tag In Tags
                        Dim ContentControl As New ContentControl
                        ContentControl.Style = FindResource("TVTagNotSelected")
                        If ModuleNetworkConnect.m_DarkTheme Then
                            ContentControl.Foreground = New SolidColorBrush(Colors.White)
                        Else
                            ContentControl.Foreground = New SolidColorBrush(Colors.Black)
                        End If
                        ContentControl.Height = 26
                        ContentControl.Content = Tag
                        ContentControl.IsTabStop = False
                        If RootNode Is Nothing Then
                            ContentControl.Tag = Tag
                            If Not m_TagTreeViewItems.ContainsKey(Tag) Then
                                m_TagTreeViewItems.Add(Tag, ContentControl)
                            Else
                                m_TagTreeViewItems(Tag) = ContentControl
                            End If
                            TreeViewTags.Items.Add(ContentControl)
                        Else
                            Dim NewTagName As String = RootNode.Tag & "." & Tag
                            ContentControl.Tag = NewTagName
                            If Not m_TagTreeViewItems.ContainsKey(NewTagName) Then
                                m_TagTreeViewItems.Add(NewTagName, ContentControl)
                            Else
                                m_TagTreeViewItems(NewTagName) = ContentControl
                            End If
                            RootNode.Items.Add(ContentControl)
                        End If
                    Next
                End If
            End If
            ' Each group becomes an expandable node whose Tag is its full dotted path, which
            ' GroupExpanded passes back here as the reference group.
            For Each Group In Groups
                Dim TextBlock As New TextBlock
                TextBlock.Text = Group
                Dim Node As New TreeViewItem
                Node.Margin = New Thickness(0, 0, 0, 0)
                Node.Header = TextBlock
                Node.Tag = Me.Tag
                Dim ContentPresenter As New ContentPresenter
                ContentPresenter.Content = "Group"
                ContentPresenter.Visibility = Visibility.Collapsed
                ContentPresenter.Width = 0.1
                ContentPresenter.Height = 0.1
                If RootNode Is Nothing Then
                    Node.Tag = Group
                    AddHandler Node.Expanded, AddressOf GroupExpanded
                    ' An empty placeholder child gives the node an expander arrow before its
                    ' contents are loaded; expansion clears it.
                    Dim NodeFalseParent = New TreeViewItem
                    Dim L = New Label
                    NodeFalseParent.Header = L
                    Node.Items.Add(NodeFalseParent)
                    ' Top-level group entries are added only when absent, so an older object keeps
                    ' the mapping.
                    If Not m_TagTreeViewItems.ContainsKey(Group) Then
                        m_TagTreeViewItems.Add(Group, Node)
                    End If
                    TreeViewTags.Items.Add(Node)
                Else
                    Node.Tag = RootNode.Tag & "." & Group
                    AddHandler Node.Expanded, AddressOf GroupExpanded
                    Dim NodeFalseParent = New TreeViewItem
                    Dim L = New Label
                    NodeFalseParent.Header = L
                    Node.Items.Add(NodeFalseParent)
                    If Not m_TagTreeViewItems.ContainsKey(RootNode.Tag & "." & Group) Then
                        m_TagTreeViewItems.Add(RootNode.Tag & "." & Group, Node)
                    ElseIf TypeOf m_TagTreeViewItems(RootNode.Tag & "." & Group) Is TreeViewItem Then
                        m_TagTreeViewItems(RootNode.Tag & "." & Group) = Node
                    End If
                    RootNode.Items.Add(Node)
                End If
            Next
            ' A top-level load turns on recycling virtualization and places the tree in grid row 1
            ' spanning five columns. A nested load keeps RootNode expanded instead.
            If ReferenceGroup = "" Then
                TreeViewTags.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
                TreeViewTags.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)
                TreeViewTags.SetValue(Grid.RowProperty, 1)
                TreeViewTags.SetValue(Grid.ColumnSpanProperty, 5)
            Else
                RootNode.IsExpanded = True
            End If
            ' Errors from both requests are collected and shown together in one message box.
            If sError <> "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show(sError, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

End Class
