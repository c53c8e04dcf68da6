' Deletes alarm logging groups, and loads or saves the alarm logging configuration file on the
' selected engine service, from within PropertyForm. Each action first checks that the service
' connection m_OPCWCF exists. It then sends its request one of two ways: as a protobuf
' FENREVELPacket through SecureFENREVELProtobuf (version 300 and up with UseProtobuf set), or as a
' nested object array through SecureWelreZo. In both forms a selected remote SCADA host name adds
' routing data. Replies are string arrays: element 0 holds the status and element 1 the message
' shown on failure. The shared flags PromptForSaveChanges, m_ApplyChanges and m_NameChanged track
' unsaved edits; deleting sets the save prompt, and a successful load or save clears it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports bcParser
Imports MahApps.Metro.Controls
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports FENREVEL_DriverLibrary
Imports OPCSystemAll
Imports ProtoBuf
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports XamlColorSchemeGenerator
Imports System.Configuration

Partial Class PropertyForm

    Inherits Control


    ''' <summary>
    ''' Removes the selected group first on the server and then from the tree (groups mode) or the
    ''' list. Every early exit comes before any server call or UI change, so a refused or failed
    ''' delete leaves the display as it was.
    ''' </summary>
    Private Sub DeleteAlarmLoggingGroup()
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' In groups mode the selection must be a group item in the tree. An item whose Tag equals
        ' the folder marker is a folder and cannot be deleted here.
        If m_IsGroupsMode Then
            If TV.SelectedItem Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Alarm Logging Group to Delete", "No Alarm Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            Else
                If CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Alarm Logging Group to Delete", "No Alarm Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            End If
        Else
            ' In list mode at least one list item must be selected, but only LV.SelectedItem is
            ' deleted later, so with several selected just that one is removed.
            If LV.SelectedItems.Count < 1 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Alarm Logging Group to Delete", "No Alarm Logging Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
        End If

        ' An enabled Apply button means there are edits not yet applied. Answering Yes drops them,
        ' and any other answer leaves the method untouched.
        If btnApplyChanges.IsEnabled Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' The Apply button is turned off before the delete confirmation, so it stays off even if
        ' the user answers No to the next question.
        btnApplyChanges.IsEnabled = False

        If Xceed.Wpf.Toolkit.MessageBox.Show("Delete Alarm Logging Group", "Delete Selected Alarm Logging Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Dim str As String
            ' The group name sent to the server comes from the tree item's Tag in groups mode, or
            ' from the list item's content text in list mode. In groups mode the same Tag is later
            ' used to remove the name from m_ListOfGroups.
            If m_IsGroupsMode Then
                str = CType(TV.SelectedItem, TreeViewItem).Tag
            Else
                Dim lvi As ListViewItem
                lvi = CType(LV.SelectedItem, ListViewItem)
                str = lvi.Content.Text
            End If
            ' These network credentials go as separate arguments to SecureFENREVELProtobuf. The
            ' user credentials from GetUserAndPassword, by contrast, travel inside the payload.
            Dim networkUserandPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' Below version 195 no request is sent and result is never checked, so the group is
            ' removed only from the local tree or list.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim result() As String = Nothing
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim userandpass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        ' `And` evaluates both sides, which needs m_OPCWCF to be set. The Nothing
                        ' check at the top of the method ensures this.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                            Dim ms_SendVarProto As New MemoryStream
                            Dim mSendVar As New Ver_User_Pass_String
                            mSendVar.Version = 1
                            ' Versions 300 to 310 carry the user and encrypted password inside the
                            ' payload. From 311 on, credentials go in the payload only for a
                            ' remote SCADA host, as an empty user plus the ComputeABAsString
                            ' value. For a local target they are left unset, and only the network
                            ' credentials passed to SecureFENREVELProtobuf go with the call.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                mSendVar.UserName = userandpass.User
                                mSendVar.EncryptedPassword = userandpass.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    mSendVar.UserName = ""
                                    mSendVar.EncryptedPassword = ComputeABAsString(userandpass.User, userandpass.PasswordEncrypted)
                                End If
                            End If
                            ' StringValue carries the group name. The packet is serialized twice:
                            ' first this Ver_User_Pass_String into bytes, then those bytes as
                            ' DataAsBytes inside the FENREVELPacket.
                            mSendVar.StringValue = str
                            Serializer.Serialize(Of Ver_User_Pass_String)(ms_SendVarProto, mSendVar)
                            Dim SendVarProto() As Byte = ms_SendVarProto.ToArray
                            Dim ms_SendPacketProto As New MemoryStream
                            Dim packet As New FENREVELPacket
                            ' Version 2 with LDC mode and host routes the command to the selected
                            ' remote SCADA host. The last argument of SecureFENREVELProtobuf must
                            ' agree with this choice.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                packet.LDCMode = FENREVELPacket.LDCModeEnum.LDCgrDataAtLDC
                                packet.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' CommandNumber picks the server operation for the protobuf path. The
                            ' legacy path names the operation by the string "SecureRemoveAlarmDB"
                            ' instead.
                            packet.CommandNumber = CommandsEnum.RemoveAlarmDB
                            packet.DataAsBytes = SendVarProto
                            Serializer.Serialize(Of FENREVELPacket)(ms_SendPacketProto, packet)
                            Dim SendPacketProto() As Byte = ms_SendPacketProto.ToArray
                            ' The final Boolean is True exactly when a remote SCADA host is
                            ' selected, which matches the V2 packet version chosen above.
                            Dim RetVarProto() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendPacketProto, networkUserandPass.User, networkUserandPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ms As New MemoryStream(RetVarProto)
                            ' The reply is read as String(). Element 0 is compared with "Success"
                            ' and element 1 holds the message shown on failure.
                            result = Serializer.Deserialize(Of String())(ms)
                        Else
                            ' In the legacy object form, a remote host adds the host name and an
                            ' empty string ahead of the command name. Both forms end with the same
                            ' argument array: version, user, encrypted password and group name.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveAlarmDB", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, str}})))
                            Else
                                result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveAlarmDB", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, str}})))
                            End If
                        End If

                    Catch ex As Exception
                        ' Any exception from building, sending or decoding the request lands here
                        ' after SetAsOffline and leaves result as Nothing. That shows the generic
                        ' error below and stops the local removal.
                        SetAsOffline()
                    End Try
                End If
                If result Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Alarm Logging Group", "Alarm Logging Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' A non-Success status shows the server's message from element 1 and keeps the
                    ' group in the tree or list.
                    If result(0) <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(result(1), "Alarm Logging Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If
            End If

            If m_IsGroupsMode Then  ' groups mode
                Dim tvi As TreeViewItem = TV.SelectedItem
                Dim tvip As TreeViewItem
                ' A selected item with no parent cannot be detached, so the group is reported as
                ' not removed from the list. The server-side delete above has already happened at
                ' this point.
                If tvi.Parent Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Alarm Logging Group from List", "Alarm Logging Group Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' A parent of type TreeView means the group sits at the top level and is removed
                ' from TV directly. Otherwise its parent is a folder item.
                If tvi.Parent.GetType Is GetType(TreeView) Then   'parent is a treeview meaning a first level folder
                    TV.Items.Remove(TV.SelectedItem)
                Else   ' parent is a treeview item meaning a child folder
                    tvip = tvi.Parent
                    tvip.Items.Remove(TV.SelectedItem)
                    ' Walks upward and removes each folder left empty, stopping at the first
                    ' ancestor that still has children. For example, in A > B > Group, removing
                    ' Group empties B, so B is removed from A. A is then empty and its parent is
                    ' the TreeView, so A is removed from TV and the loop exits.
                    While tvip.Items.Count = 0  ' if selected child has no children, remove the parent as long as it's not a first level folder
                        Dim tvipc = tvip
                        If tvip.Parent.GetType Is GetType(TreeView) Then  'removing what was a child that became a first level folder with no children so remove it from the treeview, this implies no loop
                            TV.Items.Remove(tvipc)
                            Exit While
                        Else
                            tvip = tvip.Parent 'next iteration of the loop to see if the the parent of the selected child has no children
                            tvip.Items.Remove(tvipc)
                        End If
                    End While
                End If

                ' Keeps m_ListOfGroups in line with the tree. This happens only in groups mode,
                ' and a name not present in the list is ignored.
                If m_ListOfGroups.Contains(str) Then
                    m_ListOfGroups.Remove(str)
                End If
            Else
                ' In list mode just the row at SelectedIndex is removed.
                LV.Items.RemoveAt(LV.SelectedIndex)
            End If
            ' The deletion leaves the configuration file out of date, so a save prompt is raised.
            ' The selection and name-edit state are reset because no group stays selected.
            PromptForSaveChanges = True
            btnAddGroup.IsEnabled = False
            m_LoggingGroupSelected = False
            btnAddGroup.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
            btnApplyChanges.IsEnabled = False
        Else
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Lets the user choose an .AlarmLog file and has the server load it as the alarm logging
    ''' configuration, after warning about unapplied or unsaved edits. The chosen path is sent to
    ''' the server and never opened locally.
    ''' </summary>
    Private Sub LoadAlarmLogConfiguration(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' This local dialog is used only when the version and target rules below do not select the
        ' server-side browser.
        Dim diag As New OpenFileDialog With {
            .FileName = "",
            .Filter = "Alarm Logging Files | *.AlarmLog"
        }
        ' Two separate prompts guard unapplied edits (m_ApplyChanges) and unsaved ones
        ' (PromptForSaveChanges). A No to either ends the method before any server call.
        If m_ApplyChanges Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If

        If PromptForSaveChanges Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' The flags are cleared only after the server reports that the file was loaded.
        Dim LastConfigFilePathString As String = ""
        Dim ConfigFilePath As String = ""

        Dim networkUserandPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Asks the server for the last used configuration path, which seeds whichever file dialog
        ' is shown. Below version 128, or after an exception, the path stays empty and the dialog
        ' opens without a preset name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim ms_SendPacketProto As New MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = FENREVELPacket.LDCModeEnum.LDCgrDataAtLDC
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' This request carries no DataAsBytes payload, and the protobuf reply is a
                    ' single String rather than an array.
                    packet.CommandNumber = CommandsEnum.GetLastUsedAlarmDBConfigurationFilePath
                    Serializer.Serialize(Of FENREVELPacket)(ms_SendPacketProto, packet)
                    Dim SendPacketProto() As Byte = ms_SendPacketProto.ToArray
                    Dim RetVarProto() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendPacketProto, networkUserandPass.User, networkUserandPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ms As New MemoryStream(RetVarProto)
                    LastConfigFilePathString = Serializer.Deserialize(Of String)(ms)
                Else
                    ' The legacy reply is an array, and only its first element is taken as the
                    ' path.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        LastConfigFilePathString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedAlarmDBConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        LastConfigFilePathString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedAlarmDBConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                ' A failure here sets the service offline but does not stop the method, so the
                ' file dialog still opens with an empty starting path.
                SetAsOffline()
            End Try
        End If
        Dim success As Boolean = False
        ' The server's browser is used from version 310, or from 257 when the target is not this
        ' machine (a remote SCADA host, or a node other than "localhost"). For example, 300 on
        ' "localhost" uses the local dialog, and 300 on another node uses the server browser. This
        ' choice reads m_LastSelectedWelreZoVersion, while the protocol choices read
        ' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA.
        If (m_LastSelectedWelreZoVersion >= 310) Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            ' The extension list has one entry, ".AlarmLog", which limits what FormBrowseFile
            ' shows. The False argument here matches the True passed by SaveAlarmLogConfiguration.
            Dim strList() As String
            ReDim strList(0)
            strList(0) = ".AlarmLog"
            Dim fbf As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, LastConfigFilePathString, strList, False, m_IsLinuxOS)
            ' From version 310 the browser is limited to picking files. Between 257 and 309 it
            ' opens without this call.
            If m_LastSelectedWelreZoVersion >= 310 Then
                fbf.BrowseFilesOnly()
            End If
            If fbf.ShowDialog.Value Then
                success = True
                ConfigFilePath = fbf.TextBoxFileName.Text
            End If
        Else
            ' The local dialog starts from the server's last path. A cancelled dialog leaves
            ' success False and nothing is sent.
            diag.FileName = LastConfigFilePathString
            If diag.ShowDialog.Value Then
                success = True
                ConfigFilePath = diag.FileName
            End If
        End If
        If success Then
            Dim result() As String = Nothing
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userandpass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' The credential layout matches DeleteAlarmLoggingGroup: user and encrypted
                    ' password below 311, and from 311 an empty user with ComputeABAsString only
                    ' for a remote host. StringValue carries the chosen file path.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        Dim mSendVar As New Ver_User_Pass_String
                        mSendVar.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            mSendVar.UserName = userandpass.User
                            mSendVar.EncryptedPassword = userandpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                mSendVar.UserName = ""
                                mSendVar.EncryptedPassword = ComputeABAsString(userandpass.User, userandpass.PasswordEncrypted)
                            End If
                        End If
                        mSendVar.StringValue = ConfigFilePath
                        Dim ms_SendVarProto As New MemoryStream
                        Serializer.Serialize(Of Ver_User_Pass_String)(ms_SendVarProto, mSendVar)
                        Dim SendVarProto() As Byte = ms_SendVarProto.ToArray
                        Dim ms_SendPacketProto As New MemoryStream
                        Dim packet As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = FENREVELPacket.LDCModeEnum.LDCgrDataAtLDC
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        packet.CommandNumber = CommandsEnum.LoadAlarmDBConfiguration
                        packet.DataAsBytes = SendVarProto
                        Serializer.Serialize(Of FENREVELPacket)(ms_SendPacketProto, packet)
                        Dim SendPacketProto() As Byte = ms_SendPacketProto.ToArray
                        Dim RetVarProto() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendPacketProto, networkUserandPass.User, networkUserandPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim ms As New MemoryStream(RetVarProto)
                        result = Serializer.Deserialize(Of String())(ms)
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadAlarmDBConfiguration", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, ConfigFilePath}})))
                        Else
                            result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureLoadAlarmDBConfiguration", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, ConfigFilePath}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' Below version 128 no request is sent, so result stays Nothing and this error is
            ' always shown.
            If result Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Loading Alarm Log Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                If result(0) <> "Success" Then
                    ' A "Warning" reply is shown with a warning icon. Any other non-Success status
                    ' is shown as an error.
                    If result(0) = "Warning" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(result(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(result(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
                ' Success and Warning both count as loaded and clear the unsaved-edit flags. Any
                ' other status leaves them set.
                If result(0) = "Success" OrElse result(0) = "Warning" Then
                    PromptForSaveChanges = False
                    m_NameChanged = False
                    m_ApplyChanges = False
                End If
            End If
            ' Runs whenever a reply arrived, whatever its status. It is skipped only when the
            ' dialog was cancelled or no reply was received.
            SecureGetAlarmDBNames()
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose a target path and has the server save the current alarm logging
    ''' configuration there. On success the path is passed to CheckDefaultConfiguration. Unlike
    ''' loading, it asks nothing about unapplied or unsaved edits first.
    ''' </summary>
    Private Sub SaveAlarmLogConfiguration(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim diag As New SaveFileDialog With {
            .FileName = "",
            .Filter = "Alarm Logging Files | *.AlarmLog"
        }
        ' The last used path is fetched exactly as in LoadAlarmLogConfiguration. Below version
        ' 128, or on an exception, it stays empty.
        Dim LastConfigFilePathString As String = ""
        Dim ConfigFilePath As String = ""
        Dim networkUserandPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim ms_SendPacketProto As New MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = FENREVELPacket.LDCModeEnum.LDCgrDataAtLDC
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = CommandsEnum.GetLastUsedAlarmDBConfigurationFilePath
                    Serializer.Serialize(Of FENREVELPacket)(ms_SendPacketProto, packet)
                    Dim SendPacketProto() As Byte = ms_SendPacketProto.ToArray
                    Dim RetVarProto() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendPacketProto, networkUserandPass.User, networkUserandPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ms As New MemoryStream(RetVarProto)
                    LastConfigFilePathString = Serializer.Deserialize(Of String)(ms)
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        LastConfigFilePathString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedAlarmDBConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        LastConfigFilePathString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedAlarmDBConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If
        Dim success As Boolean = False
        ' Uses the same version and target rule as loading to choose between the server browser
        ' and the local SaveFileDialog.
        If (m_LastSelectedWelreZoVersion >= 310) Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim strList() As String
            ReDim strList(0)
            strList(0) = ".AlarmLog"
            ' True puts FormBrowseFile in save mode, where the user may type a new file name.
            Dim fbf As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, LastConfigFilePathString, strList, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                fbf.BrowseFilesOnly()
            End If
            If fbf.ShowDialog.Value Then
                success = True
                ConfigFilePath = fbf.TextBoxFileName.Text
                ' A bare name typed in the browser is joined to the directory shown, using the
                ' browser's own separator. For example, with directory C:\Logs and separator "\",
                ' the name Plant becomes C:\Logs\Plant. Nothing is added when the name already
                ' contains the separator.
                If ConfigFilePath.Contains(fbf.m_OSSepChar) = False Then
                    ConfigFilePath = fbf.TextBoxDirectory.Text & fbf.m_OSSepChar & ConfigFilePath
                End If
            End If
        Else
            diag.FileName = LastConfigFilePathString
            If diag.ShowDialog.Value Then
                success = True
                ConfigFilePath = diag.FileName
            End If
        End If
        If success Then
            ' A path ending in either separator has no file name, so it is rejected before
            ' anything is sent. Both "\" and "/" are checked because the server may use either.
            If ConfigFilePath.EndsWith("\") Or ConfigFilePath.EndsWith("/") Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The extension check ignores case. For example, plant.ALARMLOG is kept as it is,
            ' while plant.txt becomes plant.txt.AlarmLog.
            If ConfigFilePath.ToLower.EndsWith(".alarmlog") = False Then
                ConfigFilePath = ConfigFilePath & ".AlarmLog"
            End If

            Dim result() As String = Nothing
            ' Below version 128 nothing is sent and no message is shown after the dialog. Above
            ' it, the request follows the same protobuf or legacy paths as loading, with the
            ' SaveAlarmDBConfiguration command.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userandpass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        Dim mSendVar As New Ver_User_Pass_String
                        mSendVar.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            mSendVar.UserName = userandpass.User
                            mSendVar.EncryptedPassword = userandpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                mSendVar.UserName = ""
                                mSendVar.EncryptedPassword = ComputeABAsString(userandpass.User, userandpass.PasswordEncrypted)
                            End If
                        End If
                        mSendVar.StringValue = ConfigFilePath
                        Dim ms_SendVarProto As New MemoryStream
                        Serializer.Serialize(Of Ver_User_Pass_String)(ms_SendVarProto, mSendVar)
                        Dim SendVarProto() As Byte = ms_SendVarProto.ToArray
                        Dim ms_SendPacketProto As New MemoryStream
                        Dim packet As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = FENREVELPacket.LDCModeEnum.LDCgrDataAtLDC
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        packet.CommandNumber = CommandsEnum.SaveAlarmDBConfiguration
                        packet.DataAsBytes = SendVarProto
                        Serializer.Serialize(Of FENREVELPacket)(ms_SendPacketProto, packet)
                        Dim SendPacketProto() As Byte = ms_SendPacketProto.ToArray
                        Dim RetVarProto() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendPacketProto, networkUserandPass.User, networkUserandPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim ms As New MemoryStream(RetVarProto)
                        result = Serializer.Deserialize(Of String())(ms)
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveAlarmDBConfiguration", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, ConfigFilePath}})))
                        Else
                            result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveAlarmDBConfiguration", New Object() {1, userandpass.User, userandpass.PasswordEncrypted, ConfigFilePath}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
                ' A Nothing result means no reply arrived, for example after an exception set the
                ' service offline.
                If result Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error Saving Alarm Log Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    If result(0) = "Success" Then
                        PromptForSaveChanges = False
                        ' Only on success is the save prompt cleared, and the saved path is handed
                        ' to CheckDefaultConfiguration together with the alarm database setting
                        ' names. m_ApplyChanges and m_NameChanged are left unchanged.
                        CheckDefaultConfiguration("LoadDefaultAlarmDBConfiguration", "AlarmDBConfigurationFilePath", ConfigFilePath)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(result(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If
        End If


    End Sub

End Class
