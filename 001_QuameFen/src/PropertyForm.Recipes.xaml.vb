' Handles the Load and Save recipe configuration menu commands of PropertyForm, moving recipe
' files between the user and the server reached through m_OPCWCF. Each handler first asks the
' server for the last used recipe configuration path. It then lets the user pick a file, either
' with the remote FormBrowseFile or with a local Windows file dialog, and sends the chosen path
' back to be loaded or saved. The server version fields pick the wire format: at 300 or above with
' protobuf enabled, commands travel as serialized FENREVELPacket objects; otherwise they go as
' object arrays packed by ClassByteConvert and sent through SecureWelreZo. A non-empty
' m_RemoteSCADAHostNameSelected routes each command to that host, and any exception during a
' server call runs SetAsOffline.
Imports System.ServiceModel
Imports Xceed.Wpf.Toolkit
Imports MessageBoxButton = System.Windows.MessageBoxButton
Imports MessageBoxImage = System.Windows.MessageBoxImage
Imports MessageBoxResult = System.Windows.MessageBoxResult

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Edit Resource Menu"
    ''' <summary>
    ''' Load handler: asks whether to drop unapplied or unsaved edits, loads the chosen file on the
    ''' server, then refreshes the recipe names. Without a connection it only shows an error box.
    ''' </summary>
    Private Sub LoadRecipeConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The local dialog is used only when the remote browser test below fails, and its empty
        ' file name is later replaced by the server's default path.
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.FileName = ""
        dlg.Filter = "Recipe Files | *.Recipes"

        ' Declining either prompt exits before any flag is reset. The flags are cleared only after
        ' the server reports that the file was loaded.
        If m_ApplyChanges = True Then
            If MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        End If

        If PromptForSaveChanges = True Then
            If MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Exit Sub
        End If

        Dim sDefaultConfigPath As String = ""
        Dim sFilePath As String = ""
        ' These network credentials authorise the transport call itself. The file load or save
        ' command later carries its own credentials from GetUserAndPassword inside the message.
        Dim CredentialsMenu = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Below 128 no default path is requested, so sDefaultConfigPath stays empty and the file
        ' chooser opens with no preset name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'V128 - FENREVEL Sends RecipeConfigurationFilePath
            Try
                ' And evaluates both sides, so UseProtobuf is called even when the version is
                ' below 300; both conditions must hold for the protobuf path.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                    Dim stream As New System.IO.MemoryStream
                    Dim packet As New FENREVELPacket
                    ' Version 2 with LDCMode and LDCHost routes the command through the base
                    ' server to the remote SCADA host. Version 1 addresses the selected node
                    ' directly. The last argument of SecureFENREVELProtobuf must agree with this
                    ' choice.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Use Base Remote SCADA when sending commands to RemoteSCADAHostName
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 130 sends no payload in DataAsBytes, and the reply is read as a
                    ' single protobuf string holding the default path.
                    packet.CommandNumber = 130
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream, packet)
                    Dim byteArray As Byte() = stream.ToArray
                    ' The final Boolean is True exactly when packet.Version was set to V2 above,
                    ' so the transport and the packet agree on remote routing.
                    Dim byteArrayReturned As Byte() = m_OPCWCF.SecureFENREVELProtobuf(byteArray, CredentialsMenu.User, CredentialsMenu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    sDefaultConfigPath = ProtoBuf.Serializer.Deserialize(Of String)(New System.IO.MemoryStream(byteArrayReturned))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' The remote form puts 2, 1, the host name and an empty string before the
                        ' method name. The local form at 65 starts with 1, and both end with the
                        ' argument array {1}.
                        Dim args0 As Object() = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedRecipeConfigurationFilePath", New Object() {1}}
                        ' FromByte yields an array, and element 0 is taken as the path string.
                        sDefaultConfigPath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(args0)))(0))
                    Else
                        Dim args0 As Object() = New Object() {1, "GetLastUsedRecipeConfigurationFilePath", New Object() {1}}
                        sDefaultConfigPath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(args0)))(0))
                    End If
                End If
            Catch ex As Exception
                ' After a failure sDefaultConfigPath is still "", so the user can still choose a
                ' file, but the load request that follows will likely fail as well.
                SetAsOffline()
            End Try
        End If

        Dim bSelectionMade As Boolean = False
        ' The remote file browser is chosen from m_LastSelectedWelreZoVersion, not the
        ' Base-or-RemoteSCADA version used for the commands. At 310 or above it is always used.
        ' From 257 it is used only for a remote SCADA host or a node other than "localhost". For
        ' example, 300 on localhost with no remote host opens the local dialog, while 300 on
        ' another node opens the browser.
        If m_LastSelectedWelreZoVersion >= 310 Or ((m_LastSelectedWelreZoVersion >= 257) And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            ' The Boolean argument is False here and True in SaveRecipeConfiguration; it is the
            ' only difference between the two browser constructions.
            Dim browseFile As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, sDefaultConfigPath, {".Recipes"}, False, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then browseFile.BrowseFilesOnly()
            If browseFile.ShowDialog.Value Then
                bSelectionMade = True
                ' The text box value is used as typed. Unlike the save path, no directory is
                ' prefixed when it lacks a separator.
                sFilePath = browseFile.TextBoxFileName.Text
            End If
        Else
            dlg.FileName = sDefaultConfigPath
            If dlg.ShowDialog.Value Then
                bSelectionMade = True
                sFilePath = dlg.FileName
            End If
        End If

        ' sResults stays Nothing when the version is below 128 or the server call throws, and both
        ' cases end at the error box below.
        Dim sResults As String() = Nothing
        If bSelectionMade Then
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'V128 - FENREVEL Loads RecipeConfigurationFilePath
                ' Uses the node and the remote host together, unlike CredentialsMenu, which uses
                ' the node alone.
                Dim CredentialsToUse = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                        Dim Message As New Ver_User_Pass_String
                        Message.Version = 1
                        ' Below 311 the plain user name and encrypted password are sent. At 311 or
                        ' above with a remote host, the user name is empty and EncryptedPassword
                        ' holds ComputeABAsString of both. At 311 or above with no remote host,
                        ' neither field is set.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Message.UserName = CredentialsToUse.User
                            Message.EncryptedPassword = CredentialsToUse.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            Message.UserName = ""
                            Message.EncryptedPassword = ABFunctions.ComputeABAsString(CredentialsToUse.User, CredentialsToUse.PasswordEncrypted)
                        End If
                        Message.StringValue = sFilePath
                        ' The inner message is serialized first and its bytes become the packet's
                        ' DataAsBytes. A fresh stream is made at 114 so the outer packet is not
                        ' written after the inner bytes.
                        Dim stream As New System.IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(stream, Message)
                        Dim byteArrayFENREVELPacket As Byte() = stream.ToArray
                        stream = New System.IO.MemoryStream
                        Dim packet As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Use Base Remote SCADA when sending commands to RemoteSCADAHostName
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 98 loads the file; the save handler uses 97 with the same
                        ' layout. The reply is a string array of status and message.
                        packet.CommandNumber = 98
                        packet.DataAsBytes = byteArrayFENREVELPacket
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream, packet)
                        Dim byteArray As Byte() = stream.ToArray
                        Dim byteArrayReturned As Byte() = m_OPCWCF.SecureFENREVELProtobuf(byteArray, CredentialsMenu.User, CredentialsMenu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        sResults = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(byteArrayReturned))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' The legacy call names SecureLoadRecipeConfiguration and passes 1,
                            ' user, encrypted password and path. The unpacked reply is cast to
                            ' String().
                            sResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadRecipeConfiguration", New Object() {1, CredentialsToUse.User, CredentialsToUse.PasswordEncrypted, sFilePath}}))), String())
                        Else
                            sResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureLoadRecipeConfiguration", New Object() {1, CredentialsToUse.User, CredentialsToUse.PasswordEncrypted, sFilePath}}))), String())
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If

            If sResults Is Nothing Then
                MessageBox.Show("Error Loading Recipe Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' Element 0 is the status: "Success", "Warning", or anything else, which is treated as
            ' an error. For the last two, element 1 must hold the text to show.
            If sResults(0) <> "Success" Then
                If sResults(0) = "Warning" Then
                    MessageBox.Show(sResults(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                Else
                    MessageBox.Show(sResults(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            ' A warning still counts as loaded, so the change flags are cleared. An error leaves
            ' them set, so the next load prompts again.
            If sResults(0) = "Success" OrElse sResults(0) = "Warning" Then
                PromptForSaveChanges = False
                m_NameChanged = False
                m_ApplyChanges = False
            End If

            ' Runs after any non-Nothing reply, errors included, so the recipe list is reread from
            ' the server each time.
            SecureGetRecipeNames()
        End If
    End Sub

    ''' <summary>
    ''' Save handler: fetches the default path, lets the user pick a target, normalises the name and
    ''' asks the server to save there. It does not check the change flags first.
    ''' </summary>
    Private Sub SaveRecipeConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim dlg As New Microsoft.Win32.SaveFileDialog
        dlg.FileName = ""
        dlg.Filter = "Recipe Files | *.Recipes"

        Dim sDefaultConfigPath As String = ""
        Dim sFilePath As String = ""
        ' Same transport credentials as in the load handler, used for both the default path
        ' request and the save command.
        Dim CredentialsMenu = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Identical to the default path request in LoadRecipeConfiguration: command 130 or
        ' GetLastUsedRecipeConfigurationFilePath, with SetAsOffline on failure.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'V128 - FENREVEL Sends RecipeConfigurationFilePath
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                    Dim stream As New System.IO.MemoryStream
                    Dim packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Use Base Remote SCADA when sending commands to RemoteSCADAHostName
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 130
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream, packet)
                    Dim byteArray As Byte() = stream.ToArray
                    Dim byteArrayReturned As Byte() = m_OPCWCF.SecureFENREVELProtobuf(byteArray, CredentialsMenu.User, CredentialsMenu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    sDefaultConfigPath = ProtoBuf.Serializer.Deserialize(Of String)(New System.IO.MemoryStream(byteArrayReturned))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim args0 As Object() = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedRecipeConfigurationFilePath", New Object() {1}}
                        sDefaultConfigPath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(args0)))(0))
                    Else
                        Dim args0 As Object() = New Object() {1, "GetLastUsedRecipeConfigurationFilePath", New Object() {1}}
                        sDefaultConfigPath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(args0)))(0))
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If

        Dim bSelectionMade As Boolean = False
        ' Same browser choice as in the load handler: always at 310 or above, and from 257 only
        ' for a remote host or a node other than "localhost".
        If m_LastSelectedWelreZoVersion >= 310 Or ((m_LastSelectedWelreZoVersion >= 257) And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim saveFileBrowser As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, sDefaultConfigPath, {".Recipes"}, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then saveFileBrowser.BrowseFilesOnly()
            If saveFileBrowser.ShowDialog.Value Then
                bSelectionMade = True
                sFilePath = saveFileBrowser.TextBoxFileName.Text
                ' A bare name is joined to the browsed directory with the browser's separator. For
                ' example, directory "C:\Recipes" and name "Batch1" give "C:\Recipes\Batch1".
                If sFilePath.Contains(saveFileBrowser.m_OSSepChar) = False Then sFilePath = saveFileBrowser.TextBoxDirectory.Text + saveFileBrowser.m_OSSepChar + sFilePath
            End If
        Else
            dlg.FileName = sDefaultConfigPath
            If dlg.ShowDialog.Value Then
                bSelectionMade = True
                sFilePath = dlg.FileName
            End If
        End If

        Dim sResults As String() = Nothing
        If bSelectionMade Then
            ' A path ending in a separator names only a directory. Without this check the suffix
            ' step below would turn "C:\Recipes\" into "C:\Recipes\.Recipes".
            If sFilePath.EndsWith("\") Or sFilePath.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The check ignores case, so "Batch1.RECIPES" is kept as is while "Batch1" becomes
            ' "Batch1.Recipes".
            If sFilePath.ToLower.EndsWith(".recipes") = False Then sFilePath = sFilePath + ".Recipes"

            ' Below 128 nothing is sent and no message appears. The load handler, by contrast,
            ' reports an error in that case.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'V128 - FENREVEL Saves RecipeConfigurationFilePath
                Dim CredentialsToUse = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' Same two-layer packing and credential rules as the load command. Only the
                    ' command number differs.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                        Dim Message As New Ver_User_Pass_String
                        Message.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Message.UserName = CredentialsToUse.User
                            Message.EncryptedPassword = CredentialsToUse.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            Message.UserName = ""
                            Message.EncryptedPassword = ABFunctions.ComputeABAsString(CredentialsToUse.User, CredentialsToUse.PasswordEncrypted)
                        End If
                        Message.StringValue = sFilePath
                        Dim stream As New System.IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(stream, Message)
                        Dim byteArrayFENREVELPacket As Byte() = stream.ToArray
                        stream = New System.IO.MemoryStream
                        Dim packet As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request 'Use Base Remote SCADA when sending commands to RemoteSCADAHostName
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 97 saves to the path in StringValue, and the reply is a status
                        ' and message string array.
                        packet.CommandNumber = 97
                        packet.DataAsBytes = byteArrayFENREVELPacket
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream, packet)
                        Dim byteArray As Byte() = stream.ToArray
                        Dim byteArrayReturned As Byte() = m_OPCWCF.SecureFENREVELProtobuf(byteArray, CredentialsMenu.User, CredentialsMenu.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        sResults = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(byteArrayReturned))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            sResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveRecipeConfiguration", New Object() {1, CredentialsToUse.User, CredentialsToUse.PasswordEncrypted, sFilePath}}))), String())
                        Else
                            sResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveRecipeConfiguration", New Object() {1, CredentialsToUse.User, CredentialsToUse.PasswordEncrypted, sFilePath}}))), String())
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try

                ' Reached with Nothing when the save call threw and SetAsOffline ran.
                If sResults Is Nothing Then
                    MessageBox.Show("Error Saving Recipe Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' Only an exact "Success" counts here. A "Warning" status falls to the error box,
                ' and unlike the load handler m_NameChanged and m_ApplyChanges are left unchanged.
                If sResults(0) = "Success" Then
                    PromptForSaveChanges = False

                    ' Passes the saved path, together with the two setting names, to
                    ' CheckDefaultConfiguration, and only after a successful save.
                    CheckDefaultConfiguration("LoadDefaultRecipeConfiguration", "RecipeConfigurationFilePath", sFilePath)
                Else
                    ' Element 1 of the reply is the server's error text, so a failure reply must
                    ' have at least two elements.
                    MessageBox.Show(sResults(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
    End Sub
#End Region

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
