' Lets the user save the current report configuration as a ".Reports" file on the engine host, or
' import report settings from a local CSV file and send them to the engine. Both methods need
' m_OPCWCF first and pick their wire format from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. At
' 128 and above they call the engine; from 300, when UseProtobuf() is true, they send an OASPacket
' with a command number through SecureFENREVELProtobuf, and otherwise an object array through
' SecureWelreZo. When m_RemoteSCADAHostNameSelected is not empty, every request is routed to that
' remote host. Both read a String() reply where element 0 is "Success" or element 1 holds the
' message, and any exception during the call runs SetAsOffline.
Imports System.IO
Imports System.Windows

Imports Xceed.Wpf.Toolkit
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports QRCoder
Imports Microsoft.Win32

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    '------------------------------------------------------------------------
    Private Sub SaveReportConfiguration(sender As Object, e As EventArgs)
        'This data is saved directly as a file - it is not set as part of a property in memory
        If m_OPCWCF Is Nothing Then
            ' Without a service connection no call below can work, so the save stops here before
            ' any dialog is shown.
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub 'Do not attempt Save
        End If
        ' Configure save file dialog box
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.FileName = "" ' Default file name
        ' Only used by the local SaveFileDialog branch; the engine-side browser gets its own
        ' ".Reports" filter.
        dlg.Filter = "Report Files | *.Reports" ' Filter files by extension

        Dim FileName As String = ""
        Dim DefaultDirectoryAndFile As String = ""
        ' This network-level user is sent as the outer credentials of every protobuf packet in
        ' this method; the credentials placed inside the save payload come from GetUserAndPassword
        ' below.
        Dim User As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Asks the engine for the last used report path so the dialog can open on it; below 128,
        ' or if the call throws, FileName stays empty and the dialog opens with no suggestion.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                    Dim memoryStream As New MemoryStream
                    Dim obj1 As New OASPacket
                    ' A non-empty remote host name switches the packet to the remote-host plugin
                    ' version and marks it as a remote request for that host; the same pattern is
                    ' repeated for every packet in this file.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        obj1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        obj1.LDCMode = LDC_Handling_Modes.Remote_Request
                        obj1.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        obj1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 120 carries no data payload; its reply is a single
                    ' protobuf-serialized String holding the path.
                    obj1.CommandNumber = 120
                    ProtoBuf.Serializer.Serialize(memoryStream, obj1)
                    Dim bytesPacket As Byte() = memoryStream.ToArray
                    Dim bytesReturn As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytesPacket, User.User, User.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    FileName = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(bytesReturn))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' Legacy call for a remote host: the array starts with 2, 1, the host name
                        ' and an empty string before the method name and its arguments, while the
                        ' local form starts with 1. Element 0 of the decoded reply is the path.
                        FileName = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedReportConfigurationFilePath", New Object() {1}})))(0)
                    Else
                        FileName = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetLastUsedReportConfigurationFilePath", New Object() {1}})))(0)
                    End If

                End If
            Catch ex As Exception
                ' A failed call is treated as a lost connection; the method still continues to the
                ' file dialog.
                SetAsOffline()
            End Try
        End If

        Dim ItemSelectedInFileBrowser As Boolean = False
        'For Engine changed to Support BaseDirectory from 3.1.0 reports can be saved in base directory which is not necessarily equal to BasePath 
        If m_LastSelectedWelreZoVersion >= 310 Or (m_LastSelectedWelreZoVersion >= 257 And (m_RemoteSCADAHostNameSelected <> "" Or m_SelectedNetworkNode <> "localhost")) Then

            Dim FileBrowser As New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, FileName, {".Reports"}, True, m_IsLinuxOS)
            ' From 310 only a file is picked here, so a name without a directory is joined to the
            ' browser's current directory below.
            If m_LastSelectedWelreZoVersion >= 310 Then 'from Version 3.1.0 Reports can be stored in subfolder of base directory so only files are selected here
                FileBrowser.BrowseFilesOnly()
            End If
            If FileBrowser.ShowDialog() Then
                ItemSelectedInFileBrowser = True
                DefaultDirectoryAndFile = FileBrowser.TextBoxFileName.Text
                ' Example: directory "C:\Reports" and name "plant" with separator "\" give
                ' "C:\Reports\plant"; a name that already contains the separator is used as typed.
                If Not DefaultDirectoryAndFile.Contains(FileBrowser.m_OSSepChar) Then
                    DefaultDirectoryAndFile = FileBrowser.TextBoxDirectory.Text & FileBrowser.m_OSSepChar & DefaultDirectoryAndFile
                End If
            End If
        Else
            dlg.FileName = FileName
            If dlg.ShowDialog() Then
                ItemSelectedInFileBrowser = True
                DefaultDirectoryAndFile = dlg.FileName
            End If
        End If
        ' Stays Nothing unless one of the calls below returns a reply.
        Dim strBuf As String()

        If ItemSelectedInFileBrowser Then
            ' Save Configuration

            If DefaultDirectoryAndFile.EndsWith("\") Or DefaultDirectoryAndFile.EndsWith("/") Then
                MessageBox.Show("File Name must be specified after directory name", "Error - File name was blank", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ' Normalizes the extension case-insensitively: "plant.report" becomes
                ' "plant.reports", "plant.REPORTS" is kept as it is, and "plant" becomes
                ' "plant.Reports".
                If Not DefaultDirectoryAndFile.ToLower.EndsWith(".reports") Then
                    If DefaultDirectoryAndFile.ToLower.EndsWith(".report") Then
                        DefaultDirectoryAndFile &= "s"
                    Else
                        DefaultDirectoryAndFile &= ".Reports"
                    End If
                End If
                ' Below 128 no save request is sent, so nothing is written and no message is
                ' shown.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' Unlike the outer credentials, these take the selected remote host into
                    ' account.
                    Dim User_Pass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim memoryStream As New MemoryStream
                            ' From 314 the payload carries a second string with the contents of
                            ' the local instance.guid file.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
                                Dim guidCode As String = ""
                                Try
                                    ' A missing or unreadable instance.guid is ignored and
                                    ' guidCode stays "", so the save still goes ahead.
                                    Dim instanceGuid = IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
                                    guidCode = System.Text.Encoding.UTF8.GetString(instanceGuid)
                                Catch ex As Exception
                                End Try
                                Dim obj2 As New Ver_User_Pass_String_String
                                obj2.Version = 1
                                ' For a remote host the user name is cleared and the password
                                ' field carries ComputeABAsString of user and password; for a
                                ' local engine neither field is set at all.
                                If Not m_RemoteSCADAHostNameSelected = "" Then
                                    obj2.UserName = ""
                                    obj2.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted)
                                End If
                                obj2.StringValue1 = DefaultDirectoryAndFile
                                obj2.StringValue2 = guidCode
                                ProtoBuf.Serializer.Serialize(memoryStream, obj2)
                            Else

                                Dim obj2 As New Ver_User_Pass_String
                                obj2.Version = 1
                                ' Below 311 the plain user name and encrypted password go in the
                                ' payload; from 311 the same rule as for the 314 payload applies.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    obj2.UserName = User_Pass.User
                                    obj2.EncryptedPassword = User_Pass.PasswordEncrypted
                                Else  'Version 3.1.1 and later
                                    If Not m_RemoteSCADAHostNameSelected = "" Then
                                        obj2.UserName = ""
                                        obj2.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted)
                                    End If
                                End If

                                obj2.StringValue = DefaultDirectoryAndFile
                                ProtoBuf.Serializer.Serialize(memoryStream, obj2)
                            End If


                            Dim bytesData As Byte() = memoryStream.ToArray

                            Dim memoryStream2 As New MemoryStream
                            Dim obj1 As New OASPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                obj1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                obj1.LDCMode = LDC_Handling_Modes.Remote_Request
                                obj1.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                obj1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 95 is the save request; the serialized inner payload rides
                            ' in DataAsBytes, so it must be fully built before this packet is
                            ' serialized.
                            obj1.CommandNumber = 95
                            obj1.DataAsBytes = bytesData
                            ProtoBuf.Serializer.Serialize(memoryStream2, obj1)
                            Dim bytesPacket As Byte() = memoryStream2.ToArray
                            Dim bytesReturn As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytesPacket, User.User, User.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' The reply is a String array: "Success" in element 0, or an error
                            ' message in element 1.
                            strBuf = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(bytesReturn))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                strBuf = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSaveReportConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, DefaultDirectoryAndFile}})))
                            Else
                                strBuf = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSaveReportConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, DefaultDirectoryAndFile}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                    ' A Nothing reply means the call threw or the engine returned none; the user
                    ' is told the save failed.
                    If strBuf Is Nothing Then
                        MessageBox.Show("Error Saving Report Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    ElseIf strBuf(0) = "Success" Then
                        ' The configuration now matches a file, so the form no longer asks to save
                        ' changes.
                        PromptForSaveChanges = False
                        ' Hands the saved path to CheckDefaultConfiguration together with the
                        ' names of the default-load flag and the path property.
                        CheckDefaultConfiguration("LoadDefaultReportConfiguration", "ReportConfigurationFilePath", DefaultDirectoryAndFile)
                    Else
                        MessageBox.Show(strBuf(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a local CSV file line by line and sends all lines to the engine as report settings,
    ''' then reselects the current host or node on success. The CSV is read on this machine and only
    ''' its text is sent, unlike the save, which writes on the engine side.
    ''' </summary>
    Private Sub ImportCSVReportConfiguration()
        'This data is saved directly as a file - it is not set as part of a property in memory
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub 'Do not attempt Save
        End If
        ' Configure open file dialog box
        Dim dlg As New OpenFileDialog()
        ' Only the local file system is browsed here, whatever the engine version.
        dlg.Filter = "Text documents (.csv)|*.csv" ' Filter files by extension

        ' Show open file dialog box
        If dlg.ShowDialog() Then
            ' Save Configuration

            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' Set before the file is read, so even a failed import leaves the form asking to save
            ' changes.
            PromptForSaveChanges = True
            Dim FileName As String = dlg.FileName


            Dim sr As StreamReader
            Dim ln As String
            Dim CSVBuff() As String
            Dim i As Integer = 0
            Dim FileOpened As Boolean = False
            Try

                sr = New StreamReader(FileName)
                ln = sr.ReadLine()
                ' The first line is stored at index 0 whatever it holds, so the array always has
                ' at least one element once the file opens.
                ReDim Preserve CSVBuff(i)

                CSVBuff(i) = ln
                FileOpened = True
                ' Empty lines after the first are skipped; i always indexes the last stored line.
                While ln IsNot Nothing
                    ln = sr.ReadLine()
                    If ln IsNot Nothing AndAlso ln.Length > 0 Then
                        i += 1
                        ReDim Preserve CSVBuff(i)
                        CSVBuff(i) = ln
                    End If

                End While
                sr.Close()
            Catch ex As Exception
                ' Only an open failure gets this message; an error after the first read is silent
                ' and the lines already read are still sent.
                If Not FileOpened Then MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & ControlChars.NewLine & _
                                                       "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    sr.Close()
                Catch ex1 As Exception
                End Try
            End Try
            ' Example: a file with a first line and three data rows ends with i = 3 and four
            ' strings; a file with only one non-empty line gives i = 0 and nothing is sent.
            If i >= 1 Then
                ' Outer packet credentials are the network-level user, as in the save method.
                Dim User_Pass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Dim strBuf As String()
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' These credentials, which take the remote host into account, go inside the
                    ' import payload or the legacy argument list.
                    Dim User_Pass_Remote As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim memoryStream As New MemoryStream
                            ' From 314 the instance.guid text travels in StringValue alongside all
                            ' CSV lines in StringValues.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
                                Dim obj2 As New Ver_User_Pass_String_Strings
                                obj2.Version = 1
                                ' For a remote host the user name is cleared and the password
                                ' field holds ComputeABAsString of the remote user and password;
                                ' for a local engine both stay unset.
                                If Not m_RemoteSCADAHostNameSelected = "" Then
                                    obj2.UserName = ""
                                    obj2.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass_Remote.User, User_Pass_Remote.PasswordEncrypted)
                                End If
                                Dim guidCode As String = ""
                                Try
                                    Dim instanceGuid = IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
                                    guidCode = System.Text.Encoding.UTF8.GetString(instanceGuid)
                                Catch ex As Exception
                                End Try
                                obj2.StringValue = guidCode
                                obj2.StringValues = CSVBuff
                                ProtoBuf.Serializer.Serialize(memoryStream, obj2)
                            Else
                                Dim obj2 As New Ver_User_Pass_Strings
                                obj2.Version = 1
                                ' Below 311 the plain remote user name and encrypted password are
                                ' placed in the payload.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    obj2.UserName = User_Pass_Remote.User
                                    obj2.EncryptedPassword = User_Pass_Remote.PasswordEncrypted
                                Else  'Version 3.1.1 and later
                                    If Not m_RemoteSCADAHostNameSelected = "" Then
                                        obj2.UserName = ""
                                        obj2.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass_Remote.User, User_Pass_Remote.PasswordEncrypted)
                                    End If
                                End If

                                obj2.StringValues = CSVBuff
                                ProtoBuf.Serializer.Serialize(memoryStream, obj2)
                            End If
                            Dim bytesData As Byte() = memoryStream.ToArray

                            Dim memoryStream2 As New MemoryStream
                            Dim obj1 As New OASPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                obj1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                obj1.LDCMode = LDC_Handling_Modes.Remote_Request
                                obj1.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                obj1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' A local engine at 311 or later gets command 1269 with the payload
                            ' wrapped by ConfigPack, using the ComputeABAsString value and the
                            ' service's BaseInstanceID; remote hosts and older engines get command
                            ' 269 with the payload unchanged.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                obj1.CommandNumber = 1269
                                ' Wrapping must happen before bytesData is assigned to
                                ' DataAsBytes, otherwise the unwrapped bytes would be sent.
                                bytesData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(User_Pass_Remote.User, User_Pass_Remote.PasswordEncrypted), m_OPCWCF.BaseInstanceID, bytesData)
                            Else
                                obj1.CommandNumber = 269
                            End If
                            obj1.DataAsBytes = bytesData
                            ProtoBuf.Serializer.Serialize(memoryStream2, obj1)
                            Dim bytesPacket As Byte() = memoryStream2.ToArray
                            Dim bytesReturn As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytesPacket, User_Pass.User, User_Pass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            strBuf = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(bytesReturn))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' Legacy remote form: prefix 2, 1, host and "" before
                                ' "SecureCSVImportReports"; the whole CSV line array is passed as
                                ' one argument.
                                strBuf = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportReports", New Object() {1, User_Pass_Remote.User, User_Pass_Remote.PasswordEncrypted, CSVBuff}})))
                            Else
                                strBuf = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportReports", New Object() {1, User_Pass_Remote.User, User_Pass_Remote.PasswordEncrypted, CSVBuff}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try

                End If
                ' Below 128, or after a failed call, strBuf is Nothing and this error is shown.
                If strBuf Is Nothing Then
                    MessageBox.Show("Error Importing Report Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                ElseIf strBuf(0) = "Success" Then
                    ' On success element 1 holds a status text from the engine, shown as
                    ' information.
                    MessageBox.Show(strBuf(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' The selection is run again for whichever target is active, either the remote
                    ' host or the network node.
                    If LDCIsSelected Then
                        SelectRemoteSCADAHost()
                    Else
                        SelectNetworkNode(False, False, "", "")
                    End If
                    ' Set again after the reselection, so the form still asks to save the imported
                    ' settings.
                    PromptForSaveChanges = True
                Else
                    MessageBox.Show(strBuf(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        End If
    End Sub

End Class
