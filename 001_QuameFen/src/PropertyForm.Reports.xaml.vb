' Deletes a report group and loads a report configuration file on the engine service held in
' m_OPCWCF, then updates the local tree or list to match. Both methods build their requests the
' same way. The selected version and m_OPCWCF.UseProtobuf choose between a protobuf FENREVELPacket
' and the legacy SecureWelreZo object array, and the packet's version and LDC fields depend on
' whether a remote SCADA host is selected. The reply is a string array whose first element is a
' status. An exception during the exchange calls SetAsOffline and leaves the result Nothing, which
' each method reports as an error. The change flags PromptForSaveChanges, m_NameChanged,
' m_ApplyChanges and btnApplyChanges are shared with the rest of the form, checked before acting
' and rewritten afterwards.
Imports System.Windows.Threading
Imports System.ServiceModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Windows
Imports System.Windows.Controls
Imports QuameFen.ModuleNetworkConnect
Imports protobuf
Partial Public Class PropertyForm
	Inherits System.Windows.Controls.Control


#Region "Data Members"

#End Region 'Data Members


	''' <summary>
	''' Removes the selected report group from the service and then from the UI. The group name is
	''' the Tag of the TV item in groups mode, or the Text of the LV item's content otherwise.
	''' </summary>
	Private Sub DeleteReportGroup()
		If m_OPCWCF Is Nothing Then
			Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
			Exit Sub
		End If
		If m_IsGroupsMode Then
			If TV.SelectedItem Is Nothing Then
				Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Report Group to Delete", "No Report Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
			' Folder nodes carry this tag and cannot be deleted. For any other node the Tag itself
			' is later sent as the group name.
			If DirectCast(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
				Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Report Group to Delete", "No Report Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
		Else
			'Have a ListView
			If LV.SelectedItems.Count < 1 Then
				'No Selected Item
				Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Report Group to Delete", "No Report Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
		End If
		' An enabled Apply Changes button means there are unapplied edits. Answering Yes here
		' accepts discarding them.
		If btnApplyChanges.IsEnabled Then
			'Apply Changes button is still available, there is a change that has not been applied.
			Dim result As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
			'Process message box results
			If Not result.Equals(MessageBoxResult.Yes) Then
				' User selected No, current changes are not aborted.
				Exit Sub
			End If
		End If
		' The button is disabled before the delete confirmation, so answering No on the next
		' prompt still leaves the pending edits discarded.
		btnApplyChanges.IsEnabled = False
		Dim result2 As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("Delete Report Group", "Delete Selected Report Group", MessageBoxButton.YesNo, MessageBoxImage.Question)
		'Process message box results
		If Not result2.Equals(MessageBoxResult.Yes) Then
			' User selected No, report group not deleted.
			Exit Sub
		End If
		' These network credentials authenticate the channel call itself, while User_Pass below
		' goes inside the request payload.
		Dim NetworkUserPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
		Dim OPCServerToDelete As String
		If m_IsGroupsMode Then
			OPCServerToDelete = DirectCast(TV.SelectedItem, TreeViewItem).Tag
		Else
			Dim ListBoxIbj As ListViewItem
			ListBoxIbj = DirectCast(LV.SelectedItem, ListViewItem)
			' Content is accessed late-bound, so it must be an object with a Text property or this
			' line throws at run time.
			OPCServerToDelete = ListBoxIbj.Content.Text
		End If
		Dim RetArray() As String
		' Below 195 the server exchange and its result checks are skipped entirely, and execution
		' goes straight to removing the item locally.
		If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
			If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
				Dim User_Pass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
				Try

					' The protobuf path is used only when the version is at least 300 and the
					' service reports UseProtobuf. Anything else falls to the legacy object-array
					' call.
					If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
						Dim MSCriteria As New MemoryStream


						Dim StringCriteria As Byte()
						' From 314 on, the criteria carry a second string: the contents of
						' instance.guid next to the executable, read as UTF-8. If the file cannot
						' be read, an empty string is sent instead.
						If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
							Dim InstanceGUID As String = ""
							Try
								Dim guidbytes() As Byte = System.IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
								InstanceGUID = System.Text.Encoding.UTF8.GetString(guidbytes)
							Catch ex As Exception
								'Maybe no guid file yet on the file system
							End Try

							Dim user_pass_string_string_version As New Ver_User_Pass_String_String
							user_pass_string_string_version.Version = 1
							' For a remote host the user name is blanked and the password field
							' carries ComputeABAsString of user and encrypted password. For a
							' local host neither field is set in this branch.
							If m_RemoteSCADAHostNameSelected <> "" Then
								user_pass_string_string_version.UserName = "" 'There is no UserName for the remote SCADA host's WelreZo version
								user_pass_string_string_version.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted) 'Use the same AB Encryption apprach that was used to encrypt the first time
							End If
							user_pass_string_string_version.StringValue1 = OPCServerToDelete
							user_pass_string_string_version.StringValue2 = InstanceGUID
							ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String_String)(MSCriteria, user_pass_string_string_version)
						Else
							Dim user_pass_string_version As New Ver_User_Pass_String
							user_pass_string_version.Version = 1
							' Below 311 the raw user name and encrypted password are sent. From
							' 311 they are filled only for a remote host. Example: version 305 on
							' a local host sends both; version 312 on a local host leaves both
							' unset.
							If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
								user_pass_string_version.UserName = User_Pass.User
								user_pass_string_version.EncryptedPassword = User_Pass.PasswordEncrypted
							Else
								If m_RemoteSCADAHostNameSelected <> "" Then
									user_pass_string_version.UserName = "" 'There is no UserName for the remote SCADA host's WelreZo version
									user_pass_string_version.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted) 'Use the same AB Encryption apprach that was used to encrypt the first time
								End If
							End If
							user_pass_string_version.StringValue = OPCServerToDelete
							ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(MSCriteria, user_pass_string_version)
						End If
						' The serialized criteria become the packet's DataAsBytes, so the service
						' decodes two protobuf layers: the packet, then the criteria inside it.
						StringCriteria = MSCriteria.ToArray

						Dim MSProtobufPacket As New MemoryStream
						Dim Packet As New FENREVELPacket
						' Selecting a remote host switches to a version 2 packet carrying the LDC
						' mode and host name. Otherwise a version 1 packet is sent with the LDC
						' fields left at their defaults.
						If m_RemoteSCADAHostNameSelected <> "" Then
							Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'Send version 2 for Remote SCADA
							Packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Set as Remote SCADA
							Packet.LDCHost = m_RemoteSCADAHostNameSelected
						Else
							Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
						End If
						Packet.CommandNumber = FENREVELCommands.RemoveReport
						Packet.DataAsBytes = StringCriteria
						ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MSProtobufPacket, Packet)
						Dim ProtobufPacketBytes() As Byte = MSProtobufPacket.ToArray
						' The last argument tells the service whether the request targets a remote
						' host. The reply bytes are deserialized as a string array.
						Dim SecureProtobufResults() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ProtobufPacketBytes, NetworkUserPassword.User, NetworkUserPassword.PasswordEncrypted, CBool(m_RemoteSCADAHostNameSelected <> ""))
						RetArray = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(SecureProtobufResults))
					Else
						'Backwards Compatibility for Legacy WelreZo instances
						If m_RemoteSCADAHostNameSelected <> "" Then
							' In the legacy layout, remote requests prefix the method name with
							' {2, 1, host, ""} and local ones with {1}. The inner array holds {1,
							' user, encrypted password, group name}.
							RetArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveReport", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, OPCServerToDelete}})))
						Else
							RetArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveReport", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, OPCServerToDelete}})))
						End If

					End If

				Catch ex As System.Exception
					' Any failure in building, sending or decoding lands here. RetArray stays
					' Nothing and is reported as an error just below.
					SetAsOffline()
				End Try
			End If
			If RetArray Is Nothing Then
				'Command did not complete, display message, return
				Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Report Group", "Report Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
			' Any status other than "Success" is expected to carry its message in the second
			' element.
			If Not RetArray(0) = "Success" Then
				'Command did not complete, display message, return
				Xceed.Wpf.Toolkit.MessageBox.Show(RetArray(1), "Report Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
		End If
		'Success, Report group removed from Local and Remote OEM Service Engine
		If m_IsGroupsMode Then
			Dim DeletedTreeViewItem As TreeViewItem = TV.SelectedItem
			' A selected item with no parent cannot be removed from either collection, so the
			' method stops here and the flags are left unchanged.
			If DeletedTreeViewItem.Parent Is Nothing Then
				'Should not happen
				Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Report Group from List", "Report Group Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
			' A top-level item is removed from TV directly. A nested one is removed from its
			' parent, and the loop then walks upward removing each ancestor left empty, ending
			' when an emptied top-level item is removed from TV. Example: deleting the only group
			' in folder B, itself the only child of top-level folder A, removes the group, then B
			' from A, then A from TV.
			If DeletedTreeViewItem.Parent.GetType Is GetType(System.Windows.Controls.TreeView) Then
				TV.Items.Remove(TV.SelectedItem)
			Else
				Dim ParentTreeViewItem As TreeViewItem = DirectCast(DeletedTreeViewItem.Parent, System.Windows.Controls.TreeViewItem)
				ParentTreeViewItem.Items.Remove(TV.SelectedItem)
				While ParentTreeViewItem.Items.Count = 0
					Dim tempTreeViewItem As System.Windows.Controls.TreeViewItem = ParentTreeViewItem
					If ParentTreeViewItem.Parent.GetType Is GetType(System.Windows.Controls.TreeView) Then
						TV.Items.Remove(tempTreeViewItem)
						Exit While
					End If
					ParentTreeViewItem = DirectCast(ParentTreeViewItem.Parent, System.Windows.Controls.TreeViewItem)
					ParentTreeViewItem.Items.Remove(tempTreeViewItem)
				End While
			End If
			' m_ListOfGroups is kept in step only in groups mode.
			If m_ListOfGroups.Contains(OPCServerToDelete) Then m_ListOfGroups.Remove(OPCServerToDelete)
		Else
			' RemoveAt uses SelectedIndex, the same first selected item whose text was sent to the
			' service.
			LV.Items.RemoveAt(LV.SelectedIndex)
		End If
		'Common parts for delete group
		PromptForSaveChanges = True
		' PromptForSaveChanges marks the configuration as unsaved, so a later load asks before
		' discarding it. The add button and logging-group selection are cleared because the
		' selected item no longer exists.
		btnAddGroup.IsEnabled = False

		m_LoggingGroupSelected = False

		btnAddGroup.IsEnabled = False
		m_NameChanged = False
		m_ApplyChanges = False

		btnApplyChanges.IsEnabled = False
	End Sub

	''' <summary>
	''' Asks the service for the last used configuration path and lets the user pick a .Reports
	''' file, either through the server-side browser or a local dialog. It then sends that path to
	''' the service and refreshes the report names from the reply.
	''' </summary>
	Private Sub LoadReportConfiguration(sender As Object, e As EventArgs)
		If m_OPCWCF Is Nothing Then
			Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
			Exit Sub
		End If
		Dim myOpenFileDialog As New Microsoft.Win32.OpenFileDialog()

		myOpenFileDialog.FileName = ""
		myOpenFileDialog.Filter = "Report Files | *.Reports"
		' Unapplied edits (m_ApplyChanges) and unsaved ones (PromptForSaveChanges) each get their
		' own confirmation. Declining either aborts before any request is sent.
		If m_ApplyChanges Then
			Dim result As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question)
			'Process message box results
			If Not result.Equals(MessageBoxResult.Yes) Then
				' User selected No, current changes are not aborted.
				Exit Sub
			End If
		End If
		If PromptForSaveChanges Then
			Dim result As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
			'Process message box results
			If Not result.Equals(MessageBoxResult.Yes) Then
				' User selected No, current changes are not aborted.
				Exit Sub
			End If
		End If
		' The change flags are cleared only after the server reports that the file was loaded.

		Dim LastReportConfigurationFilePath As String = ""
		Dim NewReportsFilePath As String = ""
		Dim MostRecentsNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
		' The last path is fetched with command 120 and no criteria payload. Below 128, or after a
		' failure, the path stays empty and the file picker opens without a preset name.
		If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
			Try
				If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
					Dim MSProtobufPacket As New MemoryStream
					Dim Packet As New FENREVELPacket
					If m_RemoteSCADAHostNameSelected <> "" Then
						Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'Send version 2 for Remote SCADA
						Packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Set as Remote SCADA
						Packet.LDCHost = m_RemoteSCADAHostNameSelected
					Else
						Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
					End If
					Packet.CommandNumber = 120
					ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MSProtobufPacket, Packet)
					Dim ProtobufPacketBytes() As Byte = MSProtobufPacket.ToArray
					Dim SecureProtobufResults() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ProtobufPacketBytes, MostRecentsNetworkUserAndPassword.User, MostRecentsNetworkUserAndPassword.PasswordEncrypted, CBool(m_RemoteSCADAHostNameSelected <> ""))
					LastReportConfigurationFilePath = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(SecureProtobufResults))
				Else
					'Backwards Compatibility for Legacy WelreZo instances
					If m_RemoteSCADAHostNameSelected <> "" Then
						' Only the first element of the legacy reply is used as the path.
						LastReportConfigurationFilePath = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedReportConfigurationFilePath", New Object() {1}})))(0)
					Else
						LastReportConfigurationFilePath = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedReportConfigurationFilePath", New Object() {1}})))(0)
					End If
				End If
			Catch ex As System.Exception
				SetAsOffline()
			End Try
		End If
		Dim Proceed As Boolean = False
		' This test reads m_LastSelectedWelreZoVersion rather than the base-or-remote value used
		' elsewhere. Example: version 300 on node "localhost" with no remote host gets the local
		' OpenFileDialog, while version 300 on another node gets FormBrowseFile.
		If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
			Dim KeyExtensionArray As String() = {".Reports"}
			Dim FBF As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, LastReportConfigurationFilePath, KeyExtensionArray, False, m_IsLinuxOS)
			' Only from 310 is the server-side browser restricted to selecting files.
			If m_LastSelectedWelreZoVersion >= 310 Then
				FBF.BrowseFilesOnly() 'User is browsing for .Reports file.
			End If
			If FBF.ShowDialog Then
				Proceed = True
				NewReportsFilePath = FBF.TextBoxFileName.Text
			End If
		Else
			' The local dialog starts at the last path. A cancelled dialog leaves Proceed False,
			' so nothing is sent.
			myOpenFileDialog.FileName = LastReportConfigurationFilePath
			If myOpenFileDialog.ShowDialog() Then
				Proceed = True
				NewReportsFilePath = myOpenFileDialog.FileName
			End If
		End If
		If Proceed Then
			Dim RetArray() As String
			If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
				Dim User_Pass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
				Try
					If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
						Dim MSCriteria As New MemoryStream
						Dim StringCriteria As Byte()
						' The criteria are built exactly as in DeleteReportGroup, with the chosen
						' file path in place of the group name. Command 96 then carries them.
						If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
							Dim InstanceGUID As String = ""
							Try
								Dim guidbytes() As Byte = System.IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
								InstanceGUID = System.Text.Encoding.UTF8.GetString(guidbytes)
							Catch ex As Exception
								'Maybe no guid file yet on the file system
							End Try

							Dim user_pass_string_string_version As New Ver_User_Pass_String_String
							user_pass_string_string_version.Version = 1
							If m_RemoteSCADAHostNameSelected <> "" Then
								user_pass_string_string_version.UserName = "" 'There is no UserName for the remote SCADA host's WelreZo version
								user_pass_string_string_version.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted) 'Use the same AB Encryption apprach that was used to encrypt the first time
							End If
							user_pass_string_string_version.StringValue1 = NewReportsFilePath
							user_pass_string_string_version.StringValue2 = InstanceGUID
							ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String_String)(MSCriteria, user_pass_string_string_version)
						Else
							Dim user_pass_string_version As New Ver_User_Pass_String
							user_pass_string_version.Version = 1
							If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
								user_pass_string_version.UserName = User_Pass.User
								user_pass_string_version.EncryptedPassword = User_Pass.PasswordEncrypted
							Else
								If m_RemoteSCADAHostNameSelected <> "" Then
									user_pass_string_version.UserName = "" 'There is no UserName for the remote SCADA host's WelreZo version
									user_pass_string_version.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted) 'Use the same AB Encryption apprach that was used to encrypt the first time
								End If
							End If
							user_pass_string_version.StringValue = NewReportsFilePath
							ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(MSCriteria, user_pass_string_version)
						End If
						StringCriteria = MSCriteria.ToArray

						Dim MSProtobufPacket As New MemoryStream
						Dim Packet As New FENREVELPacket
						If m_RemoteSCADAHostNameSelected <> "" Then
							Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'Send version 2 for Remote SCADA
							Packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Set as Remote SCADA
							Packet.LDCHost = m_RemoteSCADAHostNameSelected
						Else
							Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
						End If
						Packet.CommandNumber = 96
						Packet.DataAsBytes = StringCriteria
						ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MSProtobufPacket, Packet)
						Dim ProtobufPacketBytes() As Byte = MSProtobufPacket.ToArray
						' The channel is authenticated with the network credentials fetched before
						' the dialog, not the payload credentials.
						Dim SecureProtobufResults() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ProtobufPacketBytes, MostRecentsNetworkUserAndPassword.User, MostRecentsNetworkUserAndPassword.PasswordEncrypted, CBool(m_RemoteSCADAHostNameSelected <> ""))
						RetArray = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(SecureProtobufResults))
					Else
						'Backwards Compatibility for Legacy WelreZo instances
						If m_RemoteSCADAHostNameSelected <> "" Then
							RetArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadReportConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, NewReportsFilePath}})))
						Else
							RetArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureLoadReportConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, NewReportsFilePath}})))
						End If
					End If
				Catch ex As System.Exception
					SetAsOffline()
				End Try
			End If
			' Nothing here means the exchange failed or was never attempted for versions below
			' 128.
			If RetArray Is Nothing Then
				Xceed.Wpf.Toolkit.MessageBox.Show("Error Loading Report Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			Else
				If RetArray(0) <> "Success" Then
					If RetArray(0) = "Warning" Then
						Xceed.Wpf.Toolkit.MessageBox.Show(RetArray(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
					Else
						Xceed.Wpf.Toolkit.MessageBox.Show(RetArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
					End If
				End If
				' A warning still counts as a completed load, so the change flags are cleared. Any
				' other status leaves them set.
				If RetArray(0) = "Success" OrElse RetArray(0) = "Warning" Then
					PromptForSaveChanges = False
					m_NameChanged = False
					m_ApplyChanges = False
				End If
				' The name list is refreshed after every non-Nothing reply, including errors, so
				' the UI shows what the service currently holds.
				SecureGetReportNames()
			End If
		End If
	End Sub

End Class
