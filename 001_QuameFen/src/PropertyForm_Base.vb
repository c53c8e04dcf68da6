' Loads and saves the UDP receive configuration on the selected server, and adds security groups
' there, each through one request and reply sent over m_OPCWCF. Each operation picks a wire format
' from the selected server version. At 300 or above with UseProtobuf set, it serializes a
' FENREVELPacket carrying a command number and, where needed, a Ver_User_Pass_String payload, and
' sends it through SecureFENREVELProtobuf. At 128 or above otherwise, it packs an object array
' with ClassByteConvert for SecureWelreZo, and adds a remote-host prefix when
' m_RemoteSCADAHostNameSelected is set. A communication exception calls SetAsOffline and leaves
' the reply Nothing, which the callers report as an error.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Disable Warning IDE1006 ' Naming Styles


#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Event handler that asks the user for a .UDPReceive file and has the server load it. The
    ''' steps run in order: confirm that pending changes may be discarded, fetch a starting path
    ''' from the server, show a file picker, send the load request, then refresh the form.
    ''' </summary>
    Private Sub LoadUDPReceiveConfiguration(sender As Object, e As EventArgs)
        ' Every later step dereferences m_OPCWCF, including the non-short-circuit And tests that
        ' read UseProtobuf, so the handler stops here when no service is selected.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' This dialog is created up front but is used only on the local-picker branch below.
        Dim mydialog = New Microsoft.Win32.OpenFileDialog
        mydialog.FileName = ""
        mydialog.Filter = "UDP Receive Files | *.UDPReceive"
        ' Each of the two confirmations aborts the load unless the user answers Yes. If both flags
        ' are set, the user sees both prompts in turn.
        If m_ApplyChanges Then
            Dim rslt = MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If rslt.Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        If PromptForSaveChanges Then
            Dim rslt = MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If rslt.Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' The flags are cleared only after the server reports that the file was loaded.
        Dim SecurityDir = ""
        Dim FullFileName = ""
        ' Network credentials for the selected node. They authenticate every
        ' SecureFENREVELProtobuf call below, separately from the per-request user credentials
        ' fetched later.
        Dim user = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        ' Below version 128 no request is made and SecurityDir stays empty, so the picker opens
        ' without a starting path.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                ' And does not short-circuit, so UseProtobuf is read even for older versions. An
                ' instance at version 350 with UseProtobuf False falls through to the
                ' SecureWelreZo branches.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim p = New System.IO.MemoryStream
                    Dim sp = New FENREVELPacket
                    ' With a remote host selected, the packet is marked version 2 with a
                    ' remote-request mode and that host name. Otherwise it is version 1 with no
                    ' host. The same selection repeats in every protobuf request in this file.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        sp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        sp.LDCMode = LDC_Handling_Modes.Remote_Request
                        sp.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        sp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    sp.CommandNumber = 133
                    Serializer.Serialize(p, sp)
                    Dim barray = p.ToArray()

                    ' The last argument tells the service whether the request targets a remote
                    ' host. The reply bytes are deserialized as a single string that becomes the
                    ' picker's starting path.
                    Dim b = m_OPCWCF.SecureFENREVELProtobuf(barray, user.User, user.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    SecurityDir = Serializer.Deserialize(Of String)(New System.IO.MemoryStream(b))

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    ' The remote form prefixes the call with 2, 1, the host name and an empty
                    ' string. The local form below starts with 1. Both request the stored value
                    ' named LastUsedUDPReceiveConfigurationFilePath and take the first element of
                    ' the reply.
                    Dim s = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedUDPReceiveConfigurationFilePath"}})))
                    SecurityDir = s(0)
                Else
                    Dim s = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LastUsedUDPReceiveConfigurationFilePath"}})))
                    SecurityDir = s(0)
                End If
            Catch ex As Exception
                ' On failure the starting path stays empty and the handler still goes on to show
                ' the picker.
                SetAsOffline()
            End Try

        End If

        Dim IsOk = False

        ' The server-side browser is used at version 310 or above, or at 257 or above when the
        ' target is not the local machine. For example, version 300 with node "localhost" and no
        ' remote host uses the Windows dialog, while node "plant1" at the same version uses
        ' FormBrowseFile.
        If m_LastSelectedWelreZoVersion >= 310 Or
            (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim FormBrower = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, SecurityDir, {".UDPReceive"}, False, m_IsLinuxOS)
            ' From version 310 the browser is restricted to file selection.
            If m_LastSelectedWelreZoVersion >= 310 Then
                FormBrower.BrowseFilesOnly()
            End If
            If FormBrower.ShowDialog Then
                IsOk = True
                ' Unlike the save handler, the text box value is taken as-is, with no directory
                ' joined onto it.
                FullFileName = FormBrower.TextBoxFileName.Text
            End If
        Else
            ' The server-provided path seeds the local dialog's file name.
            mydialog.Filename = SecurityDir
            If mydialog.ShowDialog Then
                IsOk = True
                FullFileName = mydialog.FileName
            End If
        End If

        If IsOk Then
            Dim tmpArray As String()
            ' Below version 128 no request is sent and tmpArray stays Nothing, so the error box
            ' below is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim CurrentUser = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim su = New Ver_User_Pass_String
                        su.Version = 1
                        ' Servers below 311 receive the plain user name and encrypted password.
                        ' From 311 on, the payload holds an empty user name and the
                        ' ComputeABAsString value, but only for remote hosts. For a local 311+
                        ' server, both credential fields are left unset.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            su.UserName = CurrentUser.User
                            su.EncryptedPassword = CurrentUser.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                su.UserName = ""
                                su.EncryptedPassword = ABFunctions.ComputeABAsString(CurrentUser.User, CurrentUser.PasswordEncrypted)
                            End If
                        End If
                        su.StringValue = FullFileName
                        Dim s1 = New System.IO.MemoryStream
                        Serializer.Serialize(s1, su)
                        Dim g1 = s1.ToArray()

                        Dim p = New System.IO.MemoryStream
                        Dim sp = New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            sp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            sp.LDCMode = LDC_Handling_Modes.Remote_Request
                            sp.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            sp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' The payload is nested: the serialized Ver_User_Pass_String becomes the
                        ' packet's DataAsBytes.
                        sp.CommandNumber = 87
                        sp.DataAsBytes = g1
                        Serializer.Serialize(p, sp)
                        Dim barray = p.ToArray()

                        Dim b = m_OPCWCF.SecureFENREVELProtobuf(barray, user.User, user.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ' The reply is a string array: element 0 is the status and element 1 the
                        ' message. Elements 0 and 1 are read below without a length check.
                        tmpArray = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(b))
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        tmpArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, "LoadUDPReceiveConfiguration", FullFileName}})))
                    Else
                        tmpArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, "LoadUDPReceiveConfiguration", FullFileName}})))
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' This covers both the below-128 case and a request that threw.
            If tmpArray Is Nothing Then
                MessageBox.Show("Error Loading UDP Receive Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' A Warning is shown with an exclamation icon. Any other non-Success status is shown
            ' as an error.
            If tmpArray(0) <> "Success" Then
                If tmpArray(0) = "Warning" Then
                    MessageBox.Show(tmpArray(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    MessageBox.Show(tmpArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            ' A Warning still counts as loaded, so the change flags are cleared for both Success
            ' and Warning.
            If tmpArray(0) = "Success" OrElse tmpArray(0) = "Warning" Then
                PromptForSaveChanges = False
                m_NameChanged = False
                m_ApplyChanges = False
            End If
            ' The form is reloaded from the server after any non-null reply, even an error, so the
            ' display matches the server's current configuration.
            SecureGetUDPReceive(False)
        End If
    End Sub


    ''' <summary>
    ''' Event handler that asks for a target .UDPReceive path and has the server save its current
    ''' configuration there. It mirrors the load handler, but it does not confirm pending changes
    ''' first and it normalizes the chosen name before sending.
    ''' </summary>
    Private Sub SaveUDPReceiveConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim mydialog = New Microsoft.Win32.SaveFileDialog
        mydialog.Filename = ""
        mydialog.Filter = "UDP Receive Files | *.UDPReceive"
        Dim SecurityDir = ""
        Dim FullFileName = ""

        ' The starting-path fetch here is identical to the load handler's: the same version tests
        ' and the same fallbacks, and SetAsOffline on failure.
        Dim user = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim p = New System.IO.MemoryStream
                    Dim sp = New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        sp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        sp.LDCMode = LDC_Handling_Modes.Remote_Request
                        sp.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        sp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    sp.CommandNumber = 133
                    Serializer.Serialize(p, sp)
                    Dim barray = p.ToArray()

                    Dim b = m_OPCWCF.SecureFENREVELProtobuf(barray, user.User, user.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    SecurityDir = Serializer.Deserialize(Of String)(New System.IO.MemoryStream(b))

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    Dim s = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedUDPReceiveConfigurationFilePath"}})))
                    SecurityDir = s(0)
                Else
                    Dim s = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LastUsedUDPReceiveConfigurationFilePath"}})))
                    SecurityDir = s(0)
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try

        End If
        Dim IsOk = False

        ' The picker is selected by the same version and host test as in loading. The only
        ' constructor argument that differs is True instead of False.
        If m_LastSelectedWelreZoVersion >= 310 Or
            (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim FormBrower = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, SecurityDir, {".UDPReceive"}, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                FormBrower.BrowseFilesOnly()
            End If
            If FormBrower.ShowDialog Then
                IsOk = True
                FullFileName = FormBrower.TextBoxFileName.Text
                ' If the typed name has no separator, the browser's directory is prepended. For
                ' example, directory "/data", separator "/" and name "plant" give "/data/plant".
                If Not FullFileName.Contains(FormBrower.m_OSSepChar) Then
                    FullFileName = FormBrower.TextBoxDirectory.Text & FormBrower.m_OSSepChar & FullFileName
                End If
            End If
        Else
            mydialog.Filename = SecurityDir
            If mydialog.ShowDialog Then
                IsOk = True
                FullFileName = mydialog.FileName
            End If
        End If
        If IsOk Then
            ' A name ending in either separator means only a directory was chosen, so the save is
            ' refused.
            If FullFileName.EndsWith("\") Or FullFileName.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The extension check ignores case, so "plant.udpreceive" is kept unchanged, while
            ' "/data/plant" becomes "/data/plant.UDPReceive".
            If Not FullFileName.ToLower.EndsWith(".udpreceive") Then
                FullFileName = FullFileName & ".UDPReceive"
            End If
            Dim tmpArray As String()
            ' Unlike the load handler, the reply check sits inside this block, so below version
            ' 128 the handler ends silently after the dialog.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim CurrentUser = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim su = New Ver_User_Pass_String
                        su.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            su.UserName = CurrentUser.User
                            su.EncryptedPassword = CurrentUser.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                su.UserName = ""
                                su.EncryptedPassword = ABFunctions.ComputeABAsString(CurrentUser.User, CurrentUser.PasswordEncrypted)
                            End If
                        End If
                        su.StringValue = FullFileName
                        Dim s1 = New System.IO.MemoryStream
                        Serializer.Serialize(s1, su)
                        Dim g1 = s1.ToArray()

                        Dim p = New System.IO.MemoryStream
                        Dim sp = New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            sp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            sp.LDCMode = LDC_Handling_Modes.Remote_Request
                            sp.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            sp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' The request is built exactly as for loading, with only the command
                        ' number and the file name differing.
                        sp.CommandNumber = 83
                        sp.DataAsBytes = g1
                        Serializer.Serialize(p, sp)
                        Dim barray = p.ToArray()

                        Dim b = m_OPCWCF.SecureFENREVELProtobuf(barray, user.User, user.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        tmpArray = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(b))

                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        tmpArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, "SaveUDPReceiveConfiguration", FullFileName}})))
                    Else
                        tmpArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, "SaveUDPReceiveConfiguration", FullFileName}})))
                    End If

                Catch ex As Exception
                    SetAsOffline()
                End Try

                If tmpArray Is Nothing Then
                    MessageBox.Show("Error Saving UDP Receive Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' Only PromptForSaveChanges is cleared here. m_ApplyChanges and m_NameChanged keep
                ' their values after a save. The saved path is then passed to
                ' CheckDefaultConfiguration with the default-load setting names.
                If tmpArray(0) = "Success" Then
                    PromptForSaveChanges = False
                    CheckDefaultConfiguration("LoadDefaultUDPReceiveConfiguration", "UDPReceiveConfigurationFilePath", FullFileName)
                Else
                    ' A failed save is expected to carry its message in element 1.
                    Dim errString = tmpArray(1)
                    MessageBox.Show(errString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a security group named by the form's Name property on the server. On success it
    ''' refreshes and selects the new group and returns True. When the server refuses, or when no
    ''' request was sent, it returns False.
    ''' </summary>
    Private Function AddSecurityGroup() As Boolean

        ' Both an empty name and a name that is Nothing compare equal to "" in Visual Basic, so
        ' both are rejected before any request.
        Dim GroupName = CStr(m_controls.Item("Name").Prop.PropValue)

        If GroupName = "" Then
            MessageBox.Show("Please Enter a Security Group Name", "Add Security Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        ' This stays Nothing when the version is below 128 or when the inner Try catches a
        ' communication error. Both cases are reported as "not added" below.
        Dim NewGroupReturnArray As String()
        Try
            Dim ChangeMade = False

            Dim user = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' The inner Try handles communication failures by going offline. The outer Try catches
            ' exceptions from anywhere else, including the UI updates after success.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim CurrentUser = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim su = New Ver_User_Pass_String

                        su.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            su.UserName = CurrentUser.User
                            su.EncryptedPassword = CurrentUser.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                su.UserName = ""
                                su.EncryptedPassword = ABFunctions.ComputeABAsString(CurrentUser.User, CurrentUser.PasswordEncrypted)
                            End If
                        End If
                        su.StringValue = GroupName
                        Dim s1 = New System.IO.MemoryStream
                        Serializer.Serialize(s1, su)
                        Dim g1 = s1.ToArray()

                        Dim p = New System.IO.MemoryStream
                        Dim sp = New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            sp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            sp.LDCMode = LDC_Handling_Modes.Remote_Request
                            sp.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            sp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' A local server at 311 or above gets command 1103, and its payload is
                        ' re-wrapped by ConfigPack with the ComputeABAsString value and the
                        ' service's BaseInstanceID. Remote hosts and older servers get command 103
                        ' with the plain payload.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            sp.CommandNumber = 1103
                            g1 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(CurrentUser.User, CurrentUser.PasswordEncrypted), m_OPCWCF.BaseInstanceID, g1)
                        Else
                            sp.CommandNumber = 103
                        End If
                        sp.DataAsBytes = g1
                        Serializer.Serialize(p, sp)
                        Dim barray = p.ToArray()

                        Dim b = m_OPCWCF.SecureFENREVELProtobuf(barray, user.User, user.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        NewGroupReturnArray = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(b))
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        NewGroupReturnArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddSecurity", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, GroupName}})))
                    Else
                        NewGroupReturnArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddSecurity", New Object() {1, CurrentUser.User, CurrentUser.PasswordEncrypted, GroupName}})))
                    End If

                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If

            ' A missing reply and a non-Success status both leave ChangeMade False. Only the
            ' non-Success case can show the server's own message.
            If NewGroupReturnArray Is Nothing Then
                MessageBox.Show("Security Group Was Not Added to " & OEM_Engine_Service, "Error Adding Security Group", MessageBoxButton.OK, MessageBoxImage.Error)
                ChangeMade = False
            Else
                If NewGroupReturnArray(0) = "Success" Then
                    ChangeMade = True
                Else
                    MessageBox.Show(NewGroupReturnArray(1), "Error Adding Security Group", MessageBoxButton.OK, MessageBoxImage.Error)
                    ChangeMade = False
                End If
            End If

            ' The success path applies the new name to the property grid, enables the tag button,
            ' and records that a group is selected.
            If ChangeMade Then
                SetProperties(GroupName, True)

                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded ensures the handlers are attached only once, so repeated
                ' additions do not make a click run a handler several times.
                If m_TagHandlersAdded = False Then
                    AddHandler btnAddTag.Click, AddressOf AddSecurityGroup
                    AddHandler btnAddGroup.Click, AddressOf DeleteSecurityGroup
                    m_TagHandlersAdded = True
                End If
                ' The group list is refreshed before the search below, so that the new group can
                ' be found. The change flags are cleared because the name is now stored on the
                ' server.
                SecureGetSecurityNames()
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False

                ' In groups mode, each root tree item is searched with SearchNode. The first root
                ' that yields a match wins, and its first match is scrolled into view and
                ' selected.
                If m_IsGroupsMode Then
                    For Each tmpTV As Controls.TreeViewItem In TV.Items
                        If Not tmpTV Is Nothing Then
                            Dim foundlist As New List(Of Controls.TreeViewItem)
                            SearchNode(tmpTV, GroupName, foundlist)
                            If foundlist.Count > 0 Then
                                BringRootIntoView(foundlist(0))
                                foundlist(0).IsSelected = True
                                Exit For
                            End If
                        End If

                    Next
                Else
                    ' In list mode, items are matched by their Tag against the group name. After
                    ' focusing, LVItemSelected is called explicitly to update the form for the
                    ' selection.
                    For Each lvi As ListViewItem In LV.Items
                        If lvi.Tag = GroupName Then
                            LV.SelectedItem = lvi
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()
                End If
                btnAddGroup.IsEnabled = True
                Return True
            Else
                ' A refused or failed request returns here and does not reach the reset below.
                Return False
            End If
        Catch ex As Exception
            ' The message includes the exception text. Execution then falls through to the reset
            ' below.
            MessageBox.Show("Cannot Access " & OEM_Engine_Service & ". Error: " & ex.Message, "Security Group Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' This is reached only through the outer catch. It clears the group selection, disables
        ' the delete and apply buttons, and returns False.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function

End Class
