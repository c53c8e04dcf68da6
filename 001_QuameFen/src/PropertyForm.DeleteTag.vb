' Removes a tag or a group from the selected service's configuration after a Yes/No confirmation,
' then mirrors the removal in the local TreeViewItem hierarchy. DeleteTag decides whether a tag or
' a group is targeted and splits the dotted name into a short name and a parent group. It then
' sends the removal through m_OPCWCF, either as a protobuf packet or as a legacy object-array
' call, chosen by the recorded version. A "Success" reply clears the shared m_AllTagsFromService
' cache, removes the item and its keys from m_TagTreeViewItems, moves the selection to a
' neighbouring item and sets PromptForSaveChanges. An exception during the call marks the
' connection offline through SetAsOffline and leads to an error message.
Imports System.Messaging
Imports BeldaTo
Imports FENREVELDriverLibrary
Imports FENREVELDriverLibrary.clsCertificateManagerSQL
Imports System.Management
Imports FENREVELDriverLibrary.clsEncryptDecrypt
Imports System.Security.Cryptography
Imports System.Configuration
Imports FENREVELDriverLibrary.Credentials
Imports System.IO
Imports ProtoBuf
Imports FENREVELDriverLibrary.SocketIOHub
Imports SocketIOClient
Imports SocketIOClient.Arguments
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Web.Services.Protocols
Imports System.ServiceModel
Imports MahApps.Metro.Controls.Dialogs
Imports Xceed.Wpf.Toolkit

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


#Region "Right Click Menu"


    ''' <summary>
    ''' Returns early without contacting the service when there is no m_OPCWCF connection, when
    ''' nothing is selected, or when a group selection resolves to the root. Every remote call is
    ''' gated on m_LastSelectedWelreZoVersionBaseOrRemoteSCADA being at least 128. Below that,
    ''' nothing is sent and the delete always reports failure.
    ''' </summary>
    Private Sub DeleteTag()

        ' A missing connection stops the method here, before any selection logic, because every
        ' later branch sends its request through m_OPCWCF.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim sCaption As String
        Dim sMessage As String
        Dim bDeleteTag As Boolean
        ' A non-empty m_TreeViewLastSelectedTag means a tag is the target, whatever
        ' TV.SelectedItem holds. Only when it is empty does the selection in TV decide.
        If Me.m_TreeViewLastSelectedTag <> "" Then
            bDeleteTag = True
        Else
            If Me.TV.SelectedItem Is Nothing Then
                MessageBox.Show("Must Select Tag or Group to Delete", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' The selected item counts as a tag only when the full name of its runtime type
                ' equals m_TagControlType. Anything else is treated as a group, with bDeleteTag
                ' left False.
                If Me.TV.SelectedItem.GetType.FullName = Me.m_TagControlType Then
                    bDeleteTag = True
                End If
            End If
        End If
        ' This is reachable with bDeleteTag True and an empty name only through the type check
        ' above. A tag-type selection without a recorded tag name is therefore rejected, so tag
        ' deletion in practice always needs m_TreeViewLastSelectedTag.
        If bDeleteTag AndAlso Me.m_TreeViewLastSelectedTag = "" Then
            MessageBox.Show("Please select an item first", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim sTagName As String
        Dim sName As String
        If bDeleteTag Then
            sCaption = "Delete Selected Tag"
            sMessage = "Delete Tag " & Me.m_TreeViewLastSelectedTag & " ?"
        Else
            sName = Me.TV.SelectedItem.Tag  'This should be the Fully Qualified Group Name
            ' Strips the root group prefix so the name becomes relative to the root. For example,
            ' with a root of "Root" the Tag "Root.Area.Line" becomes "Area.Line". A Tag equal to
            ' the root itself becomes empty on the next line.
            If sName.StartsWith(Me.m_RootNameGroup & ".") Then sName = sName.Substring(Me.m_RootNameGroup.Length + 1)
            If sName = Me.m_RootNameGroup Then sName = ""
            ' An empty relative name means the root was selected. Deleting it is refused here and
            ' redirected to the separate Delete All Tags entry.
            If sName = "" Then
                MessageBox.Show("To delete all tags in the configuration right click and select Delete All Tags.", "Right Click to Delete All", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            sCaption = "Delete Selected Group"
            sMessage = "Delete Group " & sName & "?"

        End If

        ' Everything below runs only on a Yes answer. No leaves the service, the items and all
        ' flags untouched.
        If MessageBox.Show(sMessage, sCaption, MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

            ' Both flags are reset before any request is made, so they stay cleared even when the
            ' delete later fails.
            Me.m_NameChanged = False
            Me.m_ApplyChanges = False
            Dim sParentGroup As String = ""
            If bDeleteTag Then
                Dim FirstPart As String = ""
                ' Splits the dotted tag name at its last period. "Area.Line.Pump1" gives
                ' sParentGroup "Area.Line" and FirstPart "Pump1". A name without a period is a
                ' root-level tag with an empty parent.
                If Me.m_TreeViewLastSelectedTag.Contains(".") Then
                    Dim LastPeriod As Integer = Me.m_TreeViewLastSelectedTag.LastIndexOf(".")
                    If LastPeriod <> -1 Then
                        sParentGroup = Me.m_TreeViewLastSelectedTag.Substring(0, LastPeriod)
                    End If

                    Dim sArray() As String = Me.m_TreeViewLastSelectedTag.Split(".")
                    FirstPart = sArray(sArray.Length - 1)
                Else
                    FirstPart = Me.m_TreeViewLastSelectedTag
                End If


                ' These network credentials authenticate the transport call in the protobuf path.
                ' They are separate from the per-host userAndPassword that goes inside the request
                ' itself.
                Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)

                Dim OPCTagRead As Boolean = False
                Dim rawData() As String


                ' Below version 128 no request is sent, rawData stays Nothing, and the code falls
                ' through to the "Could not remove tag" message.
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim userAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)

                    Try

                        ' Protobuf is used only when the version is 300 or higher and the
                        ' connection reports UseProtobuf. Otherwise the legacy object-array call
                        ' below is used.
                        If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf = True Then

                            Dim stream = New MemoryStream()

                            Dim myTagGroup As Add_Tag_Group = New Add_Tag_Group()
                            myTagGroup.Version = 1

                            ' Credential placement depends on the version. Under 311, the stored
                            ' user and encrypted password are sent as they are. From 311 on, only
                            ' a remote host gets credentials: a blank user plus the
                            ' ABFunctions.ComputeABAsString result. A local request then carries
                            ' no credentials in the message.
                            If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                myTagGroup.UserName = userAndPassword.User
                                myTagGroup.EncryptedPassword = userAndPassword.PasswordEncrypted
                            Else
                                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                    myTagGroup.UserName = "" 'For encrypted passwords, send blank username.
                                    myTagGroup.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                                End If
                            End If


                            ' Concatenating with "" turns a Nothing string into an empty one, so
                            ' Name and ReferenceGroup are never Nothing when serialized.
                            myTagGroup.Name = FirstPart & ""
                            myTagGroup.ReferenceGroup = sParentGroup & ""
                            ' The inner message is serialized to bytes first. Those bytes are then
                            ' carried as DataAsBytes in an outer FENREVELPacket, which is
                            ' serialized again.
                            Serializer.Serialize(stream, myTagGroup)
                            Dim data As Byte() = stream.ToArray()


                            Dim stream2 = New MemoryStream()
                            Dim fenrevelPacket As FENREVELPacket = New FENREVELPacket()
                            ' A selected remote host switches the outer packet to V2 and fills the
                            ' LDC fields with that host name. Without one, V1 is used and the LDC
                            ' fields are left unset.
                            If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                fenrevelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin  'Use Version 2 ONLY with LDC or Remote SCADA
                                fenrevelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevelPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                            Else
                                fenrevelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'This is the minimum Version for Protobuf
                            End If
                            ' This tag branch sends command number 46. The group branch further
                            ' down builds the same packet with 73.
                            fenrevelPacket.CommandNumber = 46
                            fenrevelPacket.DataAsBytes = data
                            Serializer.Serialize(stream2, fenrevelPacket)
                            Dim data2 As Byte() = stream2.ToArray()

                            ' The last argument tells the call whether a remote host was targeted.
                            ' The reply bytes are read back as a string array, whose first element
                            ' is later compared with "Success".
                            Dim AddTagReturnStream As Byte() = Me.m_OPCWCF.SecureFENREVELProtobuf(data2, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, (Me.m_RemoteSCADAHostNameSelected <> ""))
                            Dim Stream3 = New MemoryStream(AddTagReturnStream)

                            rawData = Serializer.Deserialize(Of String())(Stream3)

                        Else

                            ' The legacy call serializes a nested object array. The remote form
                            ' adds the host name and an empty string before the method name. Both
                            ' forms pass "SecureRemoveTag" with the credentials, the short name
                            ' and the parent group.
                            If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                rawData = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureRemoveTag", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, FirstPart, sParentGroup}})))
                            Else
                                rawData = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveTag", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, FirstPart, sParentGroup}})))
                            End If

                        End If

                    Catch ex As System.Exception
                        ' Any exception from building, sending or decoding the request marks the
                        ' connection offline. rawData stays Nothing, which is then reported as a
                        ' failure.
                        SetAsOffline()
                    End Try
                End If
                If rawData Is Nothing Then
                    MessageBox.Show("Could not remove tag " & Me.m_TreeViewLastSelectedTag, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' On success, the cached tag list is cleared while holding its SyncRoot lock,
                    ' so the cache no longer holds the deleted tag.
                    If rawData(0) = "Success" Then
                        OPCTagRead = True
                        SyncLock m_AllTagsFromService.SyncRoot
                            m_AllTagsFromService.Clear()  'Only cache one scan
                        End SyncLock
                    Else
                        ' A non-success reply shows its second element as the error text.
                        ' OPCTagRead stays False, so the generic "Error in Deleting Tag" message
                        ' follows as well.
                        MessageBox.Show(rawData(1), "Error Removing Tag " & Me.m_TreeViewLastSelectedTag, MessageBoxButton.OK, MessageBoxImage.Error)
                    End If


                End If


                ' On failure the method exits before touching the items or m_TagTreeViewItems, so
                ' local state is left as it was before the request.
                If OPCTagRead = False Then
                    MessageBox.Show("Error in Deleting Tag", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    If sParentGroup <> "" Then
                        ' A tag inside a group is keyed by its full dotted name. Its parent is
                        ' read from the item itself and is assigned to a TreeViewItem variable.
                        If Me.m_TagTreeViewItems.ContainsKey(sParentGroup & "." & FirstPart) Then
                            Dim tvi As ContentControl = Me.m_TagTreeViewItems.Item(sParentGroup & "." & FirstPart)
                            Dim ParentGroup As TreeViewItem = tvi.Parent
                            If ParentGroup IsNot Nothing Then
                                ' The index is captured before removal so a neighbour can be
                                ' chosen afterwards. The item now at that index is the next
                                ' sibling; if the removed item was last, the one before it is
                                ' used. With [A, B, C], deleting A selects B at index 0, and
                                ' deleting C selects B at index 1.
                                Dim iIndex As Integer = ParentGroup.Items.IndexOf(tvi)
                                ParentGroup.Items.Remove(tvi)
                                If ParentGroup.Items.Count > 0 Then
                                    If iIndex >= 0 Then
                                        Dim bIsTag As Boolean = False
                                        Dim tviOther As TreeViewItem
                                        Dim tviSelectOther As ContentControl
                                        If iIndex >= ParentGroup.Items.Count Then
                                            bIsTag = (ParentGroup.Items(iIndex - 1).GetType.FullName = Me.m_TagControlType)
                                            ' A tag neighbour becomes the current tag. Its name is
                                            ' stored, the group is deselected with
                                            ' skipSelectChange held True only around that
                                            ' assignment, and TagSelected is then called directly.
                                            If bIsTag Then
                                                tviSelectOther = ParentGroup.Items(iIndex - 1)
                                            Else
                                                tviOther = ParentGroup.Items(iIndex - 1)
                                            End If
                                        Else
                                            bIsTag = (ParentGroup.Items(iIndex).GetType.FullName = Me.m_TagControlType)
                                            If bIsTag Then
                                                tviSelectOther = ParentGroup.Items(iIndex)
                                            Else
                                                tviOther = ParentGroup.Items(iIndex)
                                            End If
                                        End If
                                        ' If the chosen neighbour is neither a tag nor a
                                        ' non-Nothing item, the parent group's tag list is shown
                                        ' through ShowGroupTags instead.
                                        If bIsTag OrElse tviOther IsNot Nothing Then
                                            If bIsTag Then
                                                Me.m_TreeViewLastSelectedTag = tviSelectOther.Tag
                                                Me.skipSelectChange = True
                                                ParentGroup.IsSelected = False
                                                Me.skipSelectChange = False
                                                TagSelected()
                                            Else
                                                tviOther.IsSelected = True
                                                GroupSelected()
                                                BringGroupIntoView(tviOther)
                                            End If
                                        Else
                                            ShowGroupTags(sParentGroup, ParentGroup)
                                        End If

                                    Else
                                        ShowGroupTags(sParentGroup, ParentGroup)
                                    End If
                                Else
                                    ' When the parent group is left empty, the selection moves one
                                    ' level up. The index of the empty group in its own parent,
                                    ' plus one, targets its next sibling. With [G0, P, G2],
                                    ' emptying P selects G2; if P is the last child, the index
                                    ' falls back to P itself.
                                    If ParentGroup.Parent IsNot Nothing Then
                                        Dim tviGroup As TreeViewItem = ParentGroup.Parent
                                        Dim iIndex3 As Integer = tviGroup.Items.IndexOf(ParentGroup)
                                        If iIndex3 >= 0 Then
                                            iIndex3 += 1
                                            Dim bIsTag As Boolean = False
                                            Dim tviOther As TreeViewItem
                                            Dim tviSelectOther As ContentControl
                                            If iIndex3 >= tviGroup.Items.Count Then
                                                bIsTag = (tviGroup.Items(iIndex3 - 1).GetType.FullName = Me.m_TagControlType)
                                                If bIsTag Then
                                                    tviSelectOther = tviGroup.Items(iIndex3 - 1)
                                                Else
                                                    tviOther = tviGroup.Items(iIndex3 - 1)
                                                End If
                                            Else
                                                bIsTag = (tviGroup.Items(iIndex3).GetType.FullName = Me.m_TagControlType)
                                                If bIsTag Then
                                                    tviSelectOther = tviGroup.Items(iIndex3)
                                                Else
                                                    tviOther = tviGroup.Items(iIndex3)
                                                End If
                                            End If
                                            If bIsTag OrElse tviOther IsNot Nothing Then
                                                If bIsTag Then
                                                    Me.m_TreeViewLastSelectedTag = tviSelectOther.Tag
                                                    Me.skipSelectChange = True
                                                    tviGroup.IsSelected = False
                                                    Me.skipSelectChange = False
                                                    TagSelected()
                                                Else
                                                    tviOther.IsSelected = True
                                                    GroupSelected()
                                                    BringGroupIntoView(tviOther)
                                                End If
                                            Else
                                                ' The grandparent group name is the parent group
                                                ' with its last segment removed. "Area.Line" gives
                                                ' "Area", and a single-segment parent gives an empty
                                                ' name.
                                                Dim iIndex2 As Integer = sParentGroup.LastIndexOf(".")
                                                Dim sParentGroupOfGroup As String
                                                If iIndex2 > -1 Then
                                                    sParentGroupOfGroup = Left(sParentGroup, iIndex2)
                                                Else
                                                    sParentGroupOfGroup = ""
                                                End If
                                                ShowGroupTags(sParentGroupOfGroup, tviGroup)
                                            End If
                                        Else
                                            Dim iIndex2 As Integer = sParentGroup.LastIndexOf(".")
                                            Dim sParentGroupOfGroup As String
                                            If iIndex2 > -1 Then
                                                sParentGroupOfGroup = Left(sParentGroup, iIndex2)
                                            Else
                                                sParentGroupOfGroup = ""
                                            End If
                                            ShowGroupTags(sParentGroupOfGroup, tviGroup)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Root-level tags are keyed by FirstPart alone and removed from the first
                        ' top-level item in TV.
                        Dim tv0 As TreeViewItem = Me.TV.Items.Item(0)
                        If tv0 IsNot Nothing Then
                            If Me.m_TagTreeViewItems.ContainsKey(FirstPart) Then
                                Dim tvi As ContentControl = Me.m_TagTreeViewItems.Item(FirstPart)
                                Dim ParentGroup As TreeViewItem = tv0
                                If ParentGroup IsNot Nothing Then
                                    Dim iIndex As Integer = ParentGroup.Items.IndexOf(tvi)
                                    ParentGroup.Items.Remove(tvi)
                                    If ParentGroup.Items.Count > 0 Then
                                        If iIndex >= 0 Then
                                            Dim bIsTag As Boolean = False
                                            Dim tviOther As TreeViewItem
                                            Dim tviSelectOther As ContentControl
                                            If iIndex >= ParentGroup.Items.Count Then
                                                bIsTag = (ParentGroup.Items(iIndex - 1).GetType.FullName = Me.m_TagControlType)
                                                If bIsTag Then
                                                    tviSelectOther = ParentGroup.Items(iIndex - 1)
                                                Else
                                                    tviOther = ParentGroup.Items(iIndex - 1)
                                                End If
                                            Else
                                                bIsTag = (ParentGroup.Items(iIndex).GetType.FullName = Me.m_TagControlType)
                                                If bIsTag Then
                                                    tviSelectOther = ParentGroup.Items(iIndex)
                                                Else
                                                    tviOther = ParentGroup.Items(iIndex)
                                                End If
                                            End If
                                            If bIsTag OrElse tviOther IsNot Nothing Then
                                                If bIsTag Then
                                                    Me.m_TreeViewLastSelectedTag = tviSelectOther.Tag
                                                    Me.skipSelectChange = True
                                                    ParentGroup.IsSelected = False
                                                    Me.skipSelectChange = False
                                                    TagSelected()
                                                Else
                                                    tviOther.IsSelected = True
                                                    GroupSelected()
                                                    BringGroupIntoView(tviOther)
                                                End If
                                            Else
                                                ' When no usable neighbour remains at root level,
                                                ' the form is cleared and the root tag list is shown
                                                ' with no owning item.
                                                ClearForm()
                                                ShowGroupTags("", Nothing)
                                            End If

                                        Else
                                            ClearForm()
                                            ShowGroupTags("", Nothing)
                                        End If
                                    Else
                                        ClearForm()
                                        ShowGroupTags("", Nothing)
                                    End If
                                End If
                            End If
                        End If

                    End If

                End If
                ' The dictionary entry is dropped only after the item has been taken out of its
                ' parent, so the lookups above can still find it.
                If sParentGroup = "" Then  '2-6-2022 Remember it is the sParentGroup key not the actual tag name key
                    If Me.m_TagTreeViewItems.ContainsKey(FirstPart) Then
                        Me.m_TagTreeViewItems.Remove(FirstPart)
                    End If
                Else
                    If Me.m_TagTreeViewItems.ContainsKey(sParentGroup & "." & FirstPart) Then
                        Me.m_TagTreeViewItems.Remove(sParentGroup & "." & FirstPart)
                    End If
                End If
                Me.PromptForSaveChanges = True  'This is used to invoke user to save changes.
                ' This exit keeps the tag path away from the visibility changes at the end of the
                ' method, which only the group path reaches.
                Exit Sub
            Else 'Group Delete
                Dim bTagDeleted As Boolean = False
                sParentGroup = ""
                If Not bDeleteTag Then 'Delete Group
                    ' Only an item whose header tooltip reads "Group" is deleted. Any other
                    ' selection sends nothing and leaves bTagDeleted False, so apart from the
                    ' final visibility settings nothing changes.
                    If Me.TV.SelectedItem.Header.ToolTip = "Group" Then

                        ' The name is normalised the same way as for the confirmation message. It
                        ' is then split at its last period into sParentGroup and sShortName;
                        ' "Area.Line" becomes "Area" and "Line".
                        sName = Me.TV.SelectedItem.Tag 'This should be the Fully Qualified Group Name
                        If sName.StartsWith(Me.m_RootNameGroup & ".") Then sName = sName.Substring(Me.m_RootNameGroup.Length + 1)
                        If sName = Me.m_RootNameGroup Then sName = ""
                        Dim sShortName As String
                        If sName.Contains(".") Then

                            Dim LastPeriod As Integer = sName.LastIndexOf(".")
                            If LastPeriod <> -1 Then
                                sParentGroup = sName.Substring(0, LastPeriod)
                            End If

                            Dim sArray() As String = sName.Split(".")
                            sShortName = sArray(sArray.Length - 1)
                        Else
                            sShortName = sName
                        End If

                        Dim rawData() As String

                        ' Uses the same version gating and request building as the tag path, with
                        ' sShortName as the name. The protobuf packet carries command 73, and the
                        ' legacy call uses "SecureRemoveGroup".
                        If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                            Dim userAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
                            Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)

                            Try
                                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf = True Then

                                    Dim stream = New MemoryStream()

                                    Dim myTagGroup As Add_Tag_Group = New Add_Tag_Group()
                                    myTagGroup.Version = 1

                                    If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                        myTagGroup.UserName = userAndPassword.User
                                        myTagGroup.EncryptedPassword = userAndPassword.PasswordEncrypted
                                    Else
                                        If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                            myTagGroup.UserName = "" 'For encrypted passwords, send blank username.
                                            myTagGroup.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                                        End If
                                    End If


                                    myTagGroup.Name = sShortName & ""
                                    myTagGroup.ReferenceGroup = sParentGroup & ""
                                    Serializer.Serialize(stream, myTagGroup)
                                    Dim data As Byte() = stream.ToArray()


                                    Dim stream2 = New MemoryStream()
                                    Dim fenrevelPacket As FENREVELPacket = New FENREVELPacket()
                                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                        fenrevelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin  'Use Version 2 ONLY with LDC or Remote SCADA
                                        fenrevelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                        fenrevelPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                                    Else
                                        fenrevelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'This is the minimum Version for Protobuf
                                    End If
                                    fenrevelPacket.CommandNumber = 73
                                    fenrevelPacket.DataAsBytes = data
                                    Serializer.Serialize(stream2, fenrevelPacket)
                                    Dim data2 As Byte() = stream2.ToArray()

                                    Dim AddTagReturnStream As Byte() = Me.m_OPCWCF.SecureFENREVELProtobuf(data2, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, (Me.m_RemoteSCADAHostNameSelected <> ""))
                                    Dim Stream3 = New MemoryStream(AddTagReturnStream)

                                    rawData = Serializer.Deserialize(Of String())(Stream3)

                                Else

                                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                        rawData = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureRemoveGroup", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, sShortName, sParentGroup}})))
                                    Else
                                        rawData = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveGroup", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, sShortName, sParentGroup}})))
                                    End If

                                End If

                            Catch ex As System.Exception
                                SetAsOffline()
                            End Try

                        End If

                        ' Unlike the tag path, every group failure exits at once with a single
                        ' message. The items and m_TagTreeViewItems are left unchanged.
                        If rawData Is Nothing Then
                            MessageBox.Show("Error in Deleting Group", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        Else
                            If rawData(0) = "Success" Then
                                bTagDeleted = True
                                SyncLock m_AllTagsFromService.SyncRoot
                                    m_AllTagsFromService.Clear()  'Only cache one scan
                                End SyncLock
                            Else
                                MessageBox.Show(rawData(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If

                        End If

                        If bTagDeleted Then
                            Me.PromptForSaveChanges = True
                        End If

                    End If
                End If
                If bTagDeleted Then
                    ' TV.SelectedItem is still the deleted group here. Its Tag, the full group
                    ' name, drives the key cleanup below.
                    Dim GroupTreeViewItem As TreeViewItem = Me.TV.SelectedItem

                    Dim RemovedTagName As String = GroupTreeViewItem.Tag
                    Dim ParentGroup As TreeViewItem = GroupTreeViewItem.Parent
                    Dim iIndex As Integer = ParentGroup.Items.IndexOf(GroupTreeViewItem)

                    ' The neighbour is chosen by the same index rule as for tags: the item now at
                    ' the removed index, or the previous one if the group was last.
                    ParentGroup.Items.Remove(GroupTreeViewItem)
                    If ParentGroup.Items.Count > 0 Then
                        If iIndex >= 0 Then
                            Dim bIsTag As Boolean = False
                            Dim tviOther As TreeViewItem
                            Dim tviSelectOther As ContentControl
                            If iIndex >= ParentGroup.Items.Count Then
                                bIsTag = (ParentGroup.Items(iIndex - 1).GetType.FullName = Me.m_TagControlType)
                                If bIsTag Then
                                    tviSelectOther = ParentGroup.Items(iIndex - 1)
                                Else
                                    tviOther = ParentGroup.Items(iIndex - 1)
                                End If
                            Else
                                bIsTag = (ParentGroup.Items(iIndex).GetType.FullName = Me.m_TagControlType)
                                If bIsTag Then
                                    tviSelectOther = ParentGroup.Items(iIndex)
                                Else
                                    tviOther = ParentGroup.Items(iIndex)
                                End If
                            End If
                            If bIsTag OrElse tviOther IsNot Nothing Then
                                If bIsTag Then
                                    Me.m_TreeViewLastSelectedTag = tviSelectOther.Tag
                                    Me.skipSelectChange = True
                                    ParentGroup.IsSelected = False
                                    Me.skipSelectChange = False
                                    TagSelected()
                                Else
                                    tviOther.IsSelected = True
                                    GroupSelected()
                                    BringGroupIntoView(tviOther)
                                End If
                            Else
                                ShowGroupTags(sParentGroup, ParentGroup)
                            End If
                        Else
                            ShowGroupTags(sParentGroup, ParentGroup)
                        End If
                    Else
                        ' The parent's parent is first converted to TreeViewItem inside a Try. If
                        ' that conversion throws, bIsGroup becomes True and the move up one level
                        ' is skipped.
                        If ParentGroup.Parent IsNot Nothing Then
                            Dim bIsGroup As Boolean = False
                            Try
                                Dim tviGroup As TreeViewItem = ParentGroup.Parent
                            Catch ex As System.Exception
                                bIsGroup = True
                            End Try
                            If Not bIsGroup Then
                                Dim tviGroup As TreeViewItem = ParentGroup.Parent
                                ' Uses the same plus-one rule as the tag path: the next sibling of
                                ' the now-empty parent group, or that group itself when it is the
                                ' last child.
                                Dim iIndex2 As Integer = tviGroup.Items.IndexOf(ParentGroup)
                                If iIndex2 >= 0 Then
                                    iIndex2 += 1
                                    Dim bIsTag As Boolean = False
                                    Dim tviOther As TreeViewItem
                                    Dim tviSelectOther As ContentControl
                                    If iIndex2 >= tviGroup.Items.Count Then
                                        bIsTag = (tviGroup.Items(iIndex2 - 1).GetType.FullName = Me.m_TagControlType)
                                        If bIsTag Then
                                            tviSelectOther = tviGroup.Items(iIndex2 - 1)
                                        Else
                                            tviOther = tviGroup.Items(iIndex2 - 1)
                                        End If
                                    Else
                                        bIsTag = (tviGroup.Items(iIndex2).GetType.FullName = Me.m_TagControlType)
                                        If bIsTag Then
                                            tviSelectOther = tviGroup.Items(iIndex2)
                                        Else
                                            tviOther = tviGroup.Items(iIndex2)
                                        End If
                                    End If
                                    If bIsTag OrElse tviOther IsNot Nothing Then
                                        If bIsTag Then
                                            Me.m_TreeViewLastSelectedTag = tviSelectOther.Tag
                                            Me.skipSelectChange = True
                                            tviGroup.IsSelected = False
                                            Me.skipSelectChange = False
                                            TagSelected()
                                        Else
                                            tviOther.IsSelected = True
                                            GroupSelected()
                                            BringGroupIntoView(tviOther)
                                        End If
                                    Else
                                        Dim iIndex4 As Integer = sParentGroup.LastIndexOf(".")
                                        Dim sParentGroupOfGroup As String
                                        If iIndex4 > -1 Then
                                            sParentGroupOfGroup = Left(sParentGroup, iIndex4)
                                        Else
                                            sParentGroupOfGroup = ""
                                        End If
                                        ShowGroupTags(sParentGroupOfGroup, tviGroup)
                                    End If
                                Else
                                    Dim iIndex4 As Integer = sParentGroup.LastIndexOf(".")
                                    Dim sParentGroupOfGroup As String
                                    If iIndex4 > -1 Then
                                        sParentGroupOfGroup = Left(sParentGroup, iIndex4)
                                    Else
                                        sParentGroupOfGroup = ""
                                    End If
                                    ShowGroupTags(sParentGroupOfGroup, tviGroup)
                                End If
                            End If
                        End If
                    End If
                    ' Keys are collected first and removed in a second loop, so the Keys
                    ' collection is not changed while it is being enumerated.
                    Dim listOfProcessedProperties As New List(Of String)
                    Dim sDQMGroupName As String
                    ' A second prefix is formed by deleting the literal marker text shown from the
                    ' removed name and appending a period. Keys under either form are collected.
                    sDQMGroupName = RemovedTagName.Replace("!@#*^%gxrzbt*&%Group.", "") & "."
                    For Each sTagName In Me.m_TagTreeViewItems.Keys
                        ' Matches the group's own key and every descendant key. With "Area.Line",
                        ' the key "Area.Line.Pump1" matches but "Area.Liner" does not, because a
                        ' period must follow the name.
                        If sTagName = RemovedTagName OrElse sTagName.StartsWith(RemovedTagName & ".") Then
                            listOfProcessedProperties.Add(sTagName)
                        End If
                        If sTagName.StartsWith(sDQMGroupName) Then 'This is when removing a Group and expand flag is set in List Box.
                            listOfProcessedProperties.Add(sTagName)
                        End If
                    Next
                    ' A key can be listed twice when both tests match it. The ContainsKey check
                    ' turns the second removal into a no-op.
                    For Each s As String In listOfProcessedProperties
                        If Me.m_TagTreeViewItems.ContainsKey(s) Then
                            Me.m_TagTreeViewItems.Remove(s)
                        End If
                    Next

                    Me.PromptForSaveChanges = True  'This is used to invoke user to save changes.
                End If
            End If
            ' Reached only by the group path after a confirmed Yes that did not exit early,
            ' because the tag path leaves the method before this point. This includes a selection
            ' that was not treated as a group. Both controls are made visible here.
            Me.ToolBar1.Visibility = Windows.Visibility.Visible
            Me.lblLicense.Visibility = Windows.Visibility.Visible
        End If
    End Sub


#End Region

End Class
