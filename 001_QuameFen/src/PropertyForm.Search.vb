' Lets the user search the tags and groups shown in the property form, then selects the chosen
' match in the tree view or list view. SearchTag fills m_AllTagsFromService from the service once,
' choosing one of several request formats by the last selected version value and by whether a
' remote host name is set. It then filters the cached names, shows them in FormTagNames and
' expands the tree down to the picked tag. SearchGroupName filters names from m_ListOfGroups or
' from LV and selects the picked one, using SearchNode to walk the tree. TV_ContextMenuOpening
' suppresses the tree's context menu when the element that raised it does not match the selected
' item.
Imports System.IO
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.Net.Mail
Imports DriverBase
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class PropertyForm
    Inherits Control



    Private Sub SearchTag()
        ' The search text is lowered once here, and each cached name is lowered in the filter
        ' loop, so matching ignores case.
        Dim lowerCaseSearch As String = txtBoxSearchTag.Text.ToLower
        Dim Tagbucket As ArrayList
        Dim TagPathAndName As String

        ' The service is contacted only while the cache is empty. Once it is filled, later
        ' searches reuse it.
        If m_AllTagsFromService.Count < 1 Then
            'Get all the tags from OEM_Engine and store in m_AllTagsFromService.
            If m_OPCWCF Is Nothing OrElse m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 1 Then
                MessageBox.Show(OEM_Engine_Service & " is offline.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The single-element part list {"Tag"} goes into the protobuf payload and into the
            ' request for version values of 141 or more.
            Dim strListOfPartsToGet(0) As String
            strListOfPartsToGet(0) = "Tag"
            Dim exceptionError As String = ""
            Dim str_vals() As String
            Try
                ' Credentials are read before the request format is chosen. An exception here or
                ' in any branch below goes to the Catch, which marks the form offline.
                Dim userAndPass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim networkUserAndPass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                ' The protobuf path needs both a version value of 300 or more and UseProtobuf. For
                ' example, 305 with UseProtobuf false takes the 141-or-more branch instead.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim uToPGetTags As New Ver_User_Pass_Strings
                    uToPGetTags.Version = 1

                    ' Below 311, the stored user name and encrypted password are sent as they are.
                    ' At 311 or more, only a remote request fills the fields, with an empty name
                    ' and the AB string. A local request at 311 or more leaves both fields
                    ' unassigned.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        uToPGetTags.UserName = userAndPass.User
                        uToPGetTags.EncryptedPassword = userAndPass.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            uToPGetTags.UserName = ""
                            uToPGetTags.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPass.User, userAndPass.PasswordEncrypted)
                        End If
                    End If
                    uToPGetTags.StringValues = strListOfPartsToGet
                    ' The inner request is serialized on its own and carried as DataAsBytes inside
                    ' the outer packet, so the payload is serialized twice.
                    Dim memStreamGetTags As New MemoryStream()
                    'Here test if the object can be serialized.
                    ProtoBuf.Serializer.Serialize(memStreamGetTags, uToPGetTags)
                    Dim bytesUToPGetTags As Byte() = memStreamGetTags.ToArray()


                    Dim msProtobuf As New System.IO.MemoryStream
                    Dim packet As New FENREVELPacket()
                    ' With a remote host name set, the packet uses version 2, the remote request
                    ' mode and the host name. Otherwise it uses version 1.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = FENREVELPacketNumbers.SecureGetCSVTagStrings
                    packet.DataAsBytes = bytesUToPGetTags
                    'Serialize the data into bytes
                    ProtoBuf.Serializer.Serialize(msProtobuf, packet)
                    Dim protobufBytes() As Byte = msProtobuf.ToArray()
                    ' The network-node credentials are passed here, not the login ones, together
                    ' with a flag telling whether a remote host is targeted.
                    Dim encryptedBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(protobufBytes, networkUserAndPass.User, networkUserAndPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    ' At 311 or more, the reply must be unpacked before it can be deserialized.
                    ' The first key is the AB string of the login credentials. The second key is
                    ' that same string for a remote host, or BaseInstanceID for a local one.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim passwordForDecryptionSetup As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            passwordForDecryptionSetup = ABFunctions.ComputeABAsString(userAndPass.User, userAndPass.PasswordEncrypted)
                        Else
                            passwordForDecryptionSetup = m_OPCWCF.BaseInstanceID()
                        End If
                        ' A failure here only records a message; Deserialize below is then skipped
                        ' and the message is shown.
                        Try
                            encryptedBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userAndPass.User, userAndPass.PasswordEncrypted), passwordForDecryptionSetup, encryptedBytes)
                        Catch ex As Exception
                            exceptionError = "Newtork Error"
                        End Try
                    End If
                    If exceptionError = "" Then
                        ' The reply is expected to deserialize into a string array laid out as
                        ' checked further down: a status first, then names or a message.
                        str_vals = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(encryptedBytes))
                    End If
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                    ' The remote envelope puts 2, 1, the host name and an empty string before the
                    ' command name. The local envelope sends only 1 and the command name.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim tempParts(3) As Object
                        tempParts(0) = 2
                        tempParts(1) = userAndPass.User
                        tempParts(2) = userAndPass.PasswordEncrypted
                        tempParts(3) = strListOfPartsToGet
                        Dim numberOfBytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVTagStrings", tempParts}))
                        str_vals = CType(ClassByteConvert.FromByte(numberOfBytes), String())
                    Else
                        Dim tempParts(3) As Object
                        tempParts(0) = 2
                        tempParts(1) = userAndPass.User
                        tempParts(2) = userAndPass.PasswordEncrypted
                        tempParts(3) = strListOfPartsToGet
                        Dim numberOfBytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVTagStrings", tempParts}))
                        str_vals = CType(ClassByteConvert.FromByte(numberOfBytes), String())
                    End If
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim tempParts(2) As Object
                        tempParts(0) = 1
                        tempParts(1) = userAndPass.User
                        tempParts(2) = userAndPass.PasswordEncrypted
                        Dim numberOfBytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVTagStrings", tempParts}))
                        str_vals = CType(ClassByteConvert.FromByte(numberOfBytes), String())
                    Else
                        Dim tempParts(2) As Object
                        tempParts(0) = 1
                        tempParts(1) = userAndPass.User
                        tempParts(2) = userAndPass.PasswordEncrypted
                        Dim numberOfBytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVTagStrings", tempParts}))
                        str_vals = CType(ClassByteConvert.FromByte(numberOfBytes), String())
                    End If
                End If
            Catch ex As Exception
                ' str_vals stays Nothing after an exception, so the check below shows the recorded
                ' message.
                exceptionError = ex.Message
                SetAsOffline()
            End Try
            ' str_vals is Nothing after an exception or after an unpack failure at 311 or more.
            ' Both cases report and exit with the cache still empty, so the next search tries the
            ' service again.
            If str_vals Is Nothing Then
                If exceptionError <> "" Then
                    MessageBox.Show("Tag names could not be obtained." & vbCrLf & "Exception: " & exceptionError, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    MessageBox.Show("Tag names could not be obtained." & vbCrLf & "Error", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
            ' Element 0 is a status. For example, {"Success","Area1.Pump","Area1.Valve"} adds the
            ' two names from index 1 on. Any other status shows element 1 as the error text.
            If str_vals(0) = "Success" Then
                ' The cache is filled under its SyncRoot, and the filter below locks the same
                ' root, so code that locks it never sees the list half filled.
                SyncLock (m_AllTagsFromService.SyncRoot)
                    For i = 1 To str_vals.GetLength(0) - 1
                        TagPathAndName = str_vals(i)
                        m_AllTagsFromService.Add(TagPathAndName)
                    Next
                End SyncLock
            Else
                MessageBox.Show(str_vals(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        ' A "Success" reply carrying no names still leaves the cache empty. That is reported here,
        ' and the next search fetches again.
        If m_AllTagsFromService.Count < 1 Then
            MessageBox.Show("There are no tags to find.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Tagbucket = New ArrayList


        SyncLock (m_AllTagsFromService.SyncRoot)
            For Each TagPathAndName In m_AllTagsFromService
                ' "*" or an empty box lists every cached name. Any other text, including text that
                ' contains '*', is a literal substring: "pump*" matches only names containing
                ' "pump*".
                If lowerCaseSearch = "*" Or lowerCaseSearch = "" Then
                    Tagbucket.Add(TagPathAndName)
                Else
                    If TagPathAndName.ToLower.Contains(lowerCaseSearch) Then
                        Tagbucket.Add(TagPathAndName)
                    End If
                End If
            Next
        End SyncLock

        Dim tagNameForm As New FormTagNames(Tagbucket)
        If tagNameForm.ShowDialog() Then
            Dim selectedTag As String = tagNameForm.TagToObtain
            ' m_TagTreeViewItems is keyed by the full tag name. A hit means the tag's group is
            ' already loaded, so the tag can be selected and scrolled to at once.
            If m_TagTreeViewItems.ContainsKey(selectedTag) Then
                m_TreeViewLastSelectedTag = selectedTag
                Dim tagControl As ContentControl = m_TagTreeViewItems(selectedTag)
                Dim tvi As TreeViewItem = tagControl.Parent
                ' Selection is switched on and off while the flag is set. The flag is then cleared
                ' and TagSelected is called once directly, leaving the item unselected while
                ' m_TreeViewLastSelectedTag records the tag.
                skipSelectChange = True
                tvi.IsSelected = True 'This will call TagSelected()
                tvi.IsSelected = False
                skipSelectChange = False
                TagSelected()
                'scroll into view the selected tag
                BringIntoView(tagControl)
                Exit Sub
            End If
            'Tag is not in the tree view, need to expand the tree view.
            Dim curNode As TreeViewItem = TV.Items(0)
            Dim tagPath As String = ""
            ' A name without a dot has no group path to expand, so it is reported as not found.
            If selectedTag.Contains(".") Then
                Dim parts() As String = selectedTag.Split(".")
                ' Every part except the last, which is the tag itself, is a group level. For
                ' "Area1.Pump.Speed", tagPath becomes "Area1" and then "Area1.Pump", and the keys
                ' looked up are m_RootNameGroup & ".Area1" and m_RootNameGroup & ".Area1.Pump".
                For i = 0 To parts.Length - 2
                    Dim part As String = parts(i)
                    If tagPath <> "" Then
                        tagPath = tagPath & "."
                    End If
                    tagPath = tagPath & part
                    Dim allVisitedNodesHaveGroupTagsLoaded As Boolean = False
                    Dim lookForGroupKey As String = m_RootNameGroup & "." & tagPath
                    ' A group node that already exists is only expanded. Otherwise the children of
                    ' the current node are matched by their Tag with the root prefix stripped, and
                    ' the matching group is loaded through ShowGroupTags.
                    If m_TagTreeViewItems.ContainsKey(lookForGroupKey) Then
                        curNode = m_TagTreeViewItems(lookForGroupKey)
                        curNode.IsExpanded = True
                        allVisitedNodesHaveGroupTagsLoaded = True
                    Else
                        For Each parentNode In curNode.Items
                            Dim tvi As TreeViewItem = CType(parentNode, TreeViewItem)
                            If CType(tvi.Tag, String).Replace(m_RootNameGroup & ".", "").Replace(m_RootNameGroup, "") = part Then
                                m_TreeViewLastSelectedTag = ""
                                ShowGroupTags(tagPath, tvi)
                                curNode = tvi
                                curNode.IsExpanded = True
                                allVisitedNodesHaveGroupTagsLoaded = True
                                Exit For
                            End If
                        Next
                    End If
                    ' The walk stops at the first group level that matches neither the dictionary
                    ' nor a child node.
                    If allVisitedNodesHaveGroupTagsLoaded = False Then
                        MessageBox.Show("Group " & part & " was not found in tree.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                Next
                ' Once all the groups on the path are loaded, the tag is expected in the
                ' dictionary and is selected by the same steps as above.
                If m_TagTreeViewItems.ContainsKey(selectedTag) Then
                    m_TreeViewLastSelectedTag = selectedTag
                    Dim tagControl As ContentControl = m_TagTreeViewItems(selectedTag)
                    Dim tvi As TreeViewItem = tagControl.Parent
                    skipSelectChange = True
                    tvi.IsSelected = True 'This will call TagSelected()
                    tvi.IsSelected = False
                    skipSelectChange = False
                    TagSelected()
                    'scroll into view the selected tag
                    BringIntoView(tagControl)
                    Exit Sub
                Else
                    MessageBox.Show("Tag " & selectedTag & " was not found in tree.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else
                MessageBox.Show("Tag " & selectedTag & " was not found in tree.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
    End Sub

    Private Sub SearchGroupName()
        ' Pending edits are offered before searching. If confirmed, they are applied and the
        ' change flags cleared. If declined, the search goes on and the edits stay pending.
        If m_ApplyChanges Then
            Dim FormApplyChangesDialog As New dlgApplyChanges
            If FormApplyChangesDialog.ShowDialog() Then
                ApplyChanges()
                btnApplyChanges.IsEnabled = False
                m_NameChanged = False
                m_ApplyChanges = False
            End If
        End If

        Dim lowerCaseSearch As String = txtBoxSearchTag.Text.ToLower
        If m_IsGroupsMode = True Then
            ' The empty check runs only in groups mode, and only when both m_ListOfGroups and LV
            ' are empty. In the other mode an empty LV opens an empty dialog.
            If m_ListOfGroups.Count < 1 AndAlso LV.Items.Count < 1 Then
                MessageBox.Show("There are no groups to find.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If


        Dim Groupsbucket As ArrayList
        Dim groupsFound As Hashtable
        Dim searchParts As ArrayList
        Dim GroupName As String

        Groupsbucket = New ArrayList
        groupsFound = New Hashtable
        searchParts = New ArrayList

        ' A lone "*" becomes the empty search, which matches every name.
        If lowerCaseSearch = "*" Then
            lowerCaseSearch = ""
        End If
        If lowerCaseSearch <> "" Then
            ' Splitting on '*' makes each piece an alternative, so a name matches if it contains
            ' any piece. For "pu*va", both "Pump1" and "Valve2" match. "pump*" yields "pump" and
            ' "", and the empty piece matches every name.
            If lowerCaseSearch.Contains("*") Then
                Dim parts() As String = lowerCaseSearch.Split("*")
                For Each part In parts
                    searchParts.Add(part)
                Next
            Else
                searchParts.Add(lowerCaseSearch)
            End If
        Else
            searchParts.Add("")
        End If

        Dim searchPart As String

        ' Groups mode takes names from m_ListOfGroups. Otherwise names come from the Tag of each
        ' LV item.
        If m_IsGroupsMode Then
            For Each GroupName In m_ListOfGroups
                For Each searchPart In searchParts
                    If searchPart = "" Then
                        ' groupsFound stops a name from being added once per matching piece, and
                        ' Groupsbucket keeps the names in first-seen order.
                        If groupsFound.Contains(GroupName) = False Then
                            groupsFound.Add(GroupName, GroupName)
                            Groupsbucket.Add(GroupName)
                        End If
                    ElseIf GroupName.ToLower.Contains(searchPart) Then
                        If groupsFound.Contains(GroupName) = False Then
                            groupsFound.Add(GroupName, GroupName)
                            Groupsbucket.Add(GroupName)
                        End If
                    End If
                Next
            Next
        Else
            For Each lvi As ListViewItem In LV.Items
                GroupName = lvi.Tag
                For Each searchPart In searchParts
                    If searchPart = "" Then
                        If groupsFound.Contains(GroupName) = False Then
                            groupsFound.Add(GroupName, GroupName)
                            Groupsbucket.Add(GroupName)
                        End If
                    ElseIf GroupName.ToLower.Contains(searchPart) Then
                        If groupsFound.Contains(GroupName) = False Then
                            groupsFound.Add(GroupName, GroupName)
                            Groupsbucket.Add(GroupName)
                        End If
                    End If
                Next
            Next
        End If
        Dim tagNameForm As New FormTagNames(Groupsbucket)
        ' The dialog title and column header follow ConfigurationType. Any other type gets the
        ' group wording.
        If ConfigurationType = ConfigType.Users Then
            tagNameForm.Title = "Users"
            tagNameForm.lvTagNames.Header = "Users"
        ElseIf ConfigurationType = ConfigType.Drivers Then
            tagNameForm.Title = "Drivers"
            tagNameForm.lvTagNames.Header = "Drivers"
        ElseIf ConfigurationType = ConfigType.LiveDataCloud Then
            tagNameForm.Title = "Live Data Cloud Nodes"
            tagNameForm.lvTagNames.Header = "LDC Nodes"
        Else
            tagNameForm.Title = "Groups"
            tagNameForm.lvTagNames.Header = "Group Names"
        End If
        If tagNameForm.ShowDialog Then
            Dim selectedTag As String = tagNameForm.TagToObtain
            Dim tagFound As Boolean = False
            If m_IsGroupsMode Then
                ' Each root is searched depth-first. The first match in the first root that has
                ' any match is brought into view and selected.
                For Each node As TreeViewItem In TV.Items
                    If node Is Nothing = False Then
                        Dim searchResultsList = New List(Of TreeViewItem)
                        SearchNode(CType(node, TreeViewItem), selectedTag, searchResultsList)
                        If searchResultsList.Count > 0 Then
                            BringRootIntoView(searchResultsList(0))
                            searchResultsList(0).IsSelected = True
                            tagFound = True
                            Exit For
                        End If
                    End If
                Next
            Else
                For Each lvi As ListViewItem In LV.Items
                    ' The first LV item whose Tag equals the picked name is selected.
                    If lvi.Tag = selectedTag Then
                        LV.SelectedItem = lvi
                        tagFound = True
                        Exit For
                    End If
                Next
            End If
            ' On success the apply-changes state is reset. In list mode, LV is focused and
            ' LVItemSelected is called explicitly after SelectedItem is set.
            If tagFound Then
                btnApplyChanges.IsEnabled = False
                m_NameChanged = False
                m_ApplyChanges = False
                If m_IsGroupsMode = False Then

                    LV.Focus()
                    LVItemSelected()
                End If
            Else
                MessageBox.Show("Group " & selectedTag & " was not found.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
    End Sub

    Private Sub SearchNode(ByVal node As TreeViewItem, ByVal tagToMatch As String, ByVal results As List(Of TreeViewItem))

        ' A node whose Tag is Nothing compares as an empty string. The comparison is ordinal and
        ' ignores case, so "pump1" matches "Pump1".
        If (If(node.Tag, String.Empty).ToString().Equals(tagToMatch, StringComparison.OrdinalIgnoreCase)) Then
            results.Add(node)
        End If

        ' Recursion is pre-order and appends to the caller's list, so results(0) is the first
        ' match in that order. Each child is cast to TreeViewItem.
        For Each item As TreeViewItem In node.Items
            SearchNode(item, tagToMatch, results)
        Next
    End Sub

    'Here we need to verify that we are getting the right context menu that we are trying to open.
    Private Sub TV_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles TV.ContextMenuOpening
        ' e.Source is an Object, so its tooltip, Tag and Parent are late-bound at run time. Any
        ' exception they raise is swallowed, and the menu then opens unless Handled was already
        ' set.
        Try

            ' With nothing selected, no menu is shown.
            If TV.SelectedItem Is Nothing Then
                e.Handled = True
                Exit Sub
            End If

            ' A source with no tooltip must carry the same Tag as the selected item.
            If e.Source.tooltip Is Nothing Then
                If e.Source.Tag <> TV.SelectedItem.Tag Then
                    e.Handled = True
                    Exit Sub
                End If
            Else
                If e.Source.tooltip Is Nothing = False Then
                    ' A source whose tooltip is the marker string opens its menu only when the
                    ' selected item's tag is that same marker.
                    If e.Source.tooltip = "!@#*^%gxrzbt*&%Group" Then
                        If TV.SelectedItem.tag <> "!@#*^%gxrzbt*&%Group" Then
                            e.Handled = True
                            Exit Sub
                        End If
                    ElseIf e.Source.tooltip = "Group" Then
                        ' For a "Group" tooltip, the Tag of the source's parent is compared
                        ' instead.
                        If e.Source.Parent.Tag <> TV.SelectedItem.Tag Then
                            e.Handled = True
                            Exit Sub
                        End If
                    Else
                        ' Any other tooltip suppresses the menu.
                        e.Handled = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
