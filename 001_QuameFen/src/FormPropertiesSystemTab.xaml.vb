' Handles three security-editor actions on the PropertyForm partial class: deleting a security
' group, loading a security configuration file and saving one, each run on the server reached
' through m_OPCWCF. Each action follows the same path: check that a connection exists, confirm
' with the user, build a request, send it, then read a string array whose first element is
' "Success", "Warning" or another status and whose second element is the message. The request form
' is chosen from the server version fields and UseProtobuf. It is either a protobuf FENREVELPacket
' sent through SecureFENREVELProtobuf or an object array sent through SecureWelreZo, and it is
' routed to m_RemoteSCADAHostNameSelected when that is not empty. Shared flags such as
' PromptForSaveChanges, m_ApplyChanges and m_NameChanged carry unsaved-edit state between the
' three actions.
Imports System.IO
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports BeldaToure.ModuleNetworkConnect
Imports Xceed.Wpf.Toolkit
Imports BeldaToure
Imports System.IO.Compression
Imports System.Windows
Imports System.Windows.Controls
Imports System.ServiceModel
Imports QuameFen.ABFunctions
Imports System.Web
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Partial Public Class PropertyForm
    Inherits Control
    'Security Editor


    'Security Editor Tab
    Private Sub DeleteSecurityGroup()
        ' Deletes the selected security group on the server (from version 195) and then from the
        ' on-screen tree or list; each early exit before the server call leaves both untouched. A
        ' missing connection stops the method before any selection check.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' In groups mode the selection comes from the tree TV, otherwise from the list view LV;
        ' the same mode later decides where the group name is read and which control loses the
        ' item.
        If m_IsGroupsMode Then
            If TV.SelectedItem Is Nothing Then
                MessageBox.Show("Must Select Security Group to Delete", "No Security Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' Folder nodes carry the tag "@#+Folder" and cannot be deleted; group nodes hold
                ' the group name in their Tag, which is read below as the name sent to the server.
                If CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                    MessageBox.Show("Must Select Security Group to Delete", "No Security Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        Else
            If LV.SelectedItems.Count < 1 Then
                MessageBox.Show("Must Select Security Group to Delete", "No Security Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' An enabled Apply Changes button means edits have not been applied; answering anything
        ' but Yes keeps them and cancels the delete.
        If btnApplyChanges.IsEnabled Then
            If MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        End If
        btnApplyChanges.IsEnabled = False

        If MessageBox.Show("Delete Security Group", "Delete Selected Security Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        Dim strGroupName As String
        If m_IsGroupsMode Then
            strGroupName = CType(TV.SelectedItem, TreeViewItem).Tag
        Else
            Dim LVItem As New ListViewItem

            ' In list mode the group name is the Text of the selected item's Content.
            strGroupName = CType(LV.SelectedItem, ListViewItem).Content.Text
        End If
        ' Two credential sets are used: the network login for the selected node goes to the
        ' transport call, while userpass, looked up by both node and remote host, travels inside
        ' the request.
        Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Below version 195 no server request is made and the group is removed only from the local
        ' tree or list.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            Dim userpass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

            Dim Arr() As String
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' The protobuf path needs both version 300 or later and a connection that
                    ' reports UseProtobuf. Anything else uses the object-array call through
                    ' SecureWelreZo.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        ' The inner Ver_User_Pass_String carries the group name in StringValue; it
                        ' is serialized first so its bytes can become the DataAsBytes of the outer
                        ' packet.
                        Dim ms As New System.IO.MemoryStream()

                        Dim Ver_UserNamePassword_str As New Ver_User_Pass_String
                        Ver_UserNamePassword_str.Version = 1
                        ' Credential placement depends on version: below 311 the user and
                        ' encrypted password go in their own fields; from 311 a remote request
                        ' sends an empty user and the ComputeABAsString value, while a local
                        ' request leaves both fields unset because the credentials go through
                        ' ConfigPack instead. Example: version 311 with no remote host leaves the
                        ' fields empty and uses RemoveSecurityWithLocalInstance.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_UserNamePassword_str.UserName = userpass.User
                            Ver_UserNamePassword_str.EncryptedPassword = userpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_UserNamePassword_str.UserName = ""
                                Ver_UserNamePassword_str.EncryptedPassword = ComputeABAsString(userpass.User, userpass.PasswordEncrypted)
                            End If
                        End If
                        Ver_UserNamePassword_str.StringValue = strGroupName
                        Serializer.Serialize(ms, Ver_UserNamePassword_str)
                        Dim byteArray() As Byte = ms.ToArray()

                        Dim ms2 As New System.IO.MemoryStream()
                        Dim FENREVELPack As New FENREVELPacket
                        ' A non-empty remote host makes the packet version 2 with a remote request
                        ' aimed at that host; otherwise it is a version 1 packet for the main
                        ' plugin. Every protobuf request in this class makes the same choice.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' From 311, local requests use the local-instance command and wrap the
                        ' serialized payload with ConfigPack together with BaseInstanceID; remote
                        ' requests and older versions use RemoveSecurity with the payload
                        ' unchanged.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            FENREVELPack.CommandNumber = FENREVELCommands.RemoveSecurityWithLocalInstance
                            byteArray = ConfigPack(ComputeABAsString(userpass.User, userpass.PasswordEncrypted), m_OPCWCF.BaseInstanceID, byteArray)
                        Else
                            FENREVELPack.CommandNumber = FENREVELCommands.RemoveSecurity
                        End If
                        FENREVELPack.DataAsBytes = byteArray
                        Serializer.Serialize(ms2, FENREVELPack)
                        Dim bytes() As Byte = ms2.ToArray()

                        ' The last argument tells the service whether the packet targets a remote
                        ' host; the reply bytes are read as a protobuf string array.
                        Dim resp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim respstream As New System.IO.MemoryStream(resp)
                        Arr = Serializer.Deserialize(Of String())(respstream)
                    Else
                        ' Legacy object-array call: a remote request is prefixed with 2, 1, the
                        ' host name and an empty string before the method name, a local one with
                        ' just 1; the argument array holds 1, user, encrypted password and group
                        ' name.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveSecurity", New Object() {1, userpass.User, userpass.PasswordEncrypted, strGroupName}})))
                        Else
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveSecurity", New Object() {1, userpass.User, userpass.PasswordEncrypted, strGroupName}})))
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception marks the connection offline and leaves Arr as Nothing, which
                    ' the check below reports as an error.
                    SetAsOffline()
                End Try
            End If
            If Arr Is Nothing Then
                MessageBox.Show("Error in Deleting Security Group", "Security Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' Only a "Success" status lets the local removal go ahead; any other status shows
                ' the message from the second element and stops.
                If Arr(0) <> "Success" Then
                    MessageBox.Show(Arr(1), "Security Group Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        End If
        If m_IsGroupsMode Then

            Dim SelectedItem As TreeViewItem = TV.SelectedItem
            ' An item with no parent has nowhere to be removed from, so the method reports it and
            ' stops.
            If SelectedItem.Parent Is Nothing Then
                MessageBox.Show("Error in Deleting Security Group from List", "Security Group Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' Top-level items are removed directly from TV; a nested item is removed from its
                ' parent, and then each parent left empty is removed in turn going up the tree.
                If SelectedItem.Parent.GetType Is GetType(System.Windows.Controls.TreeView) Then
                    TV.Items.Remove(TV.SelectedItem)
                Else
                    Dim Parent As TreeViewItem = SelectedItem.Parent
                    Parent.Items.Remove(TV.SelectedItem)
                    ' Example: Root > A > B > G, with G the only child of B. Removing G empties B,
                    ' whose parent A is an item, so B is removed from A. If A is then empty and
                    ' its parent is TV, A is removed from TV and the loop ends. The loop stops at
                    ' the first ancestor that still has items.
                    While Parent.Items.Count = 0
                        Dim GrandParent As TreeViewItem = Parent
                        If Parent.Parent.GetType Is GetType(System.Windows.Controls.TreeView) Then
                            TV.Items.Remove(GrandParent)
                            Exit While
                        Else
                            Parent = Parent.Parent
                            Parent.Items.Remove(GrandParent)
                        End If
                    End While
                End If
                ' m_ListOfGroups holds the group names used in groups mode and is updated only on
                ' this branch.
                If m_ListOfGroups.Contains(strGroupName) Then
                    m_ListOfGroups.Remove(strGroupName)
                End If
            End If
        Else
            ' In list mode the item at the selected index is removed.
            LV.Items.RemoveAt(LV.SelectedIndex)
        End If

        ' Below version 312 PromptForSaveChanges is set, so the next load asks before discarding
        ' the change; after that the selection and edit flags are reset and both buttons are
        ' disabled.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True
        btnAddGroup.IsEnabled = False
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False

    End Sub
    ''' <summary>
    ''' Lets the user pick a .Security file, asks the server to load it, then refreshes the security
    ''' names or users list. The server is first asked for a starting file name, which seeds
    ''' whichever file dialog is shown.
    ''' </summary>
    Private Sub LoadSecurityConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim openFileDialog1 As OpenFileDialog = New OpenFileDialog
        openFileDialog1.FileName = ""
        openFileDialog1.Filter = "Security Files | *.Security"
        ' Each unsaved-state flag gets its own confirmation; declining either one leaves the flags
        ' and the current configuration as they are.
        If m_ApplyChanges = True Then
            If MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        End If
        If PromptForSaveChanges Then
            If MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        End If
        ' The flags are cleared only after the server reports that the file was loaded.


        'get current filename
        Dim strFN As String = ""
        Dim strFilename As String = ""
        Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        ' The starting name is fetched only from version 128; on an exception the connection is
        ' marked offline and strFN stays empty, so the dialog opens without a name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim ms As New System.IO.MemoryStream()
                    Dim FENREVELPack As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' This request carries no payload; the reply is one protobuf string, used as
                    ' the starting file name.
                    FENREVELPack.CommandNumber = 122
                    Serializer.Serialize(ms, FENREVELPack)
                    Dim bytes() As Byte = ms.ToArray()

                    Dim resp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim respstream As New System.IO.MemoryStream(resp)
                    strFN = Serializer.Deserialize(Of String)(respstream)
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' The legacy call returns an array whose first element is taken as the
                        ' starting file name.
                        strFN = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "",
                                                  "GetLastUsedSecurityConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        strFN = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedSecurityConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try




        End If
        Dim FormIsOK As Boolean = False
        ' And binds tighter than Or, so the server-side browser is used from version 310, or from
        ' 257 when the target is a remote host or a node other than localhost; otherwise the local
        ' OpenFileDialog is used. Example: version 300 on localhost with no remote host opens the
        ' local dialog, while version 300 on another node opens FormBrowseFile.
        If m_LastSelectedWelreZoVersion >= 310 Or m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost") Then
            Dim FilesTypes() As String = {".Security"}
            Dim FileBrowser As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, strFN, FilesTypes, False, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                FileBrowser.BrowseFilesOnly()
            End If
            ' Only an OK result sets FormIsOK; the name is taken as typed from the browser's
            ' TextBoxFileName.
            If CType(FileBrowser, Window).ShowDialog().Value Then
                FormIsOK = True
                strFilename = FileBrowser.TextBoxFileName.Text
            End If
        Else
            openFileDialog1.FileName = strFN
            If openFileDialog1.ShowDialog().Value Then
                FormIsOK = True
                strFilename = openFileDialog1.FileName
            End If
        End If
        If FormIsOK Then
            Dim Arr() As String
            ' Below version 128 no request is sent, so Arr stays Nothing and the error box below
            ' is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userpass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' Built like the delete request, with the chosen file name in StringValue and
                    ' command 117; no local-instance command or ConfigPack wrapping is used here.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        Dim Ver_UserNamePassword_str As New Ver_User_Pass_String
                        Ver_UserNamePassword_str.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_UserNamePassword_str.UserName = userpass.User
                            Ver_UserNamePassword_str.EncryptedPassword = userpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_UserNamePassword_str.UserName = ""
                                Ver_UserNamePassword_str.EncryptedPassword = ComputeABAsString(userpass.User, userpass.PasswordEncrypted)
                            End If
                        End If
                        Ver_UserNamePassword_str.StringValue = strFilename
                        Dim ms As New System.IO.MemoryStream()
                        Serializer.Serialize(ms, Ver_UserNamePassword_str)
                        Dim byteArray() As Byte = ms.ToArray()

                        Dim ms2 As New System.IO.MemoryStream()
                        Dim FENREVELPack As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        FENREVELPack.CommandNumber = 117
                        FENREVELPack.DataAsBytes = byteArray
                        Serializer.Serialize(ms2, FENREVELPack)
                        Dim bytes() As Byte = ms2.ToArray()

                        Dim resp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim respstream As New System.IO.MemoryStream(resp)
                        Arr = Serializer.Deserialize(Of String())(respstream)
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadSecurityConfiguration", New Object() {1, userpass.User,
                                                     userpass.PasswordEncrypted, strFilename}})))
                        Else
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureLoadSecurityConfiguration", New Object() {1, userpass.User, userpass.PasswordEncrypted, strFilename}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            If Arr Is Nothing Then
                MessageBox.Show("Error Loading Security Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' A "Warning" reply is shown as a warning and still counts as loaded, so both
                ' "Success" and "Warning" clear the unsaved-edit flags; any other status shows the
                ' error and leaves the flags set.
                If Arr(0) <> "Success" Then
                    If Arr(0) = "Warning" Then
                        MessageBox.Show(Arr(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Else
                        MessageBox.Show(Arr(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
                If Arr(0) = "Success" OrElse Arr(0) = "Warning" Then
                    PromptForSaveChanges = False
                    m_NameChanged = False
                    m_ApplyChanges = False
                End If
            End If
            ' Once any reply has been received, the visible list is reloaded for the current
            ' ConfigurationType, whatever the status was.
            If ConfigurationType = ConfigType.Security Then
                SecureGetSecurityNames()
            End If

            If ConfigurationType = ConfigType.Users Then
                SecureGetUsers()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves the server's current security configuration to a .Security file chosen by the user. It
    ''' uses the same starting-name request and dialog choice as the load, then on success passes
    ''' the saved path to CheckDefaultConfiguration.
    ''' </summary>
    Private Sub SaveSecurityConfiguration(sender As Object, e As EventArgs)

        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim SaveFileDialog1 As SaveFileDialog = New SaveFileDialog
        SaveFileDialog1.FileName = ""
        SaveFileDialog1.Filter = "Security Files | *.Security"
        'get current filename
        Dim strFN As String = ""
        Dim strFilename As String = ""
        Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim ms As New System.IO.MemoryStream()
                    Dim FENREVELPack As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPack.CommandNumber = 122
                    Serializer.Serialize(ms, FENREVELPack)
                    Dim bytes() As Byte = ms.ToArray()

                    Dim resp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim respstream As New System.IO.MemoryStream(resp)
                    strFN = Serializer.Deserialize(Of String)(respstream)
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        strFN = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedSecurityConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        strFN = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedSecurityConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try

        End If
        Dim FormIsOK As Boolean = False

        ' The dialog choice is the same as in the load; the browser is built with True in place of
        ' False as its seventh argument.
        If m_LastSelectedWelreZoVersion >= 310 Or m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost") Then
            Dim FilesTypes() As String = {".Security"}
            Dim FileBrowser As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, strFN, FilesTypes, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                FileBrowser.BrowseFilesOnly()
            End If
            If CType(FileBrowser, Window).ShowDialog().Value Then
                FormIsOK = True
                strFilename = FileBrowser.TextBoxFileName.Text
                ' A name typed without a separator is joined to the browser's directory. Example:
                ' directory C:\Configs, name Plant and separator \ give C:\Configs\Plant, which
                ' becomes C:\Configs\Plant.Security below.
                If strFilename.Contains(FileBrowser.m_OSSepChar) = False Then
                    strFilename = FileBrowser.TextBoxDirectory.Text & FileBrowser.m_OSSepChar & strFilename
                End If
            End If
        Else
            SaveFileDialog1.FileName = strFN
            If SaveFileDialog1.ShowDialog().Value Then
                FormIsOK = True
                strFilename = SaveFileDialog1.FileName
            End If
        End If

        If FormIsOK = True Then
            ' A path ending in either separator has no file name, so nothing is sent.
            If strFilename.EndsWith("\") Or strFilename.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The extension check ignores case, so plant.SECURITY is kept as typed while plant
            ' gets .Security appended.
            If strFilename.ToLower.EndsWith(".security") = False Then
                strFilename &= ".Security"
            End If

            ' Below version 128 nothing is sent and no message is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userpass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim Arr() As String

                Try
                    ' Payload and packet are built as in the load, with the final path in
                    ' StringValue and command 116.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                        Dim Ver_UserNamePassword_str As New Ver_User_Pass_String
                        Ver_UserNamePassword_str.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_UserNamePassword_str.UserName = userpass.User
                            Ver_UserNamePassword_str.EncryptedPassword = userpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_UserNamePassword_str.UserName = ""
                                Ver_UserNamePassword_str.EncryptedPassword = ComputeABAsString(userpass.User, userpass.PasswordEncrypted)
                            End If
                        End If
                        Ver_UserNamePassword_str.StringValue = strFilename
                        Dim ms As New System.IO.MemoryStream()
                        Serializer.Serialize(ms, Ver_UserNamePassword_str)
                        Dim byteArray() As Byte = ms.ToArray()

                        Dim ms2 As New System.IO.MemoryStream()
                        Dim FENREVELPack As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        FENREVELPack.CommandNumber = 116
                        FENREVELPack.DataAsBytes = byteArray
                        Serializer.Serialize(ms2, FENREVELPack)
                        Dim bytes() As Byte = ms2.ToArray()

                        Dim resp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim respstream As New System.IO.MemoryStream(resp)
                        Arr = Serializer.Deserialize(Of String())(respstream)
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveSecurityConfiguration", New Object() {1, userpass.User,
                                                     userpass.PasswordEncrypted, strFilename}})))
                        Else
                            Arr = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveSecurityConfiguration", New Object() {1, userpass.User, userpass.PasswordEncrypted, strFilename}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
                ' On "Success" PromptForSaveChanges is cleared and the saved path is passed to
                ' CheckDefaultConfiguration with the two setting names; any other status shows the
                ' second element and keeps the flag set. m_ApplyChanges and m_NameChanged are not
                ' changed here.
                If Arr Is Nothing Then
                    MessageBox.Show("Error Saving Security Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    If Arr(0) = "Success" Then
                        PromptForSaveChanges = False
                        CheckDefaultConfiguration("LoadDefaultSecurityConfiguration", "SecurityConfigurationFilePath", strFilename)
                    Else
                        MessageBox.Show(Arr(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If

        End If
    End Sub

End Class
