' Adds a tag or a group through the selected engine service, then rebuilds the property form's
' tree view so that the new node is shown and selected. Both methods follow the same path: they
' stop if there is no service connection, settle pending edits through the apply-changes dialog,
' and build a request in one of three formats chosen by the server version and by whether a remote
' SCADA host is selected. The reply is a string array whose first element "Success" means the add
' worked. On success they set PromptForSaveChanges, redraw with ShowGroupTags, and look up the new
' node in m_TagTreeViewItems by its dotted path. When the version is below 128 no request is sent,
' so the add always reports failure.
Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports QuameFen.dnp3
Imports bcParser
Imports FENREVEL_DriverLibrary.OPCSubSystem

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Controls"
#End Region

#Region "Variables to Be Saved in state"
#End Region

    ''' <summary>
    ''' Returns True only when the service answered "Success", even if the tree refresh below is
    ''' skipped; NameChanged decides whether the refresh starts from the last selected tag or from
    ''' the current tree selection.
    ''' </summary>
    Private Function ServiceAddTag(ReferenceGroup As String, TagName As String, NameChanged As Boolean) As Boolean
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        ' Pending edits must be applied or discarded first; if ApplyChanges leaves the button
        ' enabled, the apply is treated as unfinished and the add is abandoned with False.
        If Me.btnApplyChanges.IsEnabled Then
            Dim dlg As New dlgApplyChanges
            If dlg.ShowDialog = True Then
                Me.ApplyChanges()
                If Me.btnApplyChanges.IsEnabled Then
                    Return False
                End If
            Else
                ' Declining the dialog drops the pending-change flags and disables the button, so
                ' the edits are discarded rather than kept.
                m_NameChanged = False
                m_ApplyChanges = False
                Me.btnApplyChanges.IsEnabled = False
            End If
        End If
        Dim TagAdded As Boolean = False
        ' The trimmed name is what gets sent and what later builds the tree keys, so both stay
        ' matched.
        TagName = TagName.TrimEnd(" ")
        Dim response() As Object = Nothing

        ' Only version 128 and above sends anything; for a lower version such as 100, response
        ' stays Nothing and the user sees "Could not add tag".
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'call seure tag call
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Try
                ' Protobuf path: the Add_Tag_Group message is serialized, wrapped as DataAsBytes
                ' in a FENREVELPacket with command 45, the packet is serialized again, and the
                ' reply bytes are read back as a String array.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim m As New MemoryStream
                    Dim cAddTag As New Add_Tag_Group
                    cAddTag.Version = 1
                    ' Below 311 the user and encrypted password go in the message. From 311 they
                    ' are filled only for a remote host, as an empty user name plus the
                    ' ABFunctions result of both. For example, version 320 on a local host sends
                    ' neither field, and only the network credentials travel with the call.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        cAddTag.UserName = UserAndPassword.User
                        cAddTag.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            cAddTag.UserName = ""
                            cAddTag.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If
                    cAddTag.Name = TagName.TrimEnd(" ")
                    cAddTag.ReferenceGroup = ReferenceGroup
                    ProtoBuf.Serializer.Serialize(Of Add_Tag_Group)(m, cAddTag)
                    Dim requestBytes As Byte() = m.ToArray
                    Dim mFENREVEL As New MemoryStream
                    Dim packet As New FENREVELPacket
                    ' A remote host switches the packet to V2 with Remote_Request and names that
                    ' host; otherwise the packet is V1 for the main plugin.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 45
                    packet.DataAsBytes = requestBytes
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mFENREVEL, packet)
                    Dim arFENREVEL As Byte() = mFENREVEL.ToArray
                    ' The last argument is True exactly when a remote host is selected, matching
                    ' the packet version chosen above.
                    Dim replyBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(arFENREVEL, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    response = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(replyBytes))
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    response = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddTag", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, TagName.TrimEnd(" "), ReferenceGroup}})))
                Else
                    response = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddTag", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, TagName.TrimEnd(" "), ReferenceGroup}})))
                End If
            Catch ex As Exception
                ' Any exception while building, sending or decoding marks the form offline and
                ' leaves response Nothing, so the error box below follows.
                SetAsOffline()
            End Try
        End If

        If response Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Could not add tag", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ' Any first element other than "Success" is a refusal, and the second element is shown
            ' as the reason.
            If response(0) = "Success" Then
                TagAdded = True
            Else
                Xceed.Wpf.Toolkit.MessageBox.Show(response(1), "Error Adding Tag", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        If TagAdded Then
            ' The cached tag list is emptied under its SyncRoot lock so it no longer holds the
            ' list from before the add.
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
            PromptForSaveChanges = True 'Save FENREVEL.omf changes on form closing
            ' Tags in a group are keyed as ReferenceGroup & "." & TagName, for example
            ' "Pumps.Flow"; root-level tags are keyed by the bare name.
            If ReferenceGroup <> "" Then
                Dim GroupToShow As ContentControl = Nothing
                Dim ShowTagsForGroup As Boolean = False
                ' With a remembered tag and no rename, the group comes from that tag's tree item
                ' if it is still registered. Otherwise the current selection is used only when its
                ' type's full name equals m_TagControlType.
                If m_TreeViewLastSelectedTag <> "" And NameChanged = False Then
                    ShowTagsForGroup = True
                    If Me.m_TagTreeViewItems.ContainsKey(m_TreeViewLastSelectedTag) Then
                        GroupToShow = m_TagTreeViewItems(m_TreeViewLastSelectedTag)
                    End If
                Else
                    ShowTagsForGroup = TV.SelectedItem.GetType().FullName = m_TagControlType
                    If ShowTagsForGroup Then
                        GroupToShow = TV.SelectedItem
                    End If
                End If
                Dim TheGroupToShowsParent As TreeViewItem
                ' A found tag item's parent must carry the "Group" or root-name tooltip; if it
                ' does not, or no item was found, the method returns True without refreshing the
                ' tree. When no tag was involved, the selected item itself is the parent.
                If ShowTagsForGroup Then
                    If GroupToShow IsNot Nothing Then
                        TheGroupToShowsParent = GroupToShow.Parent
                        If TheGroupToShowsParent.Header.ToolTip = "Group" OrElse TheGroupToShowsParent.Header.ToolTip = m_RootNameGroup Then
                            'OK
                        Else
                            Return TagAdded
                        End If
                    Else
                        Return TagAdded
                    End If
                Else
                    TheGroupToShowsParent = TV.SelectedItem
                End If
                ' The group's items are rebuilt first, and only then is the new tag's key looked
                ' up, since the node for it exists only after this call.
                ShowGroupTags(ReferenceGroup, TheGroupToShowsParent)
                BringIntoView(m_TagTreeViewItems(ReferenceGroup & "." & TagName))
                m_TreeViewLastSelectedTag = ReferenceGroup & "." & TagName
                m_TagSelected = True
                ' skipSelectChange is raised only while the parent is deselected, so that
                ' selection change is flagged; TagSelected is then called directly.
                skipSelectChange = True
                TheGroupToShowsParent.IsSelected = False
                skipSelectChange = False
                TagSelected()
            Else
                ShowGroupTags("", Nothing)
                BringIntoView(m_TagTreeViewItems(TagName))
                m_TreeViewLastSelectedTag = TagName
                m_TagSelected = True
                ' For a root-level tag the root group is the first item of TV, and it is
                ' deselected the same way.
                Dim RootGroup As TreeViewItem = TV.Items(0)
                skipSelectChange = True
                RootGroup.IsSelected = False
                skipSelectChange = False
                TagSelected()
            End If
        End If
        Return TagAdded
    End Function

    ''' <summary>
    ''' FullPath is the parent group's dotted path as shown in the tree. groupToAddTo is the parent
    ''' node used for the redraw; it is passed ByRef but only read here.
    ''' </summary>
    Private Sub ServiceAddGroup(ByRef groupToAddTo As TreeViewItem, FullPath As String, GroupName As String)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Paths are sent relative to the root, so with root "Root", "Root.Area1" becomes "Area1"
        ' and "Root" becomes "". The match is ordinal, so it is case-sensitive.
        If FullPath.StartsWith(m_RootNameGroup & ".", StringComparison.Ordinal) Then
            FullPath = FullPath.Substring(m_RootNameGroup.Length + 1)
        ElseIf FullPath = m_RootNameGroup Then
            FullPath = ""
        End If
        If Me.btnApplyChanges.IsEnabled Then
            Dim dlg As New dlgApplyChanges
            If dlg.ShowDialog = True Then
                Me.ApplyChanges()
                If Me.btnApplyChanges.IsEnabled Then
                    Return
                End If
            Else
                m_NameChanged = False
                m_ApplyChanges = False
                Me.btnApplyChanges.IsEnabled = False
            End If
        End If
        Dim GroupAdded As Boolean = False
        Dim FullAndGroupPath As String
        GroupName = GroupName.TrimEnd(" ")
        Dim response() As String = Nothing

        ' Same version gate and credential rules as for tags; below 128 no request is sent.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'call secure group call
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim m As New MemoryStream
                    Dim cAdd_Tag_Group As New Add_Tag_Group
                    cAdd_Tag_Group.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        cAdd_Tag_Group.UserName = UserAndPassword.User
                        cAdd_Tag_Group.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            cAdd_Tag_Group.UserName = ""
                            cAdd_Tag_Group.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If
                    cAdd_Tag_Group.Name = GroupName.TrimEnd(" ")
                    cAdd_Tag_Group.ReferenceGroup = FullPath
                    ProtoBuf.Serializer.Serialize(Of Add_Tag_Group)(m, cAdd_Tag_Group)
                    Dim requestBytes As Byte() = m.ToArray
                    Dim mFENREVEL As New MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Same envelope as for tags but with command 72, and the relative FullPath
                    ' goes in ReferenceGroup.
                    packet.CommandNumber = 72
                    packet.DataAsBytes = requestBytes
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mFENREVEL, packet)
                    Dim arFENREVEL As Byte() = mFENREVEL.ToArray
                    Dim replyBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(arFENREVEL, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    response = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(replyBytes))
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    response = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddGroup", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, GroupName.TrimEnd(" "), FullPath}})))
                Else
                    response = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddGroup", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, GroupName.TrimEnd(" "), FullPath}})))
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If

        If response Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Could not add Group", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            If response(0) = "Success" Then
                GroupAdded = True
            Else
                Xceed.Wpf.Toolkit.MessageBox.Show(response(1), "Error Adding Group", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        If GroupAdded Then
            PromptForSaveChanges = True 'Save FENREVEL.omf changes on form closing
            ' An empty FullPath, whether or not a tag was selected, redraws from the root and
            ' selects "Root.Name". A nested path gets the root prefix back, so "Area1" becomes
            ' "Root.Area1", and the group is redrawn under groupToAddTo before "Root.Area1.Name"
            ' is selected.
            If m_TagSelected And FullPath = "" Then
                ShowGroupTags("", Nothing)
                CType(m_TagTreeViewItems(m_RootNameGroup & "." & GroupName), TreeViewItem).IsSelected = True
                BringGroupIntoView(m_TagTreeViewItems(m_RootNameGroup & "." & GroupName))
                GroupSelected()
            Else
                If FullPath <> "" Then
                    FullAndGroupPath = m_RootNameGroup & "." & FullPath
                    ShowGroupTags(FullAndGroupPath, groupToAddTo)
                    CType(m_TagTreeViewItems(FullAndGroupPath & "." & GroupName), TreeViewItem).IsSelected = True
                    BringGroupIntoView(m_TagTreeViewItems(FullAndGroupPath & "." & GroupName))
                    GroupSelected()
                Else
                    ShowGroupTags("", Nothing)
                    CType(m_TagTreeViewItems(m_RootNameGroup & "." & GroupName), TreeViewItem).IsSelected = True
                    BringGroupIntoView(m_TagTreeViewItems(m_RootNameGroup & "." & GroupName))
                    GroupSelected()
                End If
            End If
        Else
            ' Reached whenever GroupAdded is False, including after a server refusal or going
            ' offline, so it appears after the earlier message box.
            Xceed.Wpf.Toolkit.MessageBox.Show("Group Already Exists", "Add Group", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

End Class
