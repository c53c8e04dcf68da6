' Manages data-logging configuration on the selected engine service: it saves the configuration to
' a chosen file path, adds a named logging group and deletes the selected group. Each operation
' picks its transport from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and UseProtobuf. From
' 300, a protobuf FENREVELPacket (often wrapping a Ver_User_Pass_String) goes through
' SecureFENREVELProtobuf. Otherwise an object array naming a remote method goes through
' SecureWelreZo, with a {2, 1, host, ""} prefix when a remote SCADA host is selected. Replies are
' string arrays with "Success" in element 0 or an error message in element 1, and an exception
' calls SetAsOffline and leaves the result Nothing. After a success, the add and delete paths
' update shared UI state such as PromptForSaveChanges, m_LoggingGroupSelected and the enabled
' state of the buttons.
Imports System.IO
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports ProtoBuf
Imports BeldaTo
Imports Microsoft.Win32
Imports MessageBoxButton = System.Windows.MessageBoxButton
Imports MessageBoxImage = System.Windows.MessageBoxImage
Imports MessageBoxResult = System.Windows.MessageBoxResult

Partial Public Class PropertyForm
    Inherits Control

    ''' <summary>
    ''' It first asks the server (version 128 and up) for the last used configuration path to preset
    ''' the chooser. The user then picks a path in the server-side browser or a local
    ''' SaveFileDialog, the path gets the .DataLog extension if needed, and the save request is
    ''' sent. The save is sent only when the version is 128 or higher; below that, the chooser still
    ''' opens but nothing is saved.
    ''' </summary>
    Private Sub SaveDataLogConfiguration(ByVal sender As Object, ByVal e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim fileDialog As New SaveFileDialog()
            fileDialog.FileName = ""
            fileDialog.Filter = "Data Logging Files | *.DataLog"
            Dim filePath As String = ""
            Dim filePathResult As String = ""
            ' These network-node credentials go on the outer SecureFENREVELProtobuf call; the
            ' payload credentials come separately from GetUserAndPassword further down.
            Dim userPass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' VB "And" does not short-circuit, so UseProtobuf is called on m_OPCWCF even
                    ' when the version is below 300.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                        Dim memStream As New MemoryStream()
                        Dim nopPkt As New FENREVELPacket()

                        'Extra Fields for LDC
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            nopPkt.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            nopPkt.LDCMode = LDC_Handling_Modes.Remote_Request
                            nopPkt.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            nopPkt.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        ' Command 128 carries no payload, and its reply is deserialized as a
                        ' single string that becomes the preset path.
                        nopPkt.CommandNumber = 128

                        Serializer.Serialize(Of FENREVELPacket)(memStream, nopPkt)
                        Dim objAr() As Byte = memStream.ToArray()

                        ' The final argument tells the service whether the request targets a
                        ' remote SCADA host.
                        Dim resultArr As Byte() = m_OPCWCF.SecureFENREVELProtobuf(objAr, userPass.User, userPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim resMem As New MemoryStream(resultArr)
                        filePath = Serializer.Deserialize(Of String)(resMem)

                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        ' In the legacy remote form, the array is {2, 1, host, "", method name,
                        ' arguments}; only the first element of the decoded reply is kept as the
                        ' path.
                        filePath = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedDBConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        filePath = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedDBConfigurationFilePath", New Object() {1}})))(0)
                    End If
                Catch ex As Exception
                    ' On any failure, filePath stays "", so the chooser opens without a preset
                    ' name.
                    SetAsOffline()
                End Try

            End If
            Dim isOK As Boolean = False
            ' The server-side browser is used from 310, or from 257 when the target is remote (a
            ' remote host is set or the node is not "localhost"). Otherwise the local
            ' SaveFileDialog is used. This gate reads m_LastSelectedWelreZoVersion, not the
            ' BaseOrRemoteSCADA value.
            If ((m_LastSelectedWelreZoVersion >= 310) Or ((m_LastSelectedWelreZoVersion >= 257) And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost"))) Then
                Dim formFileExtensions As String() = New String() {".DataLog"}
                ' The browser gets the preset path, the .DataLog filter and m_IsLinuxOS, and it
                ' supplies m_OSSepChar, which is used below to build the final path.
                Dim TransferForm As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, filePath, formFileExtensions, True, m_IsLinuxOS)
                If m_LastSelectedWelreZoVersion >= 310 Then
                    TransferForm.BrowseFilesOnly()
                End If
                If TransferForm.ShowDialog() Then
                    isOK = True
                    filePathResult = TransferForm.TextBoxFileName.Text
                    ' A bare file name is joined to the browsed directory with the target's
                    ' separator. For example, directory "/var/logs" and name "day1" give
                    ' "/var/logs/day1", while a name that already contains the separator is kept
                    ' as typed.
                    If Not filePathResult.Contains(TransferForm.m_OSSepChar) Then
                        filePathResult = TransferForm.TextBoxDirectory.Text & TransferForm.m_OSSepChar & filePathResult
                    End If
                End If
            Else
                ' The local dialog is preset with the path the server reported, or "" if that
                ' lookup failed or was skipped.
                fileDialog.FileName = filePath
                If fileDialog.ShowDialog() Then
                    isOK = True
                    filePathResult = fileDialog.FileName
                End If
            End If
            If isOK Then
                ' A path ending in either separator names only a directory, so the save is
                ' abandoned before any request is sent.
                If (filePathResult.EndsWith("\") = True) Or (filePathResult.EndsWith("/") = True) Then
                    MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                ' The check ignores case, so "run.datalog" is kept. "run" becomes "run.DataLog",
                ' and "run.txt" becomes "run.txt.DataLog".
                If filePathResult.ToLower.EndsWith(".datalog") = False Then
                    filePathResult = filePathResult & ".DataLog"
                End If

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' These credentials belong to the node and remote host pair and are embedded
                    ' in the request payload, unlike userPass, which authenticates the outer call.
                    Dim userPassRemote As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim results As String()
                    Try
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                            Dim v1 As New Ver_User_Pass_String
                            v1.Version = 1
                            ' Credentials inside the payload depend on the version. Below 311, the
                            ' plain user and encrypted password are sent. From 311 with a remote
                            ' host, the user name is empty and the password field carries
                            ' ComputeABAsString of both. From 311 without a remote host, both
                            ' fields stay unset. The outer userPass pair is always passed to
                            ' SecureFENREVELProtobuf.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                v1.UserName = userPassRemote.User
                                v1.EncryptedPassword = userPassRemote.PasswordEncrypted
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                v1.UserName = ""
                                v1.EncryptedPassword = ABFunctions.ComputeABAsString(userPassRemote.User, userPassRemote.PasswordEncrypted)
                            End If

                            ' StringValue carries the full target path chosen above.
                            v1.StringValue = filePathResult
                            Dim v1Stream As New MemoryStream
                            Serializer.Serialize(Of Ver_User_Pass_String)(v1Stream, v1)
                            Dim v1Array() As Byte = v1Stream.ToArray()

                            Dim memStream As New MemoryStream
                            Dim nopPkt As New FENREVELPacket

                            'Extra Fields for LDC
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                nopPkt.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                nopPkt.LDCMode = LDC_Handling_Modes.Remote_Request
                                nopPkt.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                nopPkt.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            ' Command 81 carries the serialized Ver_User_Pass_String as
                            ' DataAsBytes, and the reply is read as a string array.
                            nopPkt.CommandNumber = 81
                            nopPkt.DataAsBytes = v1Array

                            Serializer.Serialize(Of FENREVELPacket)(memStream, nopPkt)
                            Dim objAr() As Byte = memStream.ToArray()

                            Dim resultArr As Byte() = m_OPCWCF.SecureFENREVELProtobuf(objAr, userPass.User, userPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim resMem As New MemoryStream(resultArr)

                            results = Serializer.Deserialize(Of String())(resMem)

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' The legacy SecureSaveDBConfiguration arguments are {1, user,
                            ' encrypted password, path}, with the same layout for the remote and
                            ' local forms.
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveDBConfiguration", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, filePathResult}})))
                        Else
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveDBConfiguration", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, filePathResult}})))
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                    ' results is Nothing when the call threw, because the catch above only calls
                    ' SetAsOffline.
                    If results Is Nothing Then
                        MessageBox.Show("Error Saving Data Log Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        ' On success, PromptForSaveChanges is cleared and the saved path is handed
                        ' to CheckDefaultConfiguration along with the "LoadDefaultDBConfiguration"
                        ' and "DBConfigurationFilePath" keys.
                        If results(0) = "Success" Then
                            PromptForSaveChanges = False
                            CheckDefaultConfiguration("LoadDefaultDBConfiguration", "DBConfigurationFilePath", filePathResult)
                        Else
                            ' On a non-success reply, element 1 is taken as the message shown to
                            ' the user.
                            MessageBox.Show(results(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates a logging group named by the "Name" text box and returns True only after the server
    ''' reports Success and the views have been updated. An empty name is rejected before any
    ''' request is made.
    ''' </summary>
    Private Function AddDBLoggingGroup() As Boolean
        Dim tagName As String = m_controls("Name").GetTextBoxText()
        If tagName = "" Then
            MessageBox.Show("Please Enter a Logging Group Name", "Add Logging Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim results As String()
        Try
            ' isSucess becomes True only when results(0) is "Success", and it gates all of the UI
            ' updates below.
            Dim isSucess As Boolean = False
            Dim userPass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' Below version 128 no request is sent, so results stays Nothing and the "not added"
            ' message is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userPassRemote As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                        Dim v1 As New Ver_User_Pass_String
                        v1.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            v1.UserName = userPassRemote.User
                            v1.EncryptedPassword = userPassRemote.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            v1.UserName = ""
                            v1.EncryptedPassword = ABFunctions.ComputeABAsString(userPassRemote.User, userPassRemote.PasswordEncrypted)
                        End If

                        ' The new group name travels as StringValue, next to the version-dependent
                        ' credentials set just above.
                        v1.StringValue = tagName
                        Dim v1Stream As New MemoryStream
                        Serializer.Serialize(Of Ver_User_Pass_String)(v1Stream, v1)
                        Dim v1Array() As Byte = v1Stream.ToArray()

                        Dim memStream As New MemoryStream
                        Dim nopPkt As New FENREVELPacket

                        'Extra Fields for LDC
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            nopPkt.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            nopPkt.LDCMode = LDC_Handling_Modes.Remote_Request
                            nopPkt.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            nopPkt.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        ' Command 148 is sent for adding a group, and its reply is read as a
                        ' string array like the other commands.
                        nopPkt.CommandNumber = 148
                        nopPkt.DataAsBytes = v1Array

                        Serializer.Serialize(Of FENREVELPacket)(memStream, nopPkt)
                        Dim objAr() As Byte = memStream.ToArray()

                        Dim resultArr As Byte() = m_OPCWCF.SecureFENREVELProtobuf(objAr, userPass.User, userPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim resMem As New MemoryStream(resultArr)

                        results = Serializer.Deserialize(Of String())(resMem)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        ' The legacy SecureAddDB call takes {1, user, encrypted password, name},
                        ' prefixed for a remote host as in the other calls.
                        results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddDB", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, tagName}})))
                    Else
                        results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddDB", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, tagName}})))
                    End If
                Catch ex As Exception
                    ' This inner catch only calls SetAsOffline; errors thrown later, while
                    ' updating the views, reach the outer catch instead.
                    SetAsOffline()
                End Try
            End If
            If results Is Nothing Then
                MessageBox.Show("Logging Group Was Not Added to " & OEM_Engine_Service, "Error Adding Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If results(0) = "Success" Then
                    isSucess = True
                Else
                    MessageBox.Show(results(1), "Error Adding Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If

            If isSucess Then
                ' After a success, the form shows the new group's properties and enables the tag
                ' button. It also records that a group is selected.
                SetProperties(tagName, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded ensures these Click handlers are attached only once;
                ' attaching them again would run each handler once per attachment.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, AddressOf AddDBLoggingGroup
                    AddHandler btnAddGroup.Click, AddressOf DeleteDBLoggingGroup
                    m_TagHandlersAdded = True
                End If
                ' SecureGetDBNames reloads the group list, so the new name exists in TV or LV
                ' before the search below.
                SecureGetDBNames()
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                If m_IsGroupsMode Then
                    ' In groups mode, each root is searched with SearchNode, and the first match
                    ' is scrolled into view and selected. The loop stops at the first root that
                    ' contains a match.
                    For Each oTVItem As TreeViewItem In TV.Items
                        If oTVItem IsNot Nothing Then
                            Dim oFoundTV As List(Of TreeViewItem) = New List(Of TreeViewItem)
                            SearchNode(oTVItem, tagName, oFoundTV)
                            If oFoundTV.Count > 0 Then
                                BringRootIntoView(oFoundTV(0))

                                oFoundTV(0).IsSelected = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' In list mode, the item is matched by its Tag, then the list is focused and
                    ' LVItemSelected is run as if the user had clicked it.
                    For Each oItem As ListViewItem In LV.Items
                        If oItem.Tag = tagName Then
                            LV.SelectedItem = oItem
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()
                End If
                btnAddGroup.IsEnabled = True
                Return True
            End If
        Catch ex As Exception
            ' Any exception not handled by the inner catch is shown with its message, and the
            ' function then returns False.
            MessageBox.Show("Cannot Access " & OEM_Engine_Service & ". Error: " & ex.Message, "Logging Group Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' It deletes the selected logging group on the server, then removes it from the tree or list
    ''' view. The selection is checked first, the user must agree to drop pending edits, and then
    ''' must confirm the delete.
    ''' </summary>
    Private Sub DeleteDBLoggingGroup()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            If m_IsGroupsMode Then
                If TV.SelectedItem Is Nothing Then
                    MessageBox.Show("Must Select Logging Group to Delete", "No Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                ' Items tagged "@#+Folder" are folders, not groups, so they are refused here.
                If CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                    MessageBox.Show("Must Select Logging Group to Delete", "No Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            Else
                If LV.SelectedItems.Count < 1 Then
                    MessageBox.Show("Must Select Logging Group to Delete", "No Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            End If
            ' An enabled Apply Changes button means there are unsaved edits. Only a Yes answer
            ' continues, and it disables the button so the edits are abandoned.
            If btnApplyChanges.IsEnabled = True Then
                Dim messageResult As MessageBoxResult = MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If Not messageResult.Equals(MessageBoxResult.Yes) Then
                    Return
                Else
                    btnApplyChanges.IsEnabled = False
                End If
            End If

            Dim deleteResult As MessageBoxResult = MessageBox.Show("Delete Logging Group", "Delete Selected Logging Group", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If deleteResult = MessageBoxResult.Yes Then
                Dim groupName As String
                ' In groups mode the group name is the TreeViewItem's Tag; in list mode it is the
                ' text of the selected item's Content.
                If m_IsGroupsMode Then
                    groupName = CType(TV.SelectedItem, TreeViewItem).Tag
                Else
                    groupName = CType(LV.SelectedItem, ListViewItem).Content.Text
                End If

                Dim userPass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Dim results As String()
                ' The server is asked to remove the group only from version 195; at lower versions
                ' only the local view is changed. Inside this branch, the 128 check below always
                ' passes.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim userPassRemote As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                                Dim v1 As New Ver_User_Pass_String
                                Dim memStreamUP As New MemoryStream
                                v1.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    v1.UserName = userPassRemote.User
                                    v1.EncryptedPassword = userPassRemote.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    v1.UserName = ""
                                    v1.EncryptedPassword = ABFunctions.ComputeABAsString(userPassRemote.User, userPassRemote.PasswordEncrypted)
                                End If

                                v1.StringValue = groupName
                                Serializer.Serialize(Of Ver_User_Pass_String)(memStreamUP, v1)
                                Dim objArUP() As Byte = memStreamUP.ToArray()

                                Dim memStream As New MemoryStream
                                Dim nopPkt As New FENREVELPacket

                                'Extra Fields for LDC
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    nopPkt.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    nopPkt.LDCMode = LDC_Handling_Modes.Remote_Request
                                    nopPkt.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    nopPkt.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If

                                ' Removal uses the named FENREVELCommands.RemoveDB value, with the
                                ' group name as StringValue in the payload.
                                nopPkt.CommandNumber = FENREVELCommands.RemoveDB
                                nopPkt.DataAsBytes = objArUP

                                Serializer.Serialize(Of FENREVELPacket)(memStream, nopPkt)
                                Dim objAr() As Byte = memStream.ToArray()

                                Dim resultArr As Byte() = m_OPCWCF.SecureFENREVELProtobuf(objAr, userPass.User, userPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim resMem As New MemoryStream(resultArr)

                                results = Serializer.Deserialize(Of String())(resMem)
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy SecureRemoveDB call takes {1, user, encrypted
                                ' password, group name}.
                                results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveDB", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, groupName}})))
                            Else
                                results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveDB", New Object() {1, userPassRemote.User, userPassRemote.PasswordEncrypted, groupName}})))
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try

                    End If
                    ' A Nothing or non-success reply returns before the view is touched, so the
                    ' list is not changed when the server did not remove the group.
                    If results Is Nothing Then
                        MessageBox.Show("Error in Deleting Logging Group", "Logging Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    Else
                        If results(0) <> "Success" Then
                            MessageBox.Show(results(1), "Logging Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                            Return
                        End If
                    End If
                End If

                If m_IsGroupsMode Then
                    Dim itemTV As TreeViewItem = TV.SelectedItem
                    ' An item with no parent cannot be located in the tree, so the deletion stops
                    ' and reports an error.
                    If itemTV.Parent Is Nothing Then
                        MessageBox.Show("Error in Deleting Logging Group from List", "Logging Group Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    Else
                        ' A top-level group is removed straight from TV.Items.
                        If itemTV.Parent.GetType Is GetType(TreeView) Then
                            TV.Items.Remove(TV.SelectedItem)
                        Else
                            ' A nested group is removed from its parent, then each ancestor left
                            ' empty is removed in turn, stopping at the first ancestor that still
                            ' has items or after removing an empty root. For example, with root A,
                            ' folder B and group G, deleting G empties B, so B is removed from A;
                            ' A is then empty and sits under TreeView, so A is removed from TV.
                            Dim pi As TreeViewItem = CType(itemTV.Parent, TreeViewItem)
                            pi.Items.Remove(TV.SelectedItem)
                            While pi.Items.Count = 0
                                Dim tempPI As TreeViewItem = pi
                                If pi.Parent.GetType Is GetType(TreeView) Then
                                    TV.Items.Remove(tempPI)
                                    Exit While
                                Else
                                    pi = CType(pi.Parent, TreeViewItem)
                                    pi.Items.Remove(tempPI)
                                End If
                            End While
                        End If
                    End If
                    ' The name is also dropped from m_ListOfGroups so the cached group names match
                    ' the tree.
                    If m_ListOfGroups.Contains(groupName) Then
                        m_ListOfGroups.Remove(groupName)
                    End If
                Else
                    ' List mode removes the row by SelectedIndex, which the earlier SelectedItems
                    ' check ensured exists.
                    LV.Items.RemoveAt(LV.SelectedIndex)
                End If

                ' A deletion marks the configuration as changed, so saving is prompted later. It
                ' also clears the selection and edit flags and leaves the add and apply buttons
                ' disabled until another group is chosen.
                PromptForSaveChanges = True
                btnAddGroup.IsEnabled = False
                m_LoggingGroupSelected = False
                btnAddGroup.IsEnabled = False
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False

            End If
        End If
    End Sub
End Class
