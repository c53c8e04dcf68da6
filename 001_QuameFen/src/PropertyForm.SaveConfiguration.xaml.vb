' Saves the current configuration by sending it to the selected engine service, picking the save
' routine from ConfigurationType. SaveConfiguration calls the event-handler-shaped save methods
' with Nothing arguments. SaveTagConfiguration runs in three steps. First it asks the service for
' the last-used tag file path, then it lets the user choose a target path, and last it sends the
' save request. Each step depends on the version fields, the remote SCADA host name and the
' network node, which are shared with the rest of the form. Any exception during a service call
' marks the form offline through SetAsOffline.
Imports System.IO
Imports Xceed.Wpf.Toolkit

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Tags and Drivers share one save routine, and so do Security and Users. The Nothing arguments
    ''' only fill the (sender, e) signature the save routines share.
    ''' </summary>
    Friend Sub SaveConfiguration()
        Select Case ConfigurationType
            Case PropertyForm.ConfigType.AlarmAndEvents
                SaveAlarmAndEventConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.AlarmLogging
                SaveAlarmLogConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.AlarmNotification
                SaveAlarmNotificationConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.DataLogging
                SaveDataLogConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.Tags, PropertyForm.ConfigType.Drivers
                SaveTagConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.LiveDataCloud
                SaveLiveDataCloudConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.Recipe
                SaveRecipeConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.Reports
                SaveReportConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.Security, PropertyForm.ConfigType.Users
                SaveSecurityConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.UDPBraodcast
                SaveUDPBroacastConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.UDPReceive
                SaveUDPReceiveConfiguration(Nothing, Nothing)
            Case PropertyForm.ConfigType.DataRoute
                SaveDataRouteConfiguration(Nothing, Nothing)
            ' Any other configuration type falls through, so nothing is saved and no message is
            ' shown.
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Saves the tag configuration to a path on the server that the user chooses. The version
    ''' checks decide which calls and which dialog are used.
    ''' </summary>
    Private Sub SaveTagConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End If
        ' The local dialog is prepared here but is shown only when the remote file browser below
        ' is not used.
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.FileName = ""
        dlg.Filter = "Tag Files | *.Tags"
        Dim newFile As String = ""

        Dim lastFileNameUsed As String = ""
        ' These network credentials authenticate the transport call itself. The credentials placed
        ' inside the save request are fetched separately, further down.
        Dim theUserAndPass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        Dim gotFilename As Boolean = False
        ' Below version 128 the last-used path is never queried, so lastFileNameUsed stays empty
        ' and the dialog opens without a suggested name.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                ' The protobuf path needs both version 300 or higher and a connection that has
                ' UseProtobuf set. Otherwise the older object-array call is used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim oaspacket As FENREVELPacket = New FENREVELPacket()
                    ' When a remote SCADA host is selected, a V2 packet is used so the request is
                    ' forwarded to that host.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        oaspacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        oaspacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        oaspacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        oaspacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' The reply to command 118 is deserialized as a single string, which is the
                    ' last-used path.
                    oaspacket.CommandNumber = 118
                    Dim ms As MemoryStream = New MemoryStream()
                    ProtoBuf.Serializer.Serialize(ms, oaspacket)
                    Dim rawData = ms.ToArray

                    Dim rawReturnData As Byte()
                    ' The final flag is True only when a remote SCADA host is targeted.
                    rawReturnData = m_OPCWCF.SecureFENREVELProtobuf(rawData, theUserAndPass.User, theUserAndPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    lastFileNameUsed = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(rawReturnData))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' The remote form of the call wraps the method name and arguments behind
                        ' the leading 2, 1, host and empty string. The local form uses a leading
                        ' 1. Element 0 of the result is taken as the path.
                        lastFileNameUsed = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedTagConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        lastFileNameUsed = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedTagConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                ' After a failure the method keeps going with an empty suggested path, so the user
                ' can still pick a file.
                SetAsOffline()
            End Try
        End If

        ' The remote browser is used at version 310 or higher. It is also used at 257 or higher
        ' when the target is a remote host or a node other than localhost. For example, version
        ' 300 on localhost with no remote host falls back to the local SaveFileDialog.
        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim FBF As FormBrowseFile
            FBF = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, lastFileNameUsed, {".Tags"}, True, m_IsLinuxOS)

            If m_LastSelectedWelreZoVersion >= 310 Then
                ' From version 310 the browser lets the user pick files only.
                FBF.BrowseFilesOnly()
            End If

            If FBF.ShowDialog Then
                gotFilename = True
                newFile = FBF.TextBoxFileName.Text
                ' A bare name is joined to the chosen directory with the server's separator. For
                ' example, directory C:\Cfg and name plant give C:\Cfg\plant when the separator is
                ' a backslash.
                If newFile.Contains(FBF.m_OSSepChar) = False Then
                    newFile = FBF.TextBoxDirectory.Text & FBF.m_OSSepChar & newFile
                End If
            End If
        Else
            dlg.FileName = lastFileNameUsed
            If dlg.ShowDialog Then
                gotFilename = True
                newFile = dlg.FileName
            End If
        End If

        Dim saveResult As String() = Nothing
        If gotFilename Then
            ' A trailing separator means only a directory was given.
            If newFile.EndsWith("\") Or newFile.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                Exit Sub
            End If
            ' The path ends up with a .Tags extension. For example, plant becomes plant.Tags, and
            ' plant.tags is rewritten to plant.Tags. A name ending in .TAGS passes both checks
            ' unchanged, because the second check is case-sensitive.
            If newFile.ToLower.EndsWith(".tags") = False Then
                newFile = newFile & ".Tags"
            End If
            If newFile.EndsWith(".tags") Then
                newFile = newFile.Remove(newFile.Length - 5) & ".Tags"
            End If

            ' The save request is sent only at version 128 or higher. Versions below that return
            ' here without any message.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                Dim theUserAndPass2 As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' Overwrite is never forced, and this flag is only passed in the object-array
                    ' calls.
                    Dim forceOverWrite As Boolean = False
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim upsobj As Ver_User_Pass_String = New Ver_User_Pass_String()
                            upsobj.Version = 1
                            ' Before version 311 the plain user name and encrypted password are
                            ' sent. From 311 on, a remote-host request leaves the user name blank
                            ' and puts the ComputeABAsString result in the password field.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                upsobj.UserName = theUserAndPass2.User
                                upsobj.EncryptedPassword = theUserAndPass2.PasswordEncrypted
                            Else
                                'new way of computing password as a fixed size.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    upsobj.UserName = ""
                                    upsobj.EncryptedPassword = ABFunctions.ComputeABAsString(theUserAndPass2.User, theUserAndPass2.PasswordEncrypted)
                                Else
                                    'client only will be modifed to perform a  ComputeABAsString().  This isthe case for non-secure connections.
                                End If
                            End If
                            ' StringValue carries the normalized target path.
                            upsobj.StringValue = newFile

                            Dim ms_inner As MemoryStream = New MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(ms_inner, upsobj)
                            Dim rawdata_inner As Byte() = ms_inner.ToArray

                            Dim oaspacket As FENREVELPacket = New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                oaspacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                oaspacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                oaspacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                oaspacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            ' The serialized user, password and path object travels as the payload
                            ' of command 78. The outer call still authenticates with the network
                            ' credentials.
                            oaspacket.CommandNumber = 78
                            oaspacket.DataAsBytes = rawdata_inner
                            Dim ms As MemoryStream = New MemoryStream()
                            ProtoBuf.Serializer.Serialize(ms, oaspacket)
                            Dim rawData = ms.ToArray

                            Dim rawReturnData As Byte()
                            rawReturnData = m_OPCWCF.SecureFENREVELProtobuf(rawData, theUserAndPass.User, theUserAndPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            ' The reply is an array of strings: element 0 is the status, and
                            ' element 1 holds the error text when the save did not succeed.
                            saveResult = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(rawReturnData))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The arguments follow the same order as the protobuf payload,
                                ' with forceOverWrite added at the end.
                                saveResult = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveConfiguration", New Object() {2, theUserAndPass2.User, theUserAndPass2.PasswordEncrypted, newFile, forceOverWrite}})))
                            Else
                                saveResult = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveConfiguration", New Object() {2, theUserAndPass2.User, theUserAndPass2.PasswordEncrypted, newFile, forceOverWrite}})))
                            End If
                        End If
                    Catch ex As Exception
                        ' On failure the server is marked offline and saveResult stays Nothing, so the
                        ' generic error below is shown.
                        SetAsOffline()
                    End Try

                    If saveResult Is Nothing Then
                        MessageBox.Show("Error Saving Tag Configuration", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        Exit Sub
                    ElseIf saveResult(0) = "Success" Then
                        ' On success the unsaved-changes prompt is cleared. The new path is then
                        ' passed to the default-configuration check under the tag-specific setting
                        ' names.
                        PromptForSaveChanges = False
                        CheckDefaultConfiguration("LoadDefaultTagConfiguration", "TagConfigurationFilePath", newFile)
                    Else
                        ' Any status other than Success shows the server's message from element 1.
                        MessageBox.Show(saveResult(1), "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    End If
                End If
            End If
        End If
    End Sub


End Class
