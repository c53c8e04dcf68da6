' Deletes alarm notification groups and loads or saves alarm notification configuration files, all
' on the engine service reached through m_OPCWCF. Each request takes one of two forms depending on
' server version. When the version is at least 300 and the connection uses protobuf, a
' Ver_User_Pass_String is nested inside a FENREVELPacket. Otherwise an object array is sent
' through ClassByteConvert and SecureWelreZo, with a remote SCADA host, when one is selected,
' adding routing to either form. Load and save first ask the server for the last used path, then
' show a server-side FormBrowseFile or a local file dialog, then send the chosen path. All three
' share the form's change flags (PromptForSaveChanges, m_ApplyChanges, m_NameChanged) and the
' Apply Changes button, and each reads its reply as a string array whose first element is the
' status.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.ServiceModel
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Variable Declaration"
#End Region

#Region "Alarm Notification Configuration"

    ''' <summary>
    ''' Removes the selected group on the server first and only then from the on-screen list. The
    ''' selection is read from tree TV in groups mode and from list LV otherwise. A server failure
    ''' exits before anything local is touched, so the display still shows the group.
    ''' </summary>
    Private Sub DeleteAlarmNotificationGroup()
        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If (m_IsGroupsMode) Then
            If TV.SelectedItem Is Nothing Then
                MessageBox.Show("Must Select Alarm Notification Group to Delete", "No Alarm Notification Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                MessageBox.Show("Must Select Alarm Notification Group to Delete", "No Alarm Notification Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        Else
            If LV.SelectedItems.Count < 1 Then
                MessageBox.Show("Must Select Alarm Notification Group to Delete", "No Alarm Notification Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        ' An enabled Apply Changes button means there are unapplied edits. Answering No keeps them
        ' and cancels the whole delete.
        If (btnApplyChanges.IsEnabled) Then
            If MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' The button is disabled before the delete confirmation, so declining the delete at the
        ' next prompt still leaves it disabled.
        btnApplyChanges.IsEnabled = False
        If MessageBox.Show("Delete Alarm Notification Group", "Delete Selected Alarm Notification Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
            Exit Sub
        End If

        Dim groupName As String

        If (m_IsGroupsMode) Then
            ' The two modes store the name differently: a tree node keeps it in Tag, a list item
            ' in the Text of its content.
            groupName = CStr(CType(TV.SelectedItem, TreeViewItem).Tag)
        Else
            Dim MySelectedGroupItem As ListViewItem
            MySelectedGroupItem = LV.SelectedItem
            groupName = MySelectedGroupItem.Content.Text
        End If

        ' Two credential sets are in play. user_pass for the network node secures the transport
        ' call, and user_pass2 for the node plus remote host travels inside the request payload.
        Dim user_pass As ClassUserAndPassword
        'Secure Set
        user_pass = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        Dim strReturn As String() = Nothing
        ' Below version 195 no request is sent and the result checks are skipped, so the group is
        ' removed only from the local list.
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195) Then
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                Dim user_pass2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' VB's And evaluates both sides, so UseProtobuf is called even when the
                    ' version is below 300. Both conditions must hold for the protobuf form.
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And (m_OPCWCF.UseProtobuf())) Then
                        Dim serverPasswordStream As New MemoryStream()
                        Dim verUserPassString As New Ver_User_Pass_String
                        verUserPassString.Version = 1
                        ' Credentials are placed by version. Below 311 the user name and encrypted
                        ' password go in separate fields. From 311 with a remote host selected,
                        ' the name is blank and both are combined by ComputeABAsString. From 311
                        ' with no host, neither field is set. Example: version 305 sends them
                        ' separately, while version 320 with a host sends only the combined value.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            verUserPassString.UserName = user_pass2.User
                            verUserPassString.EncryptedPassword = user_pass2.PasswordEncrypted
                        Else
                            'If SCADA is present then User and Password are hashed together
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                verUserPassString.UserName = ""
                                verUserPassString.EncryptedPassword = ABFunctions.ComputeABAsString(user_pass2.User, user_pass2.PasswordEncrypted)
                            End If
                        End If
                        ' StringValue carries the request's argument, here the group name.
                        verUserPassString.StringValue = groupName
                        ' The inner message is serialized on its own first and then embedded as
                        ' DataAsBytes, so the server decodes the packet before its payload.
                        Serializer.Serialize(serverPasswordStream, verUserPassString)
                        Dim barray = serverPasswordStream.ToArray
                        Dim FENREVELPacketStream As New MemoryStream()
                        Dim packet = New FENREVELPacket()
                        ' A non-empty m_RemoteSCADAHostNameSelected makes the packet V2 with
                        ' Remote_Request mode and LDCHost naming the target. Otherwise it is V1
                        ' for the main plugin. Every request in this file repeats this choice.
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        packet.CommandNumber = 249
                        packet.DataAsBytes = barray
                        Serializer.Serialize(FENREVELPacketStream, packet)
                        Dim barrayFENREVEL = FENREVELPacketStream.ToArray
                        ' The last argument is True exactly when a remote host is selected. The
                        ' secured reply bytes deserialize to a string array: element 0 is the
                        ' status and element 1 the message.
                        Dim barrayFENREVELSecured = m_OPCWCF.SecureFENREVELProtobuf(barrayFENREVEL, user_pass.User, user_pass.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        strReturn = Serializer.Deserialize(Of String())(New MemoryStream(barrayFENREVELSecured))
                    Else
                        ' In the legacy form, a selected host prefixes the array with 2, 1, the
                        ' host name and an empty string before the method name, while a local call
                        ' prefixes only 1. The argument array is 1, user, encrypted password,
                        ' group name.
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            strReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveAlarmNotification", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, groupName}})))
                        Else
                            strReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveAlarmNotification", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, groupName}})))
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception while building, sending or decoding the request marks the
                    ' connection offline and leaves strReturn Nothing, so the check below reports
                    ' the failure.
                    SetAsOffline()
                End Try
            End If
            If strReturn Is Nothing Then
                MessageBox.Show("Error in Deleting Alarm Notification Group", "Alarm Notification Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' Any status other than "Success" is shown as an error, using the server's text from
            ' element 1.
            If Not (strReturn(0) = "Success") Then
                MessageBox.Show(strReturn(1), "Alarm Notification Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        If (m_IsGroupsMode) Then
            Dim selectedTreeItem As TreeViewItem = CType(TV.SelectedItem, TreeViewItem)
            ' A node with no Parent can't be taken out of any collection, so the method stops
            ' here, after the server has already removed the group.
            If (selectedTreeItem.Parent Is Nothing) Then
                MessageBox.Show("Error in Deleting Alarm Notification Group from List", "Alarm Notification Group Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            'Delete Selected Alarm Notification Group from List
            If (selectedTreeItem.Parent.GetType Is GetType(TreeView)) Then
                TV.Items.Remove(TV.SelectedItem)
            Else
                Dim selectedParent As TreeViewItem = CType(selectedTreeItem.Parent, TreeViewItem)
                selectedParent.Items.Remove(TV.SelectedItem)
                'Remove any Parent Nodes with Zero Children
                Do While selectedParent.Items.Count = 0
                    Dim selectedParentRemove As TreeViewItem = selectedParent
                    If (selectedParent.Parent.GetType Is GetType(TreeView)) Then
                        TV.Items.Remove(selectedParentRemove)
                        Exit Do
                    Else
                        selectedParent = CType(selectedParent.Parent, TreeViewItem)
                        selectedParent.Items.Remove(selectedParentRemove)
                    End If
                Loop
            End If
            ' m_ListOfGroups mirrors the group names shown in the tree. A name that is absent is
            ' skipped without error.
            If (m_ListOfGroups.Contains(groupName)) Then
                m_ListOfGroups.Remove(groupName)
            End If
        Else
            ' The index comes from SelectedIndex while the name came from SelectedItem. With a
            ' single selection both refer to the same row.
            LV.Items.RemoveAt(LV.SelectedIndex)
        End If

        ' Marks the configuration as changed since the last save, so a later load asks before
        ' discarding it. A successful load or save clears this flag.
        PromptForSaveChanges = True
        btnAddGroup.IsEnabled = False

        ' Clears the selection and edit flags and disables the buttons, so nothing acts on the
        ' group that was just removed.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Loads a configuration file into the server in four steps: fetch the last used path, let the
    ''' user pick a file, send that path, then refresh the names. It first asks separately about
    ''' unapplied changes (m_ApplyChanges) and unsaved ones (PromptForSaveChanges), and either No
    ''' cancels.
    ''' </summary>
    Private Sub LoadAlarmNotificationConfiguration(sender As Object, e As EventArgs)

        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim openFileDialog1 As OpenFileDialog = New OpenFileDialog()
        openFileDialog1.FileName = ""
        ' Filter uses the "label | pattern" form, so only .AlarmNotification files are listed.
        openFileDialog1.Filter = "Alarm Notification Files | *.AlarmNotification"
        If (m_ApplyChanges = True) Then
            If MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        If (PromptForSaveChanges) Then
            If MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' These flags are cleared only after the server reports that the file was loaded.
        Dim Directory As String = ""
        Dim FileNameString As String = ""


        Dim user_pass As ClassUserAndPassword
        'Secure Set
        user_pass = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        ' Below version 128 the path is not requested, so FileNameString stays empty and the
        ' dialog opens with no preset name.
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
            Try
                If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And (m_OPCWCF.UseProtobuf())) Then
                    Dim FENREVELPacketStream As New MemoryStream()
                    Dim packet = New FENREVELPacket()
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 126
                    Serializer.Serialize(FENREVELPacketStream, packet)
                    Dim barrayFENREVEL = FENREVELPacketStream.ToArray
                    Dim barrayFENREVELSecured = m_OPCWCF.SecureFENREVELProtobuf(barrayFENREVEL, user_pass.User, user_pass.PasswordEncrypted, False)
                    ' The protobuf reply here is a single string, while the legacy reply is an
                    ' array whose first element is taken as the path.
                    FileNameString = Serializer.Deserialize(Of String)(New MemoryStream(barrayFENREVELSecured))
                Else
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        FileNameString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedAlarmNotificationConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        FileNameString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedAlarmNotificationConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If

        Dim br As Boolean = False
        ' The server-side browser is used from version 310, or from 257 when the target is not
        ' local (a remote host is selected or the node isn't "localhost"). Otherwise the local
        ' OpenFileDialog is used. Example: version 300 on "localhost" with no host uses the local
        ' dialog, version 300 on another node uses FormBrowseFile, and 310 or above also calls
        ' BrowseFilesOnly.
        If ((m_LastSelectedWelreZoVersion >= 310) Or (((m_LastSelectedWelreZoVersion >= 257) And ((m_RemoteSCADAHostNameSelected <> "") Or (m_SelectedNetworkNode <> "localhost"))))) Then
            Dim FileExtensionArray = {".AlarmNotification"}
            Dim fb2 As FormBrowseFile = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, FileNameString, FileExtensionArray, False, m_IsLinuxOS)
            If (m_LastSelectedWelreZoVersion >= 310) Then
                fb2.BrowseFilesOnly()
            End If
            ' ShowDialog returns a nullable Boolean whose Value is True only on confirmation. br
            ' records that a file was chosen, and on cancel nothing is sent.
            If fb2.ShowDialog().Value = True Then
                br = True
                ' Directory receives the full chosen file name from TextBoxFileName, and that is
                ' what is sent as the path to load.
                Directory = fb2.TextBoxFileName.Text
            End If
        Else
            openFileDialog1.FileName = FileNameString
            If openFileDialog1.ShowDialog().Value = True Then
                br = True
                Directory = openFileDialog1.FileName
            End If
        End If
        Dim results As String() = Nothing
        If br = True Then
            'Load Alarm Notification Configuration
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                Dim user_pass2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And (m_OPCWCF.UseProtobuf())) Then
                        Dim verUserPassString As New Ver_User_Pass_String
                        verUserPassString.Version = 1
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            verUserPassString.UserName = user_pass2.User
                            verUserPassString.EncryptedPassword = user_pass2.PasswordEncrypted
                        Else
                            'If SCADA is present then User and Password are hashed together
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                verUserPassString.UserName = ""
                                verUserPassString.EncryptedPassword = ABFunctions.ComputeABAsString(user_pass2.User, user_pass2.PasswordEncrypted)
                            End If
                        End If
                        ' The chosen path is the request's argument. Credential placement follows
                        ' the same version rules as in the delete request.
                        verUserPassString.StringValue = Directory
                        Dim serverPasswordStream As New MemoryStream()
                        Serializer.Serialize(serverPasswordStream, verUserPassString)
                        Dim barray = serverPasswordStream.ToArray
                        Dim FENREVELPacketStream As New MemoryStream()
                        Dim packet = New FENREVELPacket()
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        packet.CommandNumber = 94
                        packet.DataAsBytes = barray
                        Serializer.Serialize(FENREVELPacketStream, packet)
                        Dim barrayFENREVEL = FENREVELPacketStream.ToArray
                        Dim barrayFENREVELSecured = m_OPCWCF.SecureFENREVELProtobuf(barrayFENREVEL, user_pass.User, user_pass.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        results = Serializer.Deserialize(Of String())(New MemoryStream(barrayFENREVELSecured))
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadAlarmNotificationConfiguration", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, Directory}})))
                        Else
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureLoadAlarmNotificationConfiguration", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, Directory}})))
                        End If
                    End If
                Catch ex As Exception
                    ' On an exception results stays Nothing, which the check below reports as a
                    ' load error. The same happens below version 128, where no request is sent.
                    SetAsOffline()
                End Try
            End If

            If (results Is Nothing) Then
                MessageBox.Show("Error Loading Alarm Notification Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' "Warning" is shown with a warning icon but still counts as loaded, so both it and
            ' "Success" clear the change flags below.
            If (Not (results(0) = "Success")) Then
                If results(0) = "Warning" Then
                    MessageBox.Show(results(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                Else
                    MessageBox.Show(results(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            If results(0) = "Success" OrElse results(0) = "Warning" Then
                PromptForSaveChanges = False
                m_NameChanged = False
                m_ApplyChanges = False
            End If
            ' Names are refreshed after every reply that was not Nothing, errors included, so the
            ' list follows what the server now holds.
            SecureGetAlarmNotificationNames()
        End If

    End Sub

    ''' <summary>
    ''' Saves the server's current configuration to a file in the same sequence as loading. It
    ''' fetches the last used path, lets the user choose a target, normalises the name, and sends
    ''' it. Unlike loading, it does not prompt about unapplied or unsaved changes before running.
    ''' </summary>
    Private Sub SaveAlarmNotificationConfiguration(sender As Object, e As EventArgs)

        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim saveFileDialog1 As New SaveFileDialog()
        saveFileDialog1.FileName = ""
        saveFileDialog1.Filter = "Alarm Notification Files | *.AlarmNotification"

        Dim userDirectory As String = ""
        Dim FilePath As String = ""
        Dim user_pass As ClassUserAndPassword
        'Secure Set
        user_pass = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
            Try
                If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And (m_OPCWCF.UseProtobuf())) Then
                    Dim FENREVELPacketStream As New MemoryStream()
                    Dim packet = New FENREVELPacket()
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 126
                    Serializer.Serialize(FENREVELPacketStream, packet)
                    Dim barrayFENREVEL = FENREVELPacketStream.ToArray
                    Dim barrayFENREVELSecured = m_OPCWCF.SecureFENREVELProtobuf(barrayFENREVEL, user_pass.User, user_pass.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                    userDirectory = Serializer.Deserialize(Of String)(New MemoryStream(barrayFENREVELSecured))
                Else
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        userDirectory = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedAlarmNotificationConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        userDirectory = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedAlarmNotificationConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If
        Dim br As Boolean = False
        If ((m_LastSelectedWelreZoVersion >= 310) Or (((m_LastSelectedWelreZoVersion >= 257) And ((m_RemoteSCADAHostNameSelected <> "") Or (m_SelectedNetworkNode <> "localhost"))))) Then
            Dim FileExtensionArray = {".AlarmNotification"}
            ' This is the same constructor call as in loading, except the seventh argument is True
            ' here.
            Dim fb2 As FormBrowseFile = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, userDirectory, FileExtensionArray, True, m_IsLinuxOS)
            If (m_LastSelectedWelreZoVersion >= 310) Then
                fb2.BrowseFilesOnly()
            End If
            If fb2.ShowDialog().Value = True Then
                br = True
                FilePath = fb2.TextBoxFileName.Text
                ' A typed name without the OS separator is joined to the browser's current
                ' directory. Example: directory "/cfg" with name "alarms" becomes "/cfg/alarms",
                ' and the extension is appended further down.
                If (Not FilePath.Contains(fb2.m_OSSepChar)) Then
                    FilePath = fb2.TextBoxDirectory.Text & fb2.m_OSSepChar & FilePath
                End If
            End If
        Else
            saveFileDialog1.FileName = userDirectory
            If saveFileDialog1.ShowDialog().Value = True Then
                br = True
                FilePath = saveFileDialog1.FileName
            End If
        End If
        Dim results As String() = Nothing
        If br = True Then
            'Save Alarm Notification Configuration
            If FilePath.EndsWith("\") Or FilePath.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The extension check ignores case: "a.ALARMNOTIFICATION" is kept as is, while "a"
            ' becomes "a.AlarmNotification".
            If Not FilePath.ToLower.EndsWith(".alarmnotification") Then
                FilePath = FilePath & ".AlarmNotification"
            End If
            ' Below version 128 no save request is sent and no message appears, because the result
            ' checks sit inside this block.
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                Dim user_pass2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And (m_OPCWCF.UseProtobuf())) Then
                        Dim verUserPassString As New Ver_User_Pass_String
                        verUserPassString.Version = 1
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            verUserPassString.UserName = user_pass2.User
                            verUserPassString.EncryptedPassword = user_pass2.PasswordEncrypted
                        Else
                            'If SCADA is present then User and Password are hashed together
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                verUserPassString.UserName = ""
                                verUserPassString.EncryptedPassword = ABFunctions.ComputeABAsString(user_pass2.User, user_pass2.PasswordEncrypted)
                            End If
                        End If
                        verUserPassString.StringValue = FilePath
                        Dim serverPasswordStream As New MemoryStream()
                        Serializer.Serialize(serverPasswordStream, verUserPassString)
                        Dim barray = serverPasswordStream.ToArray
                        Dim FENREVELPacketStream As New MemoryStream()
                        Dim packet = New FENREVELPacket()
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        packet.CommandNumber = 93
                        packet.DataAsBytes = barray
                        Serializer.Serialize(FENREVELPacketStream, packet)
                        Dim barrayFENREVEL = FENREVELPacketStream.ToArray
                        Dim barrayFENREVELSecured = m_OPCWCF.SecureFENREVELProtobuf(barrayFENREVEL, user_pass.User, user_pass.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        results = Serializer.Deserialize(Of String())(New MemoryStream(barrayFENREVELSecured))
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveAlarmNotificationConfiguration", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, FilePath}})))
                        Else
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveAlarmNotificationConfiguration", New Object() {1, user_pass2.User, user_pass2.PasswordEncrypted, FilePath}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try

                ' Nothing here means the request threw and the connection was marked offline.
                If (results Is Nothing) Then
                    MessageBox.Show("Error Saving Alarm Notification Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Saving has no warning state: only "Success" clears PromptForSaveChanges, and
                ' m_ApplyChanges and m_NameChanged are left as they were.
                If (results(0) = "Success") Then
                    PromptForSaveChanges = False
                    ' Passes the two setting names with the saved path, so the default
                    ' configuration check uses the file just written.
                    CheckDefaultConfiguration("LoadDefaultAlarmNotificationConfiguration", "AlarmNotificationConfigurationFilePath", FilePath)
                Else
                    MessageBox.Show(results(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If


    End Sub

#End Region

End Class
