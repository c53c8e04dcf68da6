' Lets the user duplicate or add tag groups in the tree view and import a CSV tag configuration,
' sending each change to the engine service. Duplicate and import build a protobuf payload with
' credentials and wrap it in a FENREVELPacket. The packet's version and routing depend on whether
' a remote SCADA host is selected, and it is passed through m_OPCWCF.SecureFENREVELProtobuf, whose
' reply bytes are deserialized into a result. Tree entries are looked up in m_TagTreeViewItems by
' root-prefixed dotted names, so the existence checks build keys such as root.parent.child. After
' a successful change the tree is redrawn through ShowGroupTags and PromptForSaveChanges is set.
Imports BeldaTo
Imports System.IO
Imports BaseClasses
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports System.Threading
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control





    ''' <summary>
    ''' Copies the selected group under a new name beside it, either in its parent group or at the
    ''' root. The engine does the copy; afterwards the parent's contents are redrawn and the new
    ''' group is selected.
    ''' </summary>
    Private Sub DuplicateGroup()
        Dim dlg As New dlgAddTag
        'rem Add a group to specified group

        If TV.SelectedItem Is Nothing Then
            MessageBox.Show("No Group selected.", "Cannot Duplicate", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' A selected ContentControl is rejected, so only a TreeViewItem reaches the DirectCast
        ' below.
        If TV.SelectedItem.GetType().FullName = "System.Windows.Controls.ContentControl" Then
            MessageBox.Show("No Group selected.", "Cannot Duplicate", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim bGroup As Boolean
        Dim parent_item As TreeViewItem = DirectCast(TV.SelectedItem, TreeViewItem)
        Dim parentName As String = ""
        ' The selected group must sit inside another TreeViewItem. That item's header tooltip
        ' decides the target: "Group" means a named parent (bGroup True), the root name means the
        ' root (bGroup False), and anything else stops here.
        Dim gp As TreeViewItem = TryCast(parent_item.Parent, TreeViewItem)
        If gp Is Nothing Then
            MessageBox.Show("No Group selected.", "Cannot Duplicate", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If gp.Header.ToolTip = "Group" Then
            Dim pName As String = gp.Tag
            ' Removes only a leading root prefix; with root name R and tag "R.Pumps.Line1", pName
            ' becomes "Pumps.Line1".
            If pName.StartsWith(m_RootNameGroup & ".") Then pName = pName.Substring(m_RootNameGroup.Length + 1)
            CType(dlg, Window).Title = "Add Group to " & pName
            parentName = pName
            bGroup = True
        ElseIf gp.Header.ToolTip = m_RootNameGroup Then
            CType(dlg, Window).Title = "Add Group to Root Node"
            bGroup = False
        Else
            MessageBox.Show("No Group selected.", "Cannot Duplicate", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        dlg.label.Content = "Group Name"

        Dim showdialog As Boolean = dlg.ShowDialog

        If (showdialog) Then
            Dim newTagName As String = dlg.tbTag.Text
            ' Only trailing spaces are trimmed, so leading spaces remain part of the group name.
            newTagName = newTagName.TrimEnd(" ")
            Dim bAddTag As Boolean = False
            ' A period is the separator in group paths, so a name containing one would be read as
            ' a nested path.
            If newTagName.Contains(".") Then
                MessageBox.Show("Group name cannot contain a period.  First add group, then add the group to the group.", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If newTagName.Contains("JSON-") Then
                MessageBox.Show("Group name cannot contain the phrase JSON-.", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            If bGroup Then
                ' With parent "Pumps" the key checked is root.Pumps.NewName; at root level it is
                ' root.NewName.
                If m_TagTreeViewItems.ContainsKey(m_RootNameGroup & "." & parentName & "." & newTagName) = False Then
                    bAddTag = True
                Else
                    MessageBox.Show("Group already exists", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else
                If m_TagTreeViewItems.ContainsKey(m_RootNameGroup & "." & newTagName) = False Then
                    bAddTag = True
                Else
                    MessageBox.Show("Group already exists", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If

            If bAddTag Then
                ' The update timer stays off during the request and is switched back on before
                ' each return below and at the end.
                m_UpdateValueTimer.Enabled = False
                ' If the service cannot be obtained, the timer is restored and nothing is changed.
                If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
                    Dim temp As String = m_SelectedNetworkNode
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        temp &= "." & m_RemoteSCADAHostNameSelected
                    End If

                    m_UpdateValueTimer.Enabled = True

                    Exit Sub
                End If
                Dim gName As String = parentName
                Dim cName As String = newTagName
                Dim fullName As String
                If gName <> "" Then
                    fullName = m_RootNameGroup & "." & gName & "." & cName
                Else
                    fullName = m_RootNameGroup & "." & cName
                End If

                ' fullName is built the same way as the key checked above, and it is also the key
                ' used at the end to select the new group.
                If m_TagTreeViewItems.ContainsKey(fullName) Then
                    MessageBox.Show("New Group Name already exists.", "Apply Changes", MessageBoxButton.OK, MessageBoxImage.Error)
                    m_UpdateValueTimer.Enabled = True
                    Exit Sub
                End If

                m_NameChanged = False
                m_ApplyChanges = False
                Dim treeName As String = m_TreeViewLastSelectedTag
                ' up holds the credentials for the node and optional remote host and goes into the
                ' payload; up2 holds the network credentials used to secure the packet.
                Dim up As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim up2 As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                ' Duplication needs engine version 307 or later and protobuf transport; otherwise
                ' the user is told to update. cName becomes parent-relative, e.g. "Pumps.Copy".
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 307 And m_OPCWCF.UseProtobuf() Then
                    If gName <> "" Then
                        cName = gName & "." & cName
                    End If
                    If parent_item Is Nothing Then
                        MessageBox.Show("Select group to duplicate", "Error", MessageBoxButton.OK, MessageBoxImage.Information)
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub
                    End If

                    ' The old name is the selected group's tag without the root prefix, so both
                    ' names are sent in the same root-relative form.
                    Dim oldName As String = parent_item.Tag
                    If oldName.StartsWith(m_RootNameGroup & ".") Then oldName = oldName.Substring(m_RootNameGroup.Length + 1)
                    Dim stream2 As New MemoryStream
                    Dim user_pass_string_string As New Ver_User_Pass_String_String
                    user_pass_string_string.Version = 2
                    ' Below version 311 the user name and encrypted password go in the payload.
                    ' From 311 they are filled only when a remote host is selected: UserName is
                    ' empty and EncryptedPassword comes from ComputeABAsString. For a local engine
                    ' both stay at their defaults.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        user_pass_string_string.UserName = up.User
                        user_pass_string_string.EncryptedPassword = up.PasswordEncrypted
                    Else
                        'Get Rid of User Password Requirement for Base OEM engine.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            user_pass_string_string.UserName = ""
                            user_pass_string_string.EncryptedPassword = ComputeABAsString(up.User, up.PasswordEncrypted)
                        End If

                    End If

                    user_pass_string_string.StringValue1 = cName
                    user_pass_string_string.StringValue2 = oldName
                    ProtoBuf.Serializer.Serialize(of Ver_User_Pass_String_String)(stream2, user_pass_string_string)
                    Dim buf2 As Byte() = stream2.ToArray()
                    Dim streamFENREVELPacket As New MemoryStream

                    Dim fenrevel As FENREVELPacket = New FENREVELPacket

                    ' A selected remote host means a V2 packet marked Remote_Request and addressed
                    ' to that host; otherwise a V1 packet goes to the main plugin.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        fenrevel.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        fenrevel.LDCMode = LDC_Handling_Modes.Remote_Request
                        fenrevel.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        fenrevel.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    fenrevel.CommandNumber = 402
                    fenrevel.DataAsBytes = buf2
                    ProtoBuf.Serializer.Serialize(of FENREVELPacket)(streamFENREVELPacket, fenrevel)
                    Dim buf As Byte() = streamFENREVELPacket.ToArray()
                    Dim SecureByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(buf, up2.User, up2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    ' The secured reply decodes to a success flag and error text; on failure the
                    ' text is shown and the timer restored.
                    Dim res As Result_And_ErrorString = ProtoBuf.Serializer.Deserialize(Of Result_And_ErrorString)(New MemoryStream(SecureByte))
                    If res.Success = False Then
                        MessageBox.Show(res.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Information)
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub

                    End If
                Else
                    MessageBox.Show("The FENREVEL Engine version does not support duplicating groups." & vbCrLf & "Update version of FENREVEL.", "Cannot Duplicate", MessageBoxButton.OK, MessageBoxImage.Error)
                    m_UpdateValueTimer.Enabled = True

                    Exit Sub

                End If

                ' The lookup by fullName that follows relies on this redraw of the parent's
                ' contents including the new group.
                ShowGroupTags(gName, gp)


                parent_item = m_TagTreeViewItems(fullName)
                parent_item.IsSelected = True
                GroupSelected()
                BringGroupIntoView(parent_item)

                PromptForSaveChanges = True
                m_UpdateValueTimer.Enabled = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' Picks the parent node, asks for a name, checks it and hands the add to ServiceAddGroup. The
    ''' parent comes from the last selected tag, the current selection or, after confirmation, the
    ''' root item.
    ''' </summary>
    Private Sub AddGroup()
        Dim dlg As New dlgAddTag
        Dim bGroup As Boolean
        Dim parent_item As TreeViewItem
        ' m_TreeViewLastSelectedTag takes precedence over TV.SelectedItem. When it names a known
        ' entry, the parent node is that entry's parent.
        If m_TreeViewLastSelectedTag <> "" Then
            If m_TagTreeViewItems.ContainsKey(m_TreeViewLastSelectedTag) Then
                Dim cc As ContentControl = m_TagTreeViewItems(m_TreeViewLastSelectedTag)
                parent_item = CType(cc.Parent, TreeViewItem)
            Else
                If MessageBox.Show("No Group selected. Add Group to Root?", "Add Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                    ' The first item of TV is used as the root node.
                    parent_item = TV.Items(0)
                Else
                    Exit Sub
                End If
            End If
        ElseIf TV.SelectedItem Is Nothing Then
            If MessageBox.Show("No Group selected. Add Group to Root?", "Add Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                parent_item = TV.Items(0)
            Else
                Exit Sub
            End If
        ElseIf TV.SelectedItem.GetType().FullName = "System.Windows.Controls.ContentControl" Then
            Dim cc As ContentControl = CType(TV.SelectedItem, ContentControl)
            parent_item = CType(cc.Parent, TreeViewItem)
        Else
            parent_item = TV.SelectedItem
        End If

        Dim pitag As String = parent_item.Tag
        ' Replace removes every occurrence of the root prefix, not just a leading one; the result
        ' is used only in the dialog title.
        pitag = pitag.Replace(m_RootNameGroup & ".", "")
        ' bGroup is set when the tooltip is "Group" or the tag contains a period. In the second
        ' case the dialog keeps its default title. Otherwise the group is added at root level.
        If parent_item.Header.ToolTip = "Group" Then

            CType(dlg, Window).Title = "Add Group to " & pitag
            bGroup = True

        ElseIf parent_item.Tag.contains(".") Then
            bGroup = True
        Else
            CType(dlg, Window).Title = "Add Group"
        End If

        dlg.label.Content = "Group Name"

        Dim showdialog As Boolean = dlg.ShowDialog

        If (showdialog) Then
            Dim newTGName As String = dlg.tbTag.Text
            newTGName = newTGName.TrimEnd(" ")
            If newTGName.Contains(".") Then
                MessageBox.Show("Group name cannot contain a period.  First add group, then add the group to the parent group.", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If newTGName.Contains("JSON-") Then
                MessageBox.Show("Group name cannot contain the phrase JSON-.", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If bGroup Then
                ' For a nested parent the key is the parent's full tag plus the new name, and that
                ' full tag is passed to ServiceAddGroup.
                If m_TagTreeViewItems.ContainsKey(parent_item.Tag & "." & newTGName) = False Then
                    ServiceAddGroup(parent_item, parent_item.Tag, newTGName)
                Else
                    MessageBox.Show("Group already exists", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else

                ' At root level the root-prefixed name is checked. An existing entry with that key blocks
                ' the add only when its tooltip content is "Group".
                If m_TagTreeViewItems.ContainsKey(m_RootNameGroup & "." & newTGName) = False Then
                    ServiceAddGroup(parent_item, "", newTGName)
                Else
                    If m_TagTreeViewItems(m_RootNameGroup & "." & newTGName).ToolTip IsNot Nothing Then
                        If m_TagTreeViewItems(m_RootNameGroup & "." & newTGName).ToolTip.content = "Group" Then
                            MessageBox.Show("Group already exists", "Cannot add Group", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        Else
                            ServiceAddGroup(parent_item, "", newTGName)
                        End If
                    Else
                        ServiceAddGroup(parent_item, "", newTGName)
                    End If
                End If
            End If

            ' Reached only after the dialog was accepted and the name passed its checks.
            m_TagSelected = False

        End If
    End Sub


    ''' <summary>
    ''' Reads a CSV file into logical records and sends them to the engine, then shows the engine's
    ''' result text. Whether or not an import happens, the toolbars and the default property panel
    ''' are restored afterwards.
    ''' </summary>
    Private Sub ImportCSVTagConfiguration()
        ' An engine service must be selected before a file can be chosen.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.FileName = "" ' Default file name
        dlg.Filter = "CSV Files | *.csv" ' Filter files by extension

        Dim showdialog As Boolean = dlg.ShowDialog

        If (showdialog) Then

            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            LV.Items.Clear()

            Dim file As String = dlg.FileName
            Dim line As String
            Dim streamReader2 As StreamReader
            Dim outStringArray() As String
            Dim xret As New ArrayList
            Dim firstLine As Boolean = False
            Dim HasLastColumn As Boolean = False
            Try
                streamReader2 = New StreamReader(file)

                ' The first line, the header, is always kept as the first record; a header ending
                ' in "Last Column" turns on multi-line record joining.
                line = streamReader2.ReadLine()
                firstLine = True

                xret.Add(line)
                If line.EndsWith("Last Column") Then HasLastColumn = True
                ' In joining mode, physical lines are collected with CRLF between them until one
                ' ends in "Last Column". For example, lines 'A,"x' and 'y",Last Column' become one
                ' record. Without the marker each non-empty line is its own record; an empty
                ' line's CRLF is carried into the next record. Text left unterminated at end of
                ' file is not added.
                While (line IsNot Nothing)
                    Dim cml As String = ""
                    Dim stop_this_loop As Boolean = False

                    While stop_this_loop = False
                        line = streamReader2.ReadLine
                        ' At end of file line is Nothing, which ends both the inner and the outer
                        ' loop.
                        If line Is Nothing Then
                            stop_this_loop = True
                        Else
                            cml &= line
                            If (line.EndsWith("Last Column") Or HasLastColumn = False) AndAlso cml IsNot Nothing AndAlso cml.Length > 0 Then
                                xret.Add(cml)
                                stop_this_loop = True
                            End If
                            cml &= vbCrLf
                        End If
                    End While
                End While
                streamReader2.Close()

            Catch e As Exception
                ' firstLine is still False only when opening the file or reading its first line
                ' threw, such as when another program holds the file open.
                If firstLine = False Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf & "Exception: " & e.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Try
                    streamReader2.Close()
                Catch ex As Exception

                End Try
            End Try

            ' Fewer than two records means only a header or nothing: nothing is sent and no result
            ' is shown, but the reset at the end still runs.
            If xret.Count < 2 Then

            Else
                PromptForSaveChanges = True
                Dim importResult As String
                ' Imports need engine version 128 or later. From 300 with protobuf the packet path
                ' is used; below that the object-array call to SecureWelreZo is used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    Dim up2 As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Dim up As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                    Try

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim ver_user_pass_strings As New Ver_User_Pass_Strings
                            ver_user_pass_strings.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                ver_user_pass_strings.UserName = up.User
                                ver_user_pass_strings.EncryptedPassword = up.PasswordEncrypted
                            Else
                                'Get Rid of User Password Requirement for Base OEM engine.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ver_user_pass_strings.UserName = ""
                                    ver_user_pass_strings.EncryptedPassword = ComputeABAsString(up.User, up.PasswordEncrypted)
                                End If

                            End If

                            ' Records are sent as a string array in file order, header first.
                            ver_user_pass_strings.StringValues = (CType(xret.ToArray(GetType(String)), String()))

                            Dim stream2 As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(stream2, ver_user_pass_strings)
                            Dim buf2 As Byte() = stream2.ToArray()
                            Dim streamFENREVELPacket As New MemoryStream

                            Dim fenrevel As FENREVELPacket = New FENREVELPacket

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenrevel.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenrevel.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevel.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenrevel.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' A local engine at 311 or later gets command 1099, with the payload
                            ' first wrapped by ConfigPack using the ComputeABAsString value and
                            ' BaseInstanceID. Every other case gets command 99 with the plain
                            ' payload.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                fenrevel.CommandNumber = 1099

                                buf2 = CType(ConfigPack(ComputeABAsString(up.User, up.PasswordEncrypted), m_OPCWCF.BaseInstanceID, buf2), Byte())

                            Else
                                fenrevel.CommandNumber = 99
                            End If

                            fenrevel.DataAsBytes = buf2
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(streamFENREVELPacket, fenrevel)
                            Dim buf As Byte() = streamFENREVELPacket.ToArray()

                            Dim SecureByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(buf, up2.User, up2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' The reply is a string array; element 1 is shown as the import
                            ' result.
                            Dim res As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(SecureByte))
                            outStringArray = res
                        Else

                            If m_RemoteSCADAHostNameSelected <> "" Then

                                ' The legacy call nests the operation name and an inner array of
                                ' version, credentials and records; a remote host adds a routing
                                ' prefix with its name ahead of these.
                                outStringArray = CType(ClassByteConvert.FromByte(CType(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImport", New Object() {1, up.User, up.PasswordEncrypted, CType(xret.ToArray(GetType(String)), String())}})), Byte())), String())
                            Else

                                outStringArray = CType(ClassByteConvert.FromByte(CType(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImport", New Object() {1, up.User, up.PasswordEncrypted, CType(xret.ToArray(GetType(String)), String())}})), Byte())), String())
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception during the exchange marks the connection offline;
                        ' outStringArray then stays unset and the result reads "Error Importing
                        ' Tags".
                        SetAsOffline()
                    End Try
                End If

                If outStringArray Is Nothing Then
                    importResult = "Error Importing Tags"
                Else
                    ' For a Tags configuration the cached tag list is cleared under its SyncRoot
                    ' lock, so entries from before the import are dropped before the tree is
                    ' redrawn from the root.
                    If ConfigurationType = ConfigType.Tags Then
                        SyncLock m_AllTagsFromService.SyncRoot
                            m_AllTagsFromService.Clear()
                        End SyncLock
                    End If
                    importResult = outStringArray(1)
                    ShowGroupTags("", Nothing)
                    PromptForSaveChanges = True
                End If
                Dim dlgDI As New dlgDisplayInfo
                CType(dlgDI, Window).Title = "Import Results"

                dlgDI.tbInfo.Text = importResult
                ' The result text is copied to the clipboard only when the dialog returns True.
                If dlgDI.ShowDialog().Value Then
                    Clipboard.SetText(dlgDI.tbInfo.Text)
                End If
            End If
        End If
        ' Runs on every path past the service check, including a cancelled file dialog. It shows
        ' both toolbars, replaces the properties with the defaults for an empty name and rebuilds
        ' the property grid.
        ToolBar1.Visibility = Visibility.Visible
        ToolBar2.Visibility = Visibility.Visible
        If m_Props IsNot Nothing Then m_Props.Clear()

        m_Props = GetDefaultProperties("")

        GridProps.Children.Clear()

        SetUpUIProps()


        'set flag for tag selection
        m_TagSelected = False

    End Sub

    Private Sub RefreshSystemErrors()
        Dim ste As SystemErrorsTreeViewItem = Nothing
        ' Passes a Nothing item variable to SecureGetSystemErrors.
        SecureGetSystemErrors(ste)
    End Sub


    Private Sub CopySystemStatusToClipboard()
        ' Copies the PropValue of the control registered under "All".
        Clipboard.SetText(m_controls("All").Prop.PropValue)
    End Sub

End Class
