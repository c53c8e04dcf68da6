' Carries out three user-administration actions for the property form: deleting the selected user,
' importing users from a CSV file and exporting users to one. Each action checks the selection or
' file dialog, then sends a request to the service held in m_OPCWCF. Depending on the version in
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and on UseProtobuf(), the request goes either as a
' protobuf FENREVELPacket through SecureFENREVELProtobuf or as a nested object array through
' SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected sends the request to that remote host
' instead of the main plugin. Replies are string arrays where element 0 is "Success" or an error
' and element 1 holds the message, and any exception during a call sends the form offline through
' SetAsOffline. After a reply, the delete action updates TV or LV, the import action reloads the
' node, and the export action writes a header line followed by the user lines.
Imports ProtoBuf
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Group Events"

    ''' <summary>
    ''' Validates the selection, asks for two confirmations, asks the service to remove the user
    ''' when the version allows it, then removes the entry from the tree or list view and clears the
    ''' form's edit flags.
    ''' </summary>
    Private Sub DeleteUser()

        ' m_OPCWCF is called unconditionally further down through UseProtobuf(),
        ' SecureFENREVELProtobuf and SecureWelreZo, so nothing may run without it.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim GroupName As String

        ' In groups mode the user comes from the TV tree, and items whose Tag is "@#+Folder" are
        ' folders that hold users, so they cannot be deleted. Otherwise the user comes from the LV
        ' list.
        If m_IsGroupsMode Then
            If TV.SelectedItem Is Nothing Then
                MessageBox.Show("Must Select User to Delete", "No User Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            If CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                MessageBox.Show("Must Select User to Delete", "No User Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        Else
            If LV.SelectedItems.Count < 1 Then
                MessageBox.Show("Must Select User to Delete", "No User Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        ' An enabled Apply button means there are unsaved edits, and the user must agree to drop
        ' them. The button is disabled before the delete confirmation, so the pending edits are
        ' discarded even if that confirmation is then declined.
        If btnApplyChanges.IsEnabled = True Then
            Dim msgs2 As MessageBoxResult = MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Not msgs2.Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        btnApplyChanges.IsEnabled = False

        Dim msgsResults2 As MessageBoxResult = MessageBox.Show("DeleteUser", "Delete Selected User", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If Not msgsResults2.Equals(MessageBoxResult.Yes) Then
            Exit Sub
        End If
        Dim SelectedLVItem As ListViewItem
        ' The name sent to the service is the tree item's Tag in groups mode and the list item's
        ' Content.Text otherwise. Content.Text is resolved by late binding on the content object.
        If m_IsGroupsMode Then
            GroupName = CType(TV.SelectedItem, TreeViewItem).Tag
        Else
            SelectedLVItem = New ListViewItem
            SelectedLVItem = LV.SelectedItem
            GroupName = SelectedLVItem.Content.Text
        End If

        ' Below version 195 the service is not contacted, and only the local tree or list entry is
        ' removed.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkLogin As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' P keeps its default of Nothing if the call throws or no request is made, which
            ' routes to the error message below.
            Dim P As String()
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' The protobuf path needs both version 300 or higher and UseProtobuf();
                    ' otherwise the object-array request goes through SecureWelreZo. With And,
                    ' UseProtobuf() is always evaluated, so m_OPCWCF must not be Nothing (checked
                    ' at the top).
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim mstreamUsers = New MemoryStream()
                        ' Credentials in the payload depend on the version. Below 311 the plain
                        ' user and encrypted password are used. At 311 and above with a remote
                        ' host, UserName is blank and EncryptedPassword holds ComputeABAsString of
                        ' both values. At 311 and above on the local node both fields stay empty,
                        ' and the whole payload is wrapped by ConfigPack instead.
                        Dim SUP As New Ver_User_Pass_String
                        SUP.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            SUP.UserName = NetworkUserAndPassword.User
                            SUP.EncryptedPassword = NetworkUserAndPassword.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                SUP.UserName = ""
                                SUP.EncryptedPassword = ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted)
                            End If
                        End If
                        SUP.StringValue = GroupName
                        Serializer.Serialize(mstreamUsers, SUP)
                        Dim SUPToArray As Byte() = mstreamUsers.ToArray
                        Dim mstream = New MemoryStream()
                        Dim ss = New FENREVELPacket
                        ' A remote host needs the V2 packet with LDCMode Remote_Request and the
                        ' host name. The main plugin uses V1.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ss.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            ss.LDCMode = LDC_Handling_Modes.Remote_Request
                            ss.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            ss.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Worked cases: version 305 local gives RemoveUser with the plain
                        ' credentials. Version 312 local gives RemoveUserWithLocalInstance with
                        ' the payload packed using ComputeABAsString and BaseInstanceID(). Version
                        ' 312 remote gives RemoveUser with a blank user and the computed password.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            ss.CommandNumber = FENREVELCommands.RemoveUserWithLocalInstance
                            SUPToArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), SUPToArray)
                        Else
                            ss.CommandNumber = FENREVELCommands.RemoveUser
                        End If
                        ss.DataAsBytes = SUPToArray
                        Serializer.Serialize(Of FENREVELPacket)(mstream, ss)
                        Dim ssToArray As Byte() = mstream.ToArray
                        ' The packet is authenticated with the network login from
                        ' GetNetworkUserAndPassword, which is separate from the per-host
                        ' credentials inside the payload. The last argument is True when a remote
                        ' host is selected, and the reply bytes are read back as a String array.
                        Dim RetPack As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ssToArray, NetworkLogin.User, NetworkLogin.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim memData = New MemoryStream(RetPack)
                        P = Serializer.Deserialize(Of String())(memData)
                    Else
                        ' The object-array form adds {2, 1, host, ""} in front of the method name
                        ' for a remote host and uses {1, name} locally. The arguments are {1,
                        ' user, encrypted password, user to remove}.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            P = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "",
                                                "SecureRemoveUser", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, GroupName}})))
                        Else
                            P = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                                                        "SecureRemoveUser", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, GroupName}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            If P Is Nothing Then
                MessageBox.Show("Error in Deleting User", "Security Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' On failure P(1) is shown as the message, so an error reply must carry at least two
            ' elements.
            If Not P(0) = "Success" Then
                MessageBox.Show(P(1), "User Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        If m_IsGroupsMode Then 'Remove User from Groups List on Property Form
            Dim SelectedTVItem As TreeViewItem
            SelectedTVItem = CType(TV.SelectedItem, TreeViewItem)
            ' A selected item with no parent cannot be located in the tree, so the list is left
            ' unchanged and an error is shown.
            If SelectedTVItem.Parent Is Nothing Then
                MessageBox.Show("Error in Deleting User from List", "User Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf SelectedTVItem.Parent.GetType Is GetType(TreeView) Then 'Item has no parent Folder
                TV.Items.Remove(TV.SelectedItem)
            Else
                ' After the user is removed from its folder, the loop climbs the tree and removes
                ' each folder left empty. It stops at a folder that still has items, or after
                ' removing an empty top-level folder from TV. For example, in Root > A > B > user
                ' where B holds only the user, B is removed from A; if A is then empty and sits
                ' directly in TV, A is removed too.
                Dim ParentTVItem As TreeViewItem
                ParentTVItem = CType(SelectedTVItem.Parent, TreeViewItem)
                ParentTVItem.Items.Remove(TV.SelectedItem)
                Do Until ParentTVItem.Items.Count > 0
                    ' This local TV hides the form's TV field inside the loop, which is why the
                    ' tree itself is reached through Me.TV.
                    Dim TV As TreeViewItem = ParentTVItem
                    If ParentTVItem.Parent.GetType Is GetType(TreeView) Then
                        Me.TV.Items.Remove(TV)
                        Exit Do
                    Else
                        ParentTVItem = CType(ParentTVItem.Parent, TreeViewItem)
                        ParentTVItem.Items.Remove(TV)
                    End If
                Loop
            End If
            ' m_ListOfGroups is kept in step with the tree so the deleted name no longer appears
            ' in it.
            If m_ListOfGroups.Contains(GroupName) Then
                m_ListOfGroups.Remove(GroupName)
            End If
        Else
            ' SelectedIndex gives the first selected row, so only that one row is removed from the
            ' list.
            LV.Items.RemoveAt(LV.SelectedIndex)
        End If

        ' Only services below version 312 make the form prompt to save after a change.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
            PromptForSaveChanges = True
        End If
        ' Clears the selection and edit state so that no apply or add action acts on the entry
        ' that was just removed.
        btnAddGroup.IsEnabled = False
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
    End Sub


    ''' <summary>
    ''' Reads the chosen CSV into an array of lines and sends all of them in one request. On success
    ''' it shows the service's status text and reloads the current node so the lists show the
    ''' imported users.
    ''' </summary>
    Private Sub ImportCSVUserConfiguration()

        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.OpenFileDialog()

        ' Set filter for file extension
        dlg.Filter = "Text documents (.csv)|*.csv"

        Dim FileNameIn As String
        ' ShowDialog returns a nullable Boolean, and Value is True only when the user confirmed a
        ' file.
        If (dlg.ShowDialog().Value = True) Then
            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The save prompt is set as soon as a file is chosen, before the file is read or sent.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
                PromptForSaveChanges = True
            End If

            FileNameIn = dlg.FileName

            Dim UserStrings() As String
            'Import file
            Dim IsValue As Integer = 0
            Dim OpenedFile As Boolean = False
            Dim Reader As StreamReader
            ' The first line is always stored at index 0 as the header, even when it is empty or
            ' Nothing. Only non-empty later lines are appended, so IsValue ends as the index of
            ' the last data line. For example, a header, three users and a trailing blank line
            ' give four elements with IsValue = 3.
            Try
                Reader = New StreamReader(FileNameIn)
                Dim line As String
                line = Reader.ReadLine()
                ReDim Preserve UserStrings(IsValue)
                UserStrings(IsValue) = line
                OpenedFile = True
                Do Until line Is Nothing
                    line = Reader.ReadLine()
                    If Not line Is Nothing Then
                        If line.Length > 0 Then
                            IsValue = IsValue + 1
                            ReDim Preserve UserStrings(IsValue)
                            UserStrings(IsValue) = line
                        End If
                    End If
                Loop
                Reader.Close()
            Catch ex As Exception
                ' OpenedFile is still False only if opening or reading the first line failed,
                ' which is the case the locked-file message describes. Reader may be Nothing, so
                ' it is closed inside its own Try. A failure after some lines were read keeps the
                ' lines already collected.
                If OpenedFile = False Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbNewLine & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Try : Reader.Close() : Catch exd As Exception : End Try
            End Try
            ' IsValue below 1 means the file had no data lines after the header, including an
            ' empty file, so nothing is sent.
            If IsValue < 1 Then Exit Sub

            Dim P As String()
            ' Below version 128 no request is made, P stays Nothing, and the import error message
            ' is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim NetworkLogin As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim mstreamUsers = New MemoryStream()
                        Dim Fail As Boolean = False
                        ' Versions 303 to 310 send Ver_User_Pass_Strings_with_Encryption, with the
                        ' lines set through SetStrings. Versions 311 and above, and versions below
                        ' 303, send Ver_User_Pass_Strings with the raw array. Credential handling
                        ' follows the same version rules as the delete request.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                Dim SUPES As New Ver_User_Pass_Strings_with_Encryption
                                SUPES.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    SUPES.UserName = NetworkUserAndPassword.User
                                    SUPES.EncryptedPassword = NetworkUserAndPassword.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        Fail = True
                                        P = {"Error", "Remote user configuration is not supported over Live Data Cloud"}
                                    End If
                                End If
                                SUPES.SetStrings(UserStrings)
                                Serializer.Serialize(mstreamUsers, SUPES)
                            Else
                                Dim SUP As New Ver_User_Pass_Strings
                                SUP.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    SUP.UserName = NetworkUserAndPassword.User
                                    SUP.EncryptedPassword = NetworkUserAndPassword.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        SUP.UserName = ""
                                        SUP.EncryptedPassword = ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted)
                                    End If
                                End If
                                SUP.StringValues = UserStrings
                                Serializer.Serialize(mstreamUsers, SUP)
                            End If
                        Else
                            Dim SUP As New Ver_User_Pass_Strings
                            SUP.Version = 1
                            SUP.UserName = NetworkUserAndPassword.User
                            SUP.EncryptedPassword = NetworkUserAndPassword.PasswordEncrypted
                            SUP.StringValues = UserStrings
                            Serializer.Serialize(mstreamUsers, SUP)
                        End If
                        ' When Fail is set, P already holds an error reply and no packet is sent.
                        If Not Fail Then
                            Dim SUPToArray As Byte() = mstreamUsers.ToArray
                            Dim mstream = New MemoryStream()
                            Dim ss = New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ss.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ss.LDCMode = LDC_Handling_Modes.Remote_Request
                                ss.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                ss.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command numbers by case: 1147 with a ConfigPack-wrapped payload for
                            ' local 311 and above; 385 for 303 to 310; 147 for everything else.
                            ' For example, 305 remote gives 385, 312 remote gives 147, and 301
                            ' local gives 147.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                ss.CommandNumber = 1147
                                SUPToArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), SUPToArray)
                            Else
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 AndAlso m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    ss.CommandNumber = 385
                                Else
                                    ss.CommandNumber = 147
                                End If
                            End If
                            ss.DataAsBytes = SUPToArray
                            Serializer.Serialize(Of FENREVELPacket)(mstream, ss)
                            Dim ssToArray As Byte() = mstream.ToArray
                            Dim RetPack As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ssToArray, NetworkLogin.User, NetworkLogin.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim memData = New MemoryStream(RetPack)
                            P = Serializer.Deserialize(Of String())(memData)
                        End If
                    Else
                        ' The object-array form passes the whole UserStrings array, header
                        ' included, as the fourth argument.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            P = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "",
                                                "SecureCSVImportUsers", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, UserStrings}})))
                        Else
                            P = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                                                        "SecureCSVImportUsers", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, UserStrings}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            If P Is Nothing Then
                MessageBox.Show("Error Importing User Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' After a successful import the current source is reloaded: the remote host when
            ' LDCIsSelected, otherwise the network node. The save prompt is then set again for
            ' versions below 312.
            If P(0) = "Success" Then
                MessageBox.Show(P(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                If LDCIsSelected Then
                    SelectRemoteSCADAHost()
                Else
                    SelectNetworkNode(False, False, "", "")
                End If
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
                    PromptForSaveChanges = True
                End If
            Else
                MessageBox.Show(P(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes two requests: first the CSV header line, then the user lines. The header is written
    ''' only when it is non-empty, and the users are written only when there is a header, so the
    ''' file keeps the header-first layout that the import action reads.
    ''' </summary>
    Private Sub ExportCSVUserConfiguration()

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "Text documents (.csv)|*.csv"
        dlg.FileName = ""
        Dim Writer As StreamWriter
        Dim Method As String
        Dim FileNameOut As String
        ' Method starts empty, so if the header request is skipped or fails, no file is created.
        If (dlg.ShowDialog().Value = True) Then
            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Try
                Method = ""
                FileNameOut = dlg.FileName


                'Send command to get Method back.
                Dim NetworkLogin2 As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                ' The header request is command 145 with no DataAsBytes and only the network
                ' login, and its reply is read as a single String. The object-array form calls
                ' "CSVUserHeaderString" and takes element 0 of the reply.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim mstream0 = New MemoryStream()
                            Dim ss0 = New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ss0.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ss0.LDCMode = LDC_Handling_Modes.Remote_Request
                                ss0.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                ss0.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ss0.CommandNumber = 145
                            Serializer.Serialize(Of FENREVELPacket)(mstream0, ss0)
                            Dim ss0ToArray As Byte() = mstream0.ToArray
                            Dim RetPack0 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ss0ToArray, NetworkLogin2.User, NetworkLogin2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim memData0 = New MemoryStream(RetPack0)
                            Method = Serializer.Deserialize(Of String)(memData0)
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Method = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "",
                                                "CSVUserHeaderString", New Object() {1}})))(0)
                            Else
                                Method = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                "CSVUserHeaderString", New Object() {1}})))(0)
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If

                ' A StreamWriter built from a path overwrites any existing file, and it is created
                ' only once a non-empty header has arrived.
                If Method <> "" Then 'Write to file
                    Writer = New StreamWriter(FileNameOut)
                    Writer.WriteLine(Method)
                End If

                Dim UserStrings() As String
                Dim UsersToWrite() As String

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim NetworkUserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            ' The request version is 2 from service version 303 and 1 below that.
                            ' The credential fields follow the same rules as the delete and import
                            ' payloads, and the payload goes out as command 146.
                            Dim VerUser As New Ver_User_Pass
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                                VerUser.Version = 2
                            Else
                                VerUser.Version = 1
                            End If
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                VerUser.UserName = NetworkUserAndPassword.User
                                VerUser.EncryptedPassword = NetworkUserAndPassword.PasswordEncrypted

                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    VerUser.UserName = ""
                                    VerUser.EncryptedPassword = ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            Dim mstreamUser = New MemoryStream()
                            Serializer.Serialize(mstreamUser, VerUser)
                            Dim mstream0 = New MemoryStream()
                            Dim ss0 = New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ss0.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ss0.LDCMode = LDC_Handling_Modes.Remote_Request
                                ss0.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                ss0.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ss0.CommandNumber = 146
                            ss0.DataAsBytes = mstreamUser.ToArray
                            Serializer.Serialize(Of FENREVELPacket)(mstream0, ss0)
                            Dim ss0ToArray As Byte() = mstream0.ToArray
                            Dim RetPack0 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ss0ToArray, NetworkLogin2.User, NetworkLogin2.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            ' From version 311, a remote host produces a local error reply even
                            ' though the request was already sent. On the local node, the reply is
                            ' unpacked with ConfigUnPack, using ComputeABAsString and
                            ' BaseInstanceID(), before it is read. Any failure while unpacking or
                            ' reading gives the "Invalid security access." reply.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim InsID As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    UserStrings = {"Error", "Cannot obtain users over Live Data Cloud."}
                                Else
                                    InsID = m_OPCWCF.BaseInstanceID()
                                    Try
                                        RetPack0 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted), InsID, RetPack0)
                                        Dim mstype = New MemoryStream(RetPack0)
                                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                                            Dim SES As Strings_with_Encryption = Serializer.Deserialize(Of Strings_with_Encryption)(mstype)
                                            UserStrings = SES.GetStrings
                                        Else
                                            UserStrings = Serializer.Deserialize(Of String())(mstype)
                                        End If
                                    Catch ex As Exception
                                        UserStrings = {"Error", "Invalid security access."}
                                    End Try
                                End If
                            Else
                                ' Below version 311 the reply bytes are read directly: as
                                ' Strings_with_Encryption through GetStrings from version 303, and
                                ' as a plain String array below that.
                                Dim mstype = New MemoryStream(RetPack0)
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                                    Dim SES As Strings_with_Encryption = Serializer.Deserialize(Of Strings_with_Encryption)(mstype)
                                    UserStrings = SES.GetStrings
                                Else
                                    UserStrings = Serializer.Deserialize(Of String())(mstype)
                                End If
                            End If

                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                UserStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "",
                                                "SecureGetCSVUserStrings", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted}})))
                            Else
                                UserStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                "SecureGetCSVUserStrings", New Object() {1, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try

                End If
                If UserStrings Is Nothing Then
                    MessageBox.Show("Error obtaining Users for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf UserStrings(0) = "Success" Then
                    ' Element 0 ("Success") is dropped. Count is the upper bound, so UsersToWrite
                    ' gets one fewer element than the reply. For example, {"Success","a","b"}
                    ' gives Count = 1 and writes a and b. A reply of just {"Success"} gives an
                    ' empty array, so nothing is written.
                    Dim Count As Integer = UserStrings.GetLength(0) - 2
                    ReDim UsersToWrite(Count)
                    For i = 1 To UserStrings.GetLength(0) - 1
                        UsersToWrite(i - 1) = UserStrings(i)
                    Next
                Else
                    MessageBox.Show(UserStrings(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' Without the header there is no file, and the users are not written: an import
                ' takes the first line as the header.
                If Not UsersToWrite Is Nothing AndAlso Writer Is Nothing Then
                    MessageBox.Show("Error obtaining Users Header for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf Not UsersToWrite Is Nothing Then
                    For Each thing As String In UsersToWrite
                        Writer.WriteLine(thing)
                    Next
                End If

                ' Writer is Nothing when no header arrived, so it is closed only if it was
                ' created.
                If Writer IsNot Nothing Then Writer.Close()
            Catch ex As Exception
                ' Catches failures outside the inner request blocks, such as creating or writing
                ' the file. The writer may not exist yet, so it is closed inside its own Try.
                MessageBox.Show("Error obtaining Users for Export" & vbNewLine & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Try : Writer.Close() : Catch exd As Exception : End Try
            End Try
        End If
    End Sub

#End Region


End Class
