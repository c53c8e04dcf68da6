' Loads, saves and imports the alarm and event server configuration of the selected engine service
' through m_OPCWCF, as part of PropertyForm. Each routine refuses to run until m_OPCWCF is set. It
' then picks one of three request formats from the version and the remote host: a protobuf
' FENREVELPacket from version 300 when UseProtobuf is on, or otherwise an object array sent
' through SecureWelreZo, either addressed to the remote host or not. Load and save first ask the
' server for the last used file path to seed a file chooser, then send the chosen path; import
' reads a CSV file locally and sends its lines. All three read a string array reply holding a
' status and a message, set the shared change flags from it, and call SetAsOffline when a request
' throws.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports ProtoBuf
Imports QuameFen.ModuleNetworkConnect
Imports FENREVEL_DriverLibrary
Imports BeldaTo
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Control

    ''' <summary>
    ''' Asks the server to load a chosen .AEOPCServers file as its alarm and event configuration,
    ''' after the user confirms discarding unapplied or unsaved changes.
    ''' </summary>
    Private Sub LoadAlarmAndEventConfiguration(sender As Object, e As EventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim FileDialogT As New Microsoft.Win32.OpenFileDialog
            FileDialogT.FileName = "" ' Default file name
            FileDialogT.Filter = "Alarm And Event Files | *.AEOPCServers" ' Filter files by extension

            ' Both confirmations must be answered Yes before loading. Any other answer leaves
            ' all state unchanged.
            If m_ApplyChanges AndAlso Not MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
            If PromptForSaveChanges AndAlso Not MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If

            ' The flags are cleared only after the server reports that the file was loaded.
            Dim CurrentLastUsedConfig As String = ""
            Dim SelectedFile As String = ""
            ' These network credentials go with each SecureFENREVELProtobuf call in this method,
            ' including the load request further down.
            Dim NetworkUserAndPasswordObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' Below version 128 no request is sent, so CurrentLastUsedConfig stays "" and the
            ' chooser opens with no suggested name.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                Try

                    ' And evaluates both sides, so UseProtobuf is always read; m_OPCWCF is known
                    ' to be set because of the check at the top.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                        Dim ByteWriter As New MemoryStream
                        Dim FENREVEL_Packet As New FENREVELPacket
                        ' A remote host means packet Version 2 with the LDC fields set, and no
                        ' remote host means Version 1. The last argument of
                        ' SecureFENREVELProtobuf must agree with this.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        ' Command 135 carries no data, and its reply is read as a single string:
                        ' the last used path, which seeds the chooser.
                        FENREVEL_Packet.CommandNumber = 135
                        ProtoBuf.Serializer.Serialize(ByteWriter, FENREVEL_Packet)
                        Dim OPCWCFConfigurationInfo As Byte() = ByteWriter.ToArray

                        Dim Result As Byte() = m_OPCWCF.SecureFENREVELProtobuf(OPCWCFConfigurationInfo, NetworkUserAndPasswordObject.User, NetworkUserAndPasswordObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        CurrentLastUsedConfig = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(Result))

                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                        ' The remote form carries the host name and an empty string ahead of the
                        ' method name. Element 0 of the reply is the path.
                        Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LastUsedAEOPCServersConfigurationFilePath"}}))

                        CurrentLastUsedConfig = ClassByteConvert.FromByte(Result)(0)

                    Else
                        Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LastUsedAEOPCServersConfigurationFilePath"}}))

                        CurrentLastUsedConfig = ClassByteConvert.FromByte(Result)(0)

                    End If

                Catch ex As Exception
                    ' On failure the path stays "", so the user can still pick a file, but any
                    ' later request is likely to fail too.
                    SetAsOffline()
                End Try

            End If

            ' Process open file dialog box results
            Dim StatusDisplayOfLoadFileSent As Boolean = False

            ' For example, version 300 with node "localhost" and no remote host uses the local
            ' OpenFileDialog, while version 300 with another node uses FormBrowseFile. From
            ' version 310, FormBrowseFile is always used.
            If (m_LastSelectedWelreZoVersion >= 310) Or ((m_LastSelectedWelreZoVersion >= 257) And (m_RemoteSCADAHostNameSelected <> "" Or (m_SelectedNetworkNode <> "localhost"))) Then

                ' The chooser is seeded with the last used path. Save passes True in the same
                ' argument position where this passes False.
                Dim FormBrowseFileObject As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, CurrentLastUsedConfig, New String() {".AEOPCServers"}, False, m_IsLinuxOS)

                If m_LastSelectedWelreZoVersion >= 310 Then
                    FormBrowseFileObject.BrowseFilesOnly()
                End If

                If FormBrowseFileObject.ShowDialog.Value Then
                    StatusDisplayOfLoadFileSent = True
                    SelectedFile = FormBrowseFileObject.TextBoxFileName.Text
                End If

            Else

                ' The local dialog starts at the last used path, or empty if it could not be read.
                FileDialogT.FileName = CurrentLastUsedConfig
                If FileDialogT.ShowDialog().Value Then
                    StatusDisplayOfLoadFileSent = True
                    SelectedFile = FileDialogT.FileName
                End If
            End If

            If StatusDisplayOfLoadFileSent Then

                ' This stays Nothing when no request is sent (version below 128) or the request
                ' throws, and the check below reports that as a plain error.
                Dim ConfigurationValuesArray() As String = Nothing

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    ' These payload credentials depend on both the node and the remote host. They
                    ' are separate from the network credentials that protect the transport.
                    Dim UserAndPasswordObject As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then

                            Dim SVerUPString As New Ver_User_Pass_String
                            SVerUPString.Version = 1
                            ' From version 311 with a remote host, the user name is blank and the
                            ' ComputeABAsString result fills the password field. From 311 without
                            ' a remote host, both fields stay unset. Below 311, the stored user
                            ' and encrypted password are sent as they are.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    SVerUPString.UserName = ""
                                    SVerUPString.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted)
                                End If
                            Else

                                SVerUPString.UserName = UserAndPasswordObject.User
                                SVerUPString.EncryptedPassword = UserAndPasswordObject.PasswordEncrypted
                            End If

                            ' The chosen path travels in StringValue. The serialized message then
                            ' becomes the DataAsBytes of the outer packet.
                            SVerUPString.StringValue = SelectedFile

                            Dim ByteWriter As New MemoryStream
                            ProtoBuf.Serializer.Serialize(ByteWriter, SVerUPString)
                            Dim NewByteData As Byte() = ByteWriter.ToArray

                            Dim ByteWriter2 As New MemoryStream
                            Dim FENREVEL_Packet As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 89 carries the file path. Its reply is read as a string
                            ' array whose element 0 is a status and element 1 a message.
                            FENREVEL_Packet.CommandNumber = 89
                            FENREVEL_Packet.DataAsBytes = NewByteData
                            ProtoBuf.Serializer.Serialize(ByteWriter2, FENREVEL_Packet)
                            Dim OPCWCFConfigurationInfo As Byte() = ByteWriter2.ToArray

                            Dim Result As Byte() = m_OPCWCF.SecureFENREVELProtobuf(OPCWCFConfigurationInfo, NetworkUserAndPasswordObject.User, NetworkUserAndPasswordObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            ConfigurationValuesArray = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(Result))

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                            ' The legacy form calls SecureSetWelreZoObject with the payload
                            ' credentials, the action name and the path.
                            Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "LoadAEOPCServersConfiguration", SelectedFile}}))

                            ConfigurationValuesArray = ClassByteConvert.FromByte(Result)

                        Else
                            Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "LoadAEOPCServersConfiguration", SelectedFile}}))

                            ConfigurationValuesArray = ClassByteConvert.FromByte(Result)

                        End If

                    Catch ex As Exception
                        SetAsOffline()
                    End Try

                End If

                If ConfigurationValuesArray Is Nothing Then
                    MessageBox.Show("Error", "Error Loading Alarm and Event OPC Servers Configuation", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' A status of "Warning" shows the message and still counts as loaded. For
                    ' example, {"Warning", text} shows text and clears all three flags, while any
                    ' status other than "Success" or "Warning" shows the message and leaves the
                    ' flags set.
                    If ConfigurationValuesArray(0) <> "Success" Then
                        MessageBox.Show(ConfigurationValuesArray(1), "Error Loading Alarm and Event OPC Servers Configuation", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    If ConfigurationValuesArray(0) = "Success" OrElse ConfigurationValuesArray(0) = "Warning" Then
                        PromptForSaveChanges = False
                        m_NameChanged = False
                        m_ApplyChanges = False
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to save its alarm and event configuration to a chosen .AEOPCServers path.
    ''' Returns True only when the server answers "Success"; cancelling, a bad name, a failed
    ''' request or any other status returns False.
    ''' </summary>
    Private Function SaveAlarmAndEventConfiguration(sender As Object, e As EventArgs) As Boolean
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim FileDiaglogT As New Microsoft.Win32.SaveFileDialog
        FileDiaglogT.FileName = "" ' Default file name
        FileDiaglogT.Filter = "Alarm And Event Files | *.AEOPCServers" ' Filter files by extension
        ' This holds the server's last used path and seeds whichever chooser is shown below.
        Dim PacketAsString As String = ""

        Dim SelectedFile As String = ""
        ' Process save file dialog box results
        Dim StatusDisplayOfSaveFileSent As Boolean = False

        Dim NetworkUserAndPasswordObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            Try

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                    Dim ByteWriter As New MemoryStream
                    Dim FENREVEL_Packet As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    FENREVEL_Packet.CommandNumber = 135
                    ProtoBuf.Serializer.Serialize(ByteWriter, FENREVEL_Packet)
                    Dim OPCWCFConfigurationInfo As Byte() = ByteWriter.ToArray

                    Dim Result As Byte() = m_OPCWCF.SecureFENREVELProtobuf(OPCWCFConfigurationInfo, NetworkUserAndPasswordObject.User, NetworkUserAndPasswordObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    PacketAsString = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(Result))

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                    ' This legacy request names LastUsedAEOPCServersConfigurationFilePath directly
                    ' as the method, where load passes it to GetWelreZoObject.
                    Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "LastUsedAEOPCServersConfigurationFilePath", New Object() {1}}))

                    PacketAsString = ClassByteConvert.FromByte(Result)(0)

                Else
                    Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "LastUsedAEOPCServersConfigurationFilePath", New Object() {1}}))

                    PacketAsString = ClassByteConvert.FromByte(Result)(0)

                End If

            Catch ex As Exception
                SetAsOffline()
            End Try

        End If

        ' This uses the same chooser rule as load, with the save flag True passed to
        ' FormBrowseFile.
        If (m_LastSelectedWelreZoVersion >= 310) Or ((m_LastSelectedWelreZoVersion >= 257) And (m_RemoteSCADAHostNameSelected <> "" Or (m_SelectedNetworkNode <> "localhost"))) Then
            Dim FormBrowseFileObject As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, PacketAsString, New String() {".AEOPCServers"}, True, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                FormBrowseFileObject.BrowseFilesOnly()
            End If

            If FormBrowseFileObject.ShowDialog.Value Then
                StatusDisplayOfSaveFileSent = True
                SelectedFile = FormBrowseFileObject.TextBoxFileName.Text
                ' A bare name is joined to the shown directory with the server's separator. For
                ' example, directory "/opt/cfg" and name "plant" become "/opt/cfg/plant".
                If Not SelectedFile.Contains(FormBrowseFileObject.m_OSSepChar) Then
                    SelectedFile = FormBrowseFileObject.TextBoxDirectory.Text & FormBrowseFileObject.m_OSSepChar & SelectedFile
                End If

            End If
        Else
            FileDiaglogT.FileName = PacketAsString

            If FileDiaglogT.ShowDialog().Value Then
                StatusDisplayOfSaveFileSent = True
                SelectedFile = FileDiaglogT.FileName
            End If
        End If

        If StatusDisplayOfSaveFileSent Then
            ' A trailing separator means only a directory was chosen, so there is no file name to
            ' save to.
            If SelectedFile.EndsWith("\") Or SelectedFile.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            Else
                ' The extension test ignores case: "plant.aeopcservers" is kept as it is, while
                ' "plant" becomes "plant.AEOPCServers".
                If Not (SelectedFile.ToLower.EndsWith(".aeopcservers")) Then
                    SelectedFile &= ".AEOPCServers"
                End If

                ' Below version 128 nothing is sent and the function falls through to return
                ' False.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    Dim UserAndPasswordObject As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                    Dim ConfigurationValuesArray() As String = Nothing

                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then

                            Dim SVerUPString As New Ver_User_Pass_String
                            SVerUPString.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    SVerUPString.UserName = ""
                                    SVerUPString.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted)
                                End If
                            Else
                                SVerUPString.UserName = UserAndPasswordObject.User
                                SVerUPString.EncryptedPassword = UserAndPasswordObject.PasswordEncrypted
                            End If

                            SVerUPString.StringValue = SelectedFile

                            Dim ByteWriter As New MemoryStream
                            ProtoBuf.Serializer.Serialize(ByteWriter, SVerUPString)
                            Dim NewByteData As Byte() = ByteWriter.ToArray

                            Dim ByteWriter2 As New MemoryStream
                            Dim FENREVEL_Packet As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 88 uses the same packet layout as load's command 89, with
                            ' the target path as data.
                            FENREVEL_Packet.CommandNumber = 88
                            FENREVEL_Packet.DataAsBytes = NewByteData
                            ProtoBuf.Serializer.Serialize(ByteWriter2, FENREVEL_Packet)
                            Dim OPCWCFConfigurationInfo As Byte() = ByteWriter2.ToArray

                            Dim Result As Byte() = m_OPCWCF.SecureFENREVELProtobuf(OPCWCFConfigurationInfo, NetworkUserAndPasswordObject.User, NetworkUserAndPasswordObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            ConfigurationValuesArray = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(Result))

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                            Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "SaveAEOPCServersConfiguration", SelectedFile}}))

                            ConfigurationValuesArray = ClassByteConvert.FromByte(Result)

                        Else
                            Dim Result As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "SaveAEOPCServersConfiguration", SelectedFile}}))

                            ConfigurationValuesArray = ClassByteConvert.FromByte(Result)

                        End If

                    Catch ex As Exception
                        SetAsOffline()
                    End Try

                    If ConfigurationValuesArray Is Nothing Then
                        MessageBox.Show("Error Saving Alarm And Event Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        ' Only PromptForSaveChanges is cleared on a successful save. The saved
                        ' path is then passed on to CheckDefaultConfiguration.
                        If ConfigurationValuesArray(0) = "Success" Then
                            PromptForSaveChanges = False
                            CheckDefaultConfiguration("LoadDefaultAEOPCServersConfiguration", "AEOPCServersConfigurationFilePath", SelectedFile)
                            Return True
                        Else
                            MessageBox.Show(ConfigurationValuesArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads a local CSV file line by line and sends the lines to the server as an alarm and event
    ''' configuration import. On success, it marks the form as changed and re-runs host or node
    ''' selection.
    ''' </summary>
    Private Sub ImportCSVAEConfiguration()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim FileDiaglogT As New Microsoft.Win32.OpenFileDialog
        FileDiaglogT.Filter = "Text documents (.csv)|*.csv" ' Filter files by extension

        ' Process open file dialog box results
        If FileDiaglogT.ShowDialog().Value Then
            ' A dialog that returns True with an empty name is rejected before any file access.
            If FileDiaglogT.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            Else
                Dim FileToImport As String = FileDiaglogT.FileName
                Dim AllLinesInRead() As String = Nothing
                Dim LineCount As Integer = 0
                Dim FileOpennedCorrect As Boolean = False
                Dim StreamReaderT As StreamReader = Nothing
                Try

                    StreamReaderT = New StreamReader(FileToImport)
                    Dim RetrievedLine As String
                    RetrievedLine = StreamReaderT.ReadLine()
                    ReDim Preserve AllLinesInRead(LineCount)
                    AllLinesInRead(LineCount) = RetrievedLine
                    FileOpennedCorrect = True
                    Do While Not (RetrievedLine Is Nothing)
                        RetrievedLine = StreamReaderT.ReadLine()
                        If (Not (RetrievedLine Is Nothing)) AndAlso RetrievedLine.Length > 0 Then
                            LineCount += 1
                            ReDim Preserve AllLinesInRead(LineCount)
                            AllLinesInRead(LineCount) = RetrievedLine
                        End If
                    Loop

                    StreamReaderT.Close()

                Catch ex As Exception

                    ' The "cannot open" message appears only when reading fails before the first
                    ' line is stored. A later failure keeps the lines read so far, and they are
                    ' still sent if enough were read.
                    If Not FileOpennedCorrect Then
                        MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & ControlChars.CrLf & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                    Try
                        ' If the constructor threw, StreamReaderT is Nothing and this Close
                        ' raises; the inner Try swallows that.
                        StreamReaderT.Close()
                    Catch ex2 As Exception

                    End Try
                End Try

                ' LineCount counts kept lines after the first, so at least one non-empty line must
                ' follow it. A header-only file, an empty file or a file that failed to open gives
                ' LineCount 0 and ends silently.
                If LineCount >= 1 Then

                    Dim NetworkUserAndPasswordObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    Dim Result() As String = Nothing

                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                        Dim UserAndPasswordObject As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then

                                ' The plural message type carries every line, the first line
                                ' included, in StringValues.
                                Dim SVerUPString As New Ver_User_Pass_Strings
                                SVerUPString.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        SVerUPString.UserName = ""
                                        SVerUPString.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted)
                                    End If
                                Else
                                    SVerUPString.UserName = UserAndPasswordObject.User
                                    SVerUPString.EncryptedPassword = UserAndPasswordObject.PasswordEncrypted
                                End If

                                SVerUPString.StringValues = AllLinesInRead

                                Dim ByteWriter As New MemoryStream
                                ProtoBuf.Serializer.Serialize(ByteWriter, SVerUPString)

                                Dim NewByteData As Byte() = ByteWriter.ToArray

                                Dim ByteWriter2 As New MemoryStream
                                Dim FENREVEL_Packet As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                    FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' From version 311 with no remote host, command 1176 is used and
                                ' the data is wrapped by ConfigPack with the ComputeABAsString
                                ' value and BaseInstanceID. Remote hosts and older versions get
                                ' command 176 with the plain data.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                    FENREVEL_Packet.CommandNumber = 1176
                                    NewByteData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), NewByteData)
                                Else
                                    FENREVEL_Packet.CommandNumber = 176
                                End If
                                FENREVEL_Packet.DataAsBytes = NewByteData
                                ProtoBuf.Serializer.Serialize(ByteWriter2, FENREVEL_Packet)
                                Dim OPCWCFConfigurationInfo As Byte() = ByteWriter2.ToArray

                                Dim ResultAsBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(OPCWCFConfigurationInfo, NetworkUserAndPasswordObject.User, NetworkUserAndPasswordObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                                Result = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ResultAsBytes))

                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                                Dim ResultAsBytes As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "AEOPCServersCSVImport", AllLinesInRead}}))

                                Result = ClassByteConvert.FromByte(ResultAsBytes)

                            Else
                                Dim ResultAsBytes As Byte() = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, UserAndPasswordObject.User, UserAndPasswordObject.PasswordEncrypted, "AEOPCServersCSVImport", AllLinesInRead}}))

                                Result = ClassByteConvert.FromByte(ResultAsBytes)

                            End If

                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If

                    ' Result is Nothing when the version is below 128 or the request threw.
                    If Result Is Nothing Then
                        MessageBox.Show("Error Importing Alarm and Event Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    ' Setting PromptForSaveChanges makes a later load ask before discarding the
                    ' imported changes. The server's message is shown as the import status.
                    If Result(0) = "Success" Then
                        PromptForSaveChanges = True
                        MessageBox.Show(Result(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                        ' LDCIsSelected decides which selection routine runs again after a
                        ' successful import.
                        If LDCIsSelected Then
                            SelectRemoteSCADAHost()
                        Else
                            SelectNetworkNode(False, False, "", "")
                        End If
                    Else
                        MessageBox.Show(Result(1), "Error during CSV Import", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                End If ' End If LineCount >= 1

            End If
        End If

    End Sub

End Class
