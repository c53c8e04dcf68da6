' Fills the tag browser tree with the group and tag names that a WelreZo service reports, either
' for the whole tree or for one expanded group node. ShowTags first makes sure a service
' connection exists and learns the service version, which it stores in
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. That number then decides whether each later
' request is a protobuf packet sent with SecureFENREVELProtobuf or an older SecureWelreZo call.
' Requests go to the main plugin or, when m_RemoteSCADAHostNameSelected is set, are marked for
' that remote host. Each item created is recorded in m_TagTreeViewItems under its dotted path, and
' failures are gathered into one message shown at the end.
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow


    ''' <summary>
    ''' Passing Nothing for RootNode rebuilds the top level of TreeViewTags; passing a group item
    ''' refills only that item's children, and ReferenceGroup is sent to the service as the group to
    ''' list. The steps run in a fixed order: connection check, version query, remote host list,
    ''' group names, tag names, then building items. Each request therefore uses the version learned
    ''' just before it.
    ''' </summary>
    Private Sub ShowTags(ByVal NetworkNode As String, Optional ByVal ReferenceGroup As String = "", Optional ByRef RootNode As TreeViewItem = Nothing)

        ' With no remote host selected, the base service must be reachable first; if
        ' GetWelreZoService fails for the node, the error dialog is shown and nothing in the
        ' window is changed.
        If Me.m_RemoteSCADAHostNameSelected = "" Then
            If Not GetWelreZoService(NetworkNode) Then
                Dim form As New FormServiceConnectError
                form.ShowDialog()
                Exit Sub
            End If
        End If
        ' Clears the selection fields before the tree is rebuilt; the multiple-add controls are
        ' shown, and the group box cleared, only when m_EnableAddMultipleTags is set.
        CheckBoxDirectOPC.IsChecked = False
        TextBoxTag.Text = ""
        TextBoxOPCItem.Text = ""
        TextBoxAlias.Text = ""
        If m_EnableAddMultipleTags Then
            btnAddMultiple.Visibility = Visibility.Visible
            TextBoxGroup.Visibility = Visibility.Visible
            TextBoxGroup.Text = ""
        End If
        ' These network credentials authenticate each outer SecureFENREVELProtobuf call in this
        ' method, while the per-node credentials fetched later go inside the payloads.
        Dim userName As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        Dim VersionsResult() As Object
        Try
            Dim SkipVersion As Boolean = False
            ' The protobuf request is only tried when the last known version is at least 300 and
            ' the connection has UseProtobuf set. Otherwise, or if that request throws or reports
            ' Version below 1, SkipVersion falls back to the older SecureWelreZo call.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                ' Command 319 carries no payload; a V2 packet with Remote_Request and LDCHost set
                ' is marked for the selected remote host, and a V1 packet goes to the main plugin.
                Try
                    Dim mstream As New IO.MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 319
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstream, packet)
                    Dim databuff As Byte() = mstream.ToArray
                    Dim ResultBuff = m_OPCWCF.SecureFENREVELProtobuf(databuff, userName.User, userName.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim result As Version_Runtime_License
                    result = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New IO.MemoryStream(ResultBuff))
                    If result.Version < 1 Then
                        SkipVersion = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = result.Version
                        Dim _runtime As Boolean = result.Runtime
                        Dim _license As String = result.LicenseString
                    End If
                Catch ex As Exception
                    SkipVersion = True
                End Try
            Else
                SkipVersion = True
            End If
            ' In the fallback, both the remote and the local reply are object arrays whose first
            ' three entries are read as version, runtime flag and license string.
            If SkipVersion Then
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' For a remote host, the ToByte overload that carries the host name is used,
                    ' and only the combined version field is updated.
                    VersionsResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersionInRuntimeAndLicenseString", {1})))
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = VersionsResult(0)
                    Dim _runtime As Boolean = VersionsResult(1)
                    Dim _license As String = VersionsResult(2)
                Else
                    VersionsResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(1, "GetVersionInRuntimeAndLicenseString", {1})))
                    ' m_LastSelectedWelreZoVersion is only updated by a local, non-protobuf
                    ' version query. Every path updates the combined field used for all the
                    ' thresholds below.
                    m_LastSelectedWelreZoVersion = VersionsResult(0)
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                    Dim _runtime As Boolean = VersionsResult(1)
                    Dim _license As String = VersionsResult(2)
                End If
            End If
        Catch ex As Exception
            ' Any failure of the version query marks the window offline and retries the
            ' connection. If the retry succeeds and a remote host was chosen,
            ' SelectRemoteSCADANode is called again; if it fails, the method stops. After a
            ' successful retry the method carries on with the version value stored earlier.
            SetAsOffline()
            If GetWelreZoService(NetworkNode) Then
                If m_RemoteSCADAHostNameSelected <> "" Then
                    SelectRemoteSCADANode()
                End If
            Else
                Exit Sub
            End If
        End Try
        Dim Errors As String = ""
        ' A top-level call clears the tree, the path map and the variables list and, unless only
        ' groups are browsed, adds the "Direct OPC" root item registered under that key.
        If RootNode Is Nothing Then
            TreeViewTags.Items.Clear()
            m_TagTreeViewItems.Clear()
            ListViewVariables.Items.Clear()
            If BrowseGroupsOnly = False Then
                Dim TVITag As New TreeViewItem
                AddHandler TVITag.Expanded, AddressOf DirectOPCSelected
                Dim LabelDirectOpc As New Label
                LabelDirectOpc.Content = "Direct OPC"
                TVITag.Tag = "Direct OPC"
                TVITag.Header = LabelDirectOpc
                TreeViewTags.Items.Add(TVITag)
                m_TagTreeViewItems.Add("Direct OPC", TVITag)
                ' The empty child gives the Direct OPC item an expander, so the user can expand it
                ' and raise DirectOPCSelected.
                Dim TVIChildTag As New TreeViewItem
                TVITag.Items.Add(TVIChildTag)

            End If
        Else
            ' Refilling a group removes its placeholder child and any earlier children before the
            ' new ones are added.
            RootNode.Items.Clear()
        End If
        ' An empty node name leaves the tree cleared and makes no further queries.
        If NetworkNode = "" Then Exit Sub
        ' The list of remote hosting nodes is requested only at version 140 or above and only
        ' while no remote host is selected, so choosing a remote host leaves the existing list in
        ' place.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 And m_RemoteSCADAHostNameSelected = "" Then
            ComboBoxRemoteSCADANodes.Items.Clear()
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim mstream As New IO.MemoryStream
                    Dim data As New Ver_User_Pass
                    data.Version = 1
                    ' Below version 311 the user name and encrypted password travel inside the
                    ' payload; from 311 on they are left unset for this command.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        data.UserName = userName.User
                        data.EncryptedPassword = userName.PasswordEncrypted
                    End If
                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(mstream, data)
                    Dim databuff As Byte() = mstream.ToArray
                    Dim mstream1 As New IO.MemoryStream
                    Dim packet As New FENREVELPacket
                    packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    packet.CommandNumber = 27
                    packet.DataAsBytes = databuff
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstream1, packet)
                    Dim databuff1 As Byte() = mstream1.ToArray
                    ' Command 27 is sent to the main plugin with the remote flag False, matching
                    ' the condition above that no remote host is selected.
                    Dim ResultBuff = m_OPCWCF.SecureFENREVELProtobuf(databuff1, userName.User, userName.PasswordEncrypted, False)
                    Dim result As Connected_Nodes
                    result = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(New IO.MemoryStream(ResultBuff))
                    ' The protobuf reply is reshaped into the same two-entry {result, nodes} array
                    ' that the older call returns, so the code below handles both. A null Nodes
                    ' list becomes a zero-length array, which makes the later length check skip
                    ' the combo box.
                    VersionsResult = New Object(1) {}
                    VersionsResult(0) = result.Result
                    If result.Nodes Is Nothing Then
                        Dim EmptyArray(-1) As String
                        VersionsResult(1) = EmptyArray
                    Else
                        VersionsResult(1) = result.Nodes
                    End If
                Else
                    VersionsResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(1, "SecureGetWelreZoObject", {1, userName.User, userName.PasswordEncrypted, "RemoteSCADAHostingNodesConnected"})))
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
            ' Only a "Success" result with at least one node shows the combo box, label and select
            ' button, with the first node preselected; for example, {"Success", {"HostA","HostB"}}
            ' adds two entries and selects HostA.
            If Not VersionsResult Is Nothing Then
                If VersionsResult(0).ToString = "Success" Then
                    Dim StringList As String() = VersionsResult(1)
                    If StringList.GetLength(0) > 0 Then
                        For Each st As String In StringList
                            ComboBoxRemoteSCADANodes.Items.Add(st)
                        Next
                        ComboBoxRemoteSCADANodes.Visibility = Visibility.Visible
                        lblLDC.Visibility = Visibility.Visible
                        ButtonSelectRemoteSCADANode.Visibility = Visibility.Visible
                        ComboBoxRemoteSCADANodes.SelectedIndex = 0
                    End If
                End If
            End If
        End If
        Dim GroupNamesResult() As String
        Dim TagNamesResult() As String
        Dim GroupNames() As String = {}
        Dim TagNames() As String = {}
        ' Below version 128 no group query is made, so GroupNamesResult stays Nothing and the
        ' "Cannot obtain Group Names" line is reported.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            ' userNameWelreZo holds the credentials looked up for this node and remote host,
            ' separate from the network credentials used for the transport call.
            Dim userNameWelreZo As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim mstream As New IO.MemoryStream
                    Dim data As New Get_Group_Names
                    data.Version = 1
                    ' From version 311 a local request puts no credentials in the payload, while a
                    ' remote request sends an empty user name and puts the ComputeABAsString value
                    ' of the pair in the password field.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        data.UserName = userNameWelreZo.User
                        data.EncryptedPassword = userNameWelreZo.PasswordEncrypted
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        data.UserName = ""
                        data.EncryptedPassword = ComputeABAsString(userNameWelreZo.User, userNameWelreZo.PasswordEncrypted)
                    End If
                    data.ReferenceGroup = ReferenceGroup
                    ProtoBuf.Serializer.Serialize(Of Get_Group_Names)(mstream, data)
                    Dim databuff As Byte() = mstream.ToArray
                    Dim mstream1 As New IO.MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 76 returns the group names as a protobuf string array with the same
                    ' status-first layout as the older reply.
                    packet.CommandNumber = 76
                    packet.DataAsBytes = databuff
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstream1, packet)
                    Dim databuff1 As Byte() = mstream1.ToArray
                    Dim ResultBuff = m_OPCWCF.SecureFENREVELProtobuf(databuff1, userName.User, userName.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim result As String()
                    result = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(ResultBuff))
                    GroupNamesResult = result
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        GroupNamesResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetGroupNames",
                                                                  {1, userNameWelreZo.User, userNameWelreZo.PasswordEncrypted, ReferenceGroup})))
                    Else
                        GroupNamesResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(1, "SecureGetGroupNames", {1, userNameWelreZo.User, userNameWelreZo.PasswordEncrypted, ReferenceGroup})))
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If
        Dim Count As Integer
        ' The reply's first entry is a status; on "Success" the remaining entries are names, and
        ' otherwise entry 1 is the message. Example: {"Success","Area1","Area2"} has length 3, so
        ' ReDim GroupNames(1) makes two slots and the loop copies entries 1 and 2 into slots 0 and
        ' 1. A bare {"Success"} gives ReDim(-1), an empty array.
        If GroupNamesResult Is Nothing Then
            Errors &= "Cannot obtain Group Names" & vbCrLf
        Else
            If GroupNamesResult(0) = "Success" Then
                ReDim GroupNames(GroupNamesResult.GetLength(0) - 2)
                For Count = 1 To GroupNamesResult.GetLength(0) - 1
                    GroupNames(Count - 1) = GroupNamesResult(Count)
                Next
            Else
                Errors &= GroupNamesResult(1) & vbCrLf
            End If
        End If
        ' Tag names are skipped entirely when BrowseGroupsOnly is set, which leaves TagNames
        ' empty.
        If BrowseGroupsOnly = False Then
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userNameWelreZo As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim mstream As New IO.MemoryStream
                        Dim data As New Get_Tag_Names
                        data.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            data.UserName = userNameWelreZo.User
                            data.EncryptedPassword = userNameWelreZo.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            data.UserName = ""
                            data.EncryptedPassword = ComputeABAsString(userNameWelreZo.User, userNameWelreZo.PasswordEncrypted)
                        End If
                        data.ReferenceGroup = ReferenceGroup
                        ProtoBuf.Serializer.Serialize(Of Get_Tag_Names)(mstream, data)
                        Dim databuff As Byte() = mstream.ToArray
                        Dim mstream1 As New IO.MemoryStream
                        Dim packet As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 48 asks for tag names; unlike the group reply, from version 311
                        ' its reply must be unpacked before it can be deserialized.
                        packet.CommandNumber = 48
                        packet.DataAsBytes = databuff
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstream1, packet)
                        Dim databuff1 As Byte() = mstream1.ToArray
                        Dim ResultBuff = m_OPCWCF.SecureFENREVELProtobuf(databuff1, userName.User, userName.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim Error1 As Boolean = False
                        ' ConfigUnPack receives the ComputeABAsString value as its first argument.
                        ' As the base identifier it receives that same value for a remote host, or
                        ' m_OPCWCF.BaseInstanceID locally. If unpacking throws, an {"Error",
                        ' message} pair is built, so the failure branch below adds that message to
                        ' Errors.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            Dim BaseGuid As String = ""
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                BaseGuid = ComputeABAsString(userNameWelreZo.User, userNameWelreZo.PasswordEncrypted)
                            Else
                                BaseGuid = m_OPCWCF.BaseInstanceID
                            End If
                            Try
                                ResultBuff = ConfigUnPack(ComputeABAsString(userNameWelreZo.User, userNameWelreZo.PasswordEncrypted), BaseGuid, ResultBuff)
                            Catch ex As Exception
                                TagNamesResult = {"Error", "Invalid security access."}
                                Error1 = True
                            End Try
                        End If
                        If Error1 = False Then
                            Dim result As String()
                            result = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(ResultBuff))
                            TagNamesResult = result
                        End If
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            TagNamesResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetTagNames",
                                                                      {1, userNameWelreZo.User, userNameWelreZo.PasswordEncrypted, ReferenceGroup})))
                        Else
                            TagNamesResult = FromByte(m_OPCWCF.SecureWelreZo(ToByte(1, "SecureGetTagNames",
                                                                       {1, userNameWelreZo.User, userNameWelreZo.PasswordEncrypted, ReferenceGroup})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' Same status-first layout as the group reply; on failure, entry 1 holds the text
            ' appended to Errors.
            If TagNamesResult Is Nothing Then
                Errors &= "Cannot obtain Tag Names" & vbCrLf
            Else
                If TagNamesResult(0) = "Success" Then
                    ReDim TagNames(TagNamesResult.GetLength(0) - 2)
                    For Count = 1 To TagNamesResult.GetLength(0) - 1
                        TagNames(Count - 1) = TagNamesResult(Count)
                    Next
                Else
                    Errors &= TagNamesResult(1) & vbCrLf
                End If
            End If
            ' Each tag becomes a ContentControl styled by the TVTagNotSelected resource, 26 high,
            ' with a white or black foreground to match m_DarkTheme; IsTabStop is off so keyboard
            ' tabbing skips these items.
            If TagNames.GetLength(0) > 0 Then

                Dim TVITags(TagNames.GetLength(0) - 1) As TreeViewItem
                For Each Tag As String In TagNames
                    Dim ContentTag As New ContentControl
                    ContentTag.Style = FindResource("TVTagNotSelected")
                    If m_DarkTheme = True Then
                        ContentTag.Foreground = New SolidColorBrush(Media.Colors.White)
                    Else
                        ContentTag.Foreground = New SolidColorBrush(Media.Colors.Black)
                    End If
                    ContentTag.Height = 26
                    ContentTag.Content = Tag
                    ContentTag.IsTabStop = False
                    ' Map keys are the bare name at the top level and "Parent.Child" paths below
                    ' it. A tag replaces an existing entry with the same key; a group keeps an
                    ' existing tag entry.
                    If RootNode Is Nothing Then
                        ContentTag.Tag = Tag
                        If Not m_TagTreeViewItems.ContainsKey(Tag) Then
                            m_TagTreeViewItems.Add(Tag, ContentTag)
                        Else
                            m_TagTreeViewItems.Item(Tag) = ContentTag
                        End If
                        TreeViewTags.Items.Add(ContentTag)
                    Else
                        Dim newTag As String
                        ' Example: under a node tagged "Area1", the tag "Temp" is stored as
                        ' "Area1.Temp". Deeper levels extend the path the same way because each
                        ' group's Tag holds its full path.
                        newTag = RootNode.Tag & "." & Tag
                        ContentTag.Tag = newTag
                        If Not m_TagTreeViewItems.ContainsKey(newTag) Then
                            m_TagTreeViewItems.Add(newTag, ContentTag)
                        Else
                            m_TagTreeViewItems.Item(newTag) = ContentTag
                        End If
                        RootNode.Items.Add(ContentTag)
                    End If


                Next
            End If
        End If
        ' Groups are added after the tags, so at each level the tags are listed first. Each group
        ' gets a placeholder child and a GroupExpanded handler so it shows an expander, and its
        ' Tag ends up holding its path.
        For Each GroupName As String In GroupNames
            Dim TextBlockGroup As New TextBlock
            TextBlockGroup.Text = GroupName
            Dim TVIGroup As New TreeViewItem
            TVIGroup.Margin = New Thickness(0, 0, 0, 0)
            TVIGroup.Header = TextBlockGroup
            TVIGroup.Tag = Tag
            ' The tooltip is a collapsed 0.1-by-0.1 ContentPresenter whose content is "Group", and
            ' its opening is handled by ToolTipOpenning.
            Dim cp As New ContentPresenter
            cp.Content = "Group"
            cp.Visibility = Visibility.Collapsed
            cp.Width = 0.1
            cp.Height = 0.1
            TVIGroup.ToolTip = cp
            AddHandler TVIGroup.ToolTipOpening, AddressOf ToolTipOpenning
            If RootNode Is Nothing Then
                TVIGroup.Tag = GroupName
                AddHandler TVIGroup.Expanded, AddressOf GroupExpanded
                Dim TVIChild As New TreeViewItem
                Dim LabelChild As New Label
                TVIChild.Header = LabelChild
                TVIGroup.Items.Add(TVIChild)
                ' At the top level, an existing entry with the same key is kept whatever its type,
                ' unlike the nested case below.
                If Not m_TagTreeViewItems.ContainsKey(GroupName) Then
                    m_TagTreeViewItems.Add(GroupName, TVIGroup)
                End If
                TreeViewTags.Items.Add(TVIGroup)
            Else
                TVIGroup.Tag = RootNode.Tag & "." & GroupName
                AddHandler TVIGroup.Expanded, AddressOf GroupExpanded
                Dim TVIChild As New TreeViewItem
                Dim LabelChild As New Label
                TVIChild.Header = LabelChild
                TVIGroup.Items.Add(TVIChild)
                If Not m_TagTreeViewItems.ContainsKey(RootNode.Tag & "." & GroupName) Then
                    m_TagTreeViewItems.Add((RootNode.Tag & "." & GroupName), TVIGroup)
                ElseIf TypeOf m_TagTreeViewItems.Item(RootNode.Tag & "." & GroupName) Is TreeViewItem Then
                    m_TagTreeViewItems.Item(RootNode.Tag & "." & GroupName) = TVIGroup
                End If
                RootNode.Items.Add(TVIGroup)
            End If
        Next
        ' After a group refill with a reference group, the node is expanded so its new children
        ' are visible.
        If ReferenceGroup <> "" Then
            If RootNode IsNot Nothing Then
                RootNode.IsExpanded = True
            End If
        End If
        ' The collected lines, one per name list that could not be obtained or reported failure,
        ' are shown together in a single error box after the tree is built.
        If Errors <> "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(Errors, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub


End Class
