' Writes recipe field definitions to a CSV file, and loads or saves data route configuration files
' on the connected server. Loading and saving follow the same path. First the server is asked for
' the last-used configuration path, which becomes the default in a file browser. The browser is
' either the server-side FormBrowseFile or the local Windows dialog. The chosen path is then sent
' with credentials, and the reply is a string array whose first element is the status and whose
' second is the message. Every server call depends on m_OPCWCF, the two version fields and
' m_RemoteSCADAHostNameSelected, and any exception during a call calls SetAsOffline.
Imports System.Net.Sockets
Imports System.IO
Imports FENREVELDriverLibrary
Imports BeldaTo
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' PropValue holds parallel blocks of N entries, where N = PropValue(1). Field names start at
    ''' 2, tag arrays at 2+N, data types at 2+2N and text lengths at 2+3N. For example, with N = 3
    ''' the loop visits i = 2..4 and reads names 2..4, tags 5..7, types 8..10 and lengths 11..13,
    ''' writing one CSV row per field.
    ''' </summary>
    Private Sub CSVExportRecipeFields(FileNameToSave As String, ByVal PropValue As Object)
        ' An empty file name returns silently, with no file created and no message.
        If FileNameToSave = "" Then Exit Sub
        Dim Writer As StreamWriter
        Try
            Dim Header As String = "Tag,Field Name,Data Type,Text Length"
            Writer = New StreamWriter(FileNameToSave)
            Writer.WriteLine(Header)
            ' Offset is a Short, so N must fit that range. A larger count throws and falls into
            ' the catch below.
            Dim Offset As Short = PropValue(1)
            For i = 2 To PropValue(1) + 1
                Dim Line As String = ""
                ' All tags of a field go into one column, joined with ";x;". For example {"A","B"}
                ' becomes "A;x;B". An empty tag array leaves the column blank.
                If PropValue(i + Offset).length > 0 Then
                    Line = PropValue(i + Offset)(0)
                    For j = 1 To PropValue(i + Offset).Length - 1
                        Line += ";x;" + PropValue(i + Offset)(j)
                    Next
                End If
                ' Field name and data type pass through FullConvertForExcelForceString, while tags
                ' and text length are written as they are.
                Line += "," + FullConvertForExcelForceString(PropValue(i))
                Line += "," + FullConvertForExcelForceString(PropValue(i + 2 * Offset))
                Line += "," + PropValue(i + 3 * Offset).ToString
                Writer.WriteLine(Line)
            Next
            Writer.Close()
        Catch ex As Exception
            ' The writer is closed on failure so the file is released. The inner Try swallows any
            ' error from that close, including the case where the writer was never created. Rows
            ' written before the failure stay in the file.
            Try
                Writer.Close()
            Catch ex1 As Exception
            End Try
            Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Fields did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub LoadDataRouteConfiguration(sender As Object, e As EventArgs)
        ' Every server call below uses m_OPCWCF, so without a selected connection the method stops
        ' before any dialog opens.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If


        Dim OFDialog As New Microsoft.Win32.OpenFileDialog()
        OFDialog.FileName = ""
        OFDialog.Filter = "Data Route Files | *.DataRoute"
        ' Each of these two guards returns unless the user answers Yes. Unapplied changes are
        ' asked about first, then unsaved ones.
        If m_ApplyChanges AndAlso Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Return
        If PromptForSaveChanges AndAlso Xceed.Wpf.Toolkit.MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then Return
        ' The change flags are cleared only after the server reports that the file was loaded.

        Dim DefaultConfigurationPathText As String = ""
        Dim FileNameSelected = ""


        ' These network credentials authenticate the transport call itself. The credentials placed
        ' inside the load request come separately from GetUserAndPassword further down.
        Dim NetworkUserPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)


        ' Below version 128 the server is not queried, so the default path stays empty.
        ' LoadedSuccessfully also stays Nothing later, which ends in the error message.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                ' The protobuf route needs version 300 or higher and a connection with UseProtobuf
                ' set. Otherwise the named-command call through SecureWelreZo is used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim RetMemStream As New MemoryStream()
                    Dim PBOASPacket As New FENREVELPacket()
                    ' A selected remote SCADA host routes the packet as a V2 remote request to
                    ' that host. Without one, the packet goes to the main plugin as V1.
                    If m_RemoteSCADAHostNameSelected <> "" Then PBOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin : PBOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request : PBOASPacket.LDCHost = m_RemoteSCADAHostNameSelected Else PBOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    PBOASPacket.CommandNumber = 390 'GetLastUsedDataRouteConfigurationFilePath
                    ProtoBuf.Serializer.Serialize(RetMemStream, PBOASPacket)
                    Dim ReceivedData() As Byte = RetMemStream.ToArray
                    Dim ReturnedData As Byte()
                    ' The last argument is True only when a remote SCADA host is selected,
                    ' matching the packet version chosen above.
                    ReturnedData = m_OPCWCF.SecureFENREVELProtobuf(ReceivedData, NetworkUserPass.User, NetworkUserPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    DefaultConfigurationPathText = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(ReturnedData))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' The remote form of the named call prefixes the command with 2, 1, the
                        ' host name and an empty string. The local form uses 1. In both, only the
                        ' first element of the decoded reply is kept as the path.
                        DefaultConfigurationPathText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedDataRouteConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        DefaultConfigurationPathText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetLastUsedDataRouteConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                ' After a failure the default path stays empty and the user still reaches the file
                ' dialog.
                SetAsOffline()
            End Try
        End If

        Dim SelectedFile As Boolean = False
        ' The server-side file browser is used from version 310 on. It is also used from 257
        ' on when the target is not this machine, meaning a remote SCADA host is set or the
        ' node is not "localhost". Every other case falls back to the local Windows dialog.
        ' This test uses m_LastSelectedWelreZoVersion, while the server calls use the
        ' BaseOrRemoteSCADA version.
        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            ' Load passes False here where save passes True. That is the only constructor argument
            ' that differs between the two.
            Dim Frm As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, DefaultConfigurationPathText, {".DataRoute"}, False, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then Frm.BrowseFilesOnly()
            ' Only the text of TextBoxFileName is used. Unlike save, it is not joined with the
            ' browser's directory.
            If Frm.ShowDialog Then SelectedFile = True : FileNameSelected = Frm.TextBoxFileName.Text
        Else
            ' The local dialog opens on the path the server returned, or with an empty name if the
            ' query failed or was skipped.
            OFDialog.FileName = DefaultConfigurationPathText
            If OFDialog.ShowDialog() Then SelectedFile = True : FileNameSelected = OFDialog.FileName
        End If

        ' A cancelled dialog ends the method without sending a load request.
        If SelectedFile = False Then Return

        Dim LoadedSuccessfully As String() = Nothing
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            ' These credentials also take the remote SCADA host into account, and they travel
            ' inside the request payload.
            Dim NetworkUserPassUserPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim PktDta As New Ver_User_Pass_String
                    PktDta.Version = 1
                    ' Below version 311 the user and encrypted password go in the payload as they
                    ' are. From 311 on, a remote host gets a blank user name and a value computed
                    ' by ComputeABAsString from both. A local target at 311 or higher leaves both
                    ' fields unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        PktDta.UserName = NetworkUserPassUserPass.User
                        PktDta.EncryptedPassword = NetworkUserPassUserPass.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            PktDta.UserName = ""
                            PktDta.EncryptedPassword = ABFunctions.ComputeABAsString(NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted)
                        End If
                    End If
                    PktDta.StringValue = FileNameSelected
                    Dim MemStm As New MemoryStream
                    ProtoBuf.Serializer.Serialize(MemStm, PktDta)
                    Dim DtaToSend As Byte() = MemStm.ToArray()
                    Dim PBOASPacket As New MemoryStream
                    Dim PktToSend As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then PktToSend.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin : PktToSend.LDCMode = LDC_Handling_Modes.Remote_Request : PktToSend.LDCHost = m_RemoteSCADAHostNameSelected Else PktToSend.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    PktToSend.CommandNumber = 389 'SecureLoadDataRouteConfiguration
                    PktToSend.DataAsBytes = DtaToSend
                    ProtoBuf.Serializer.Serialize(PBOASPacket, PktToSend)
                    Dim ReceivedData() As Byte = PBOASPacket.ToArray
                    Dim ReturnedData As Byte()
                    ReturnedData = m_OPCWCF.SecureFENREVELProtobuf(ReceivedData, NetworkUserPass.User, NetworkUserPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    ' The protobuf reply is deserialized straight into the status array.
                    LoadedSuccessfully = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ReturnedData))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        LoadedSuccessfully = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadDataRouteConfiguration", New Object() {1, NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted, FileNameSelected}})))
                    Else
                        LoadedSuccessfully = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureLoadDataRouteConfiguration", New Object() {1, NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted, FileNameSelected}})))
                    End If
                End If
            Catch ex As Exception
                ' A failure here leaves LoadedSuccessfully as Nothing, which produces the error
                ' message below.
                SetAsOffline()
            End Try
        End If

        If LoadedSuccessfully Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Loading Data Route Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' Element 0 is the status and element 1 the message shown for anything other than
        ' "Success". "Warning" gets a warning box, and any other status gets an error box.
        If LoadedSuccessfully(0) <> "Success" Then
            If LoadedSuccessfully(0) = "Warning" Then
                Xceed.Wpf.Toolkit.MessageBox.Show(LoadedSuccessfully(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Xceed.Wpf.Toolkit.MessageBox.Show(LoadedSuccessfully(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        ' A warning still counts as loaded, so the three change flags are cleared. Any other
        ' status leaves them set so the guards above fire again.
        If LoadedSuccessfully(0) = "Success" OrElse LoadedSuccessfully(0) = "Warning" Then
            PromptForSaveChanges = False
            m_NameChanged = False
            m_ApplyChanges = False
        End If


        ' The route names are refreshed whenever a reply arrived, whatever its status.
        SecureGetDataRouteNames()
    End Sub

    ''' <summary>
    ''' Follows the same query, browse and request steps as LoadDataRouteConfiguration, but with
    ''' command 388. It also normalises the file name before sending and does not ask about pending
    ''' changes.
    ''' </summary>
    Private Sub SaveDataRouteConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim SFDialog As New Microsoft.Win32.SaveFileDialog()
        SFDialog.FileName = ""
        SFDialog.Filter = "Data Route Files | *.DataRoute"
        Dim DefaultConfigurationPathText As String = ""
        Dim FileNameSelected = ""


        Dim NetworkUserPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Same default-path query as in load, with the same fallback to an empty path and
        ' SetAsOffline on error.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim RetMemStream As New MemoryStream()
                    Dim PBOASPacket As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then PBOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin : PBOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request : PBOASPacket.LDCHost = m_RemoteSCADAHostNameSelected Else PBOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    PBOASPacket.CommandNumber = 390 'GetLastUsedDataRouteConfigurationFilePath
                    ProtoBuf.Serializer.Serialize(RetMemStream, PBOASPacket)
                    Dim ReceivedData() As Byte = RetMemStream.ToArray
                    Dim ReturnedData As Byte()
                    ReturnedData = m_OPCWCF.SecureFENREVELProtobuf(ReceivedData, NetworkUserPass.User, NetworkUserPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    DefaultConfigurationPathText = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(ReturnedData))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        DefaultConfigurationPathText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedDataRouteConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        DefaultConfigurationPathText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetLastUsedDataRouteConfigurationFilePath", New Object() {1}})))(0)
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If

        Dim SelectedFile As Boolean = False
        ' Same choice between server browser and local dialog as in load: version 310 or higher,
        ' or 257 or higher with a remote host or a node other than "localhost".
        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then
            Dim Frm As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, DefaultConfigurationPathText, {".DataRoute"}, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then Frm.BrowseFilesOnly()
            If Frm.ShowDialog Then
                SelectedFile = True : FileNameSelected = Frm.TextBoxFileName.Text
                ' The server browser can return a bare name, which is then prefixed with its
                ' directory and separator. For example, directory "C:\Cfg" and name "Plant" give
                ' "C:\Cfg\Plant" when the separator is "\".
                If Not FileNameSelected.Contains(Frm.m_OSSepChar) Then FileNameSelected = Frm.TextBoxDirectory.Text + Frm.m_OSSepChar + FileNameSelected
            End If
        Else
            SFDialog.FileName = DefaultConfigurationPathText
            If SFDialog.ShowDialog() Then SelectedFile = True : FileNameSelected = SFDialog.FileName
        End If

        If SelectedFile = False Then Return

        ' SavedSuccessfully is assigned only inside the version 128 block below. Below that
        ' version no request is sent and no message is shown.
        Dim SavedSuccessfully As String()

        ' A name ending in a path separator has no file part, so saving stops with an error.
        If FileNameSelected.EndsWith("\") Or FileNameSelected.EndsWith("/") Then
            Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' The extension check ignores case, so "Plant.dataroute" is kept while "Plant" becomes
        ' "Plant.DataRoute". It applies to names from either dialog.
        If FileNameSelected.ToLower().EndsWith(".dataroute") = False Then
            FileNameSelected &= ".DataRoute"
        End If

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Dim NetworkUserPassUserPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim PktDta As New Ver_User_Pass_String
                    PktDta.Version = 1
                    ' Credentials are placed as in load: plain below 311, and from 311 on, for a
                    ' remote host only, a blank user name with the ComputeABAsString value.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        PktDta.UserName = NetworkUserPassUserPass.User
                        PktDta.EncryptedPassword = NetworkUserPassUserPass.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            PktDta.UserName = ""
                            PktDta.EncryptedPassword = ABFunctions.ComputeABAsString(NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted)
                        End If
                    End If
                    PktDta.StringValue = FileNameSelected
                    Dim MemStm As New MemoryStream
                    ProtoBuf.Serializer.Serialize(MemStm, PktDta)
                    Dim DtaToSend As Byte() = MemStm.ToArray()
                    Dim PBOASPacket As New MemoryStream
                    Dim PktToSend As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then PktToSend.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin : PktToSend.LDCMode = LDC_Handling_Modes.Remote_Request : PktToSend.LDCHost = m_RemoteSCADAHostNameSelected Else PktToSend.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    PktToSend.CommandNumber = 388 'SecureSaveDataRouteConfiguration
                    PktToSend.DataAsBytes = DtaToSend
                    ProtoBuf.Serializer.Serialize(PBOASPacket, PktToSend)
                    Dim ReceivedData() As Byte = PBOASPacket.ToArray
                    Dim ReturnedData As Byte()
                    ReturnedData = m_OPCWCF.SecureFENREVELProtobuf(ReceivedData, NetworkUserPass.User, NetworkUserPass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    SavedSuccessfully = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ReturnedData))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        SavedSuccessfully = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveDataRouteConfiguration", New Object() {1, NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted, FileNameSelected}})))
                    Else
                        SavedSuccessfully = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureSaveDataRouteConfiguration", New Object() {1, NetworkUserPassUserPass.User, NetworkUserPassUserPass.PasswordEncrypted, FileNameSelected}})))
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
            ' Nothing here means the request threw, after SetAsOffline had already run.
            If SavedSuccessfully Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Saving Data Route Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' Only "Success" counts for save. A "Warning" reply is shown in an error box, and
            ' PromptForSaveChanges stays set.
            If SavedSuccessfully(0) = "Success" Then
                PromptForSaveChanges = False
                ' Runs only after a successful save, passing the two setting names and the final
                ' path with its extension. m_ApplyChanges and m_NameChanged are not cleared here,
                ' unlike in load.
                CheckDefaultConfiguration("LoadDefaultDataRouteConfiguration", "DataRouteConfigurationFilePath", FileNameSelected)
            Else
                Xceed.Wpf.Toolkit.MessageBox.Show(SavedSuccessfully(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub


End Class
