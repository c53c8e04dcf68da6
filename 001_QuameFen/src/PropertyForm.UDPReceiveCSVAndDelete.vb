' Handles three UDP receive configuration operations against the selected engine service: removing
' one port, importing rows from a CSV file, and exporting a header and rows to a CSV file. Each
' operation first checks m_OPCWCF. It then picks a request format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf. At version 300 and above
' with protobuf enabled, a request message is serialized into the DataAsBytes of a FENREVELPacket
' and sent through SecureFENREVELProtobuf. Otherwise a nested object array is converted with
' ClassByteConvert and sent through SecureWelreZo. When m_RemoteSCADAHostNameSelected is not
' empty, both formats address that host, and any exception during a service call runs
' SetAsOffline.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports QuameFen.NetworkRoutines
Imports QuameFen.SharedData
Imports QuameFen.SharedUtilities
Imports FENREVEL_API
Imports System.ServiceModel
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Control
    ''' <summary>
    ''' Asks for confirmation, then asks the service to remove the UDP receive entry for PortNumber.
    ''' Only on a reported success does it mark the form as changed and call
    ''' SecureGetUDPReceive(True). Sender and e are not read. Versions below 97 get an update
    ''' notice. From 97 to 127 no request is sent, so ReturnResults stays Nothing and the deletion
    ''' error message is shown. From 128 upward the request goes out in one of the formats chosen
    ''' below.
    ''' </summary>
    Private Sub DeleteUDPReceive(Sender As Object, e As RoutedEventArgs, PortNumber As Integer)
        ' Every later branch calls members of m_OPCWCF, so the method stops here with a message
        ' when no service has been selected.
        If m_OPCWCF Is Nothing Then MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
        ' Only a Yes answer continues; No closes the prompt and leaves the port in place.
        If MessageBox.Show("Delete Port Number", "Delete Selected Port", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Dim ReturnResults() As String
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 97 Then

                ' Payload for the object-array format only. Slot 0 is payload version 1, and slots
                ' 1 and 2 both carry the port, once as passed and once through Convert.ToInt32,
                ' which yields the same Integer.
                Dim UDPReceiveObjects(2) As Object
                UDPReceiveObjects(0) = 1 'Version
                UDPReceiveObjects(1) = PortNumber
                UDPReceiveObjects(2) = Convert.ToInt32(PortNumber)

                ' SelectedNetworkUser supplies the credentials passed alongside the packet to
                ' SecureFENREVELProtobuf, while SelectedUser below supplies the credentials placed
                ' inside the request itself.
                Dim SelectedNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then 'Use new security
                    Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        ' Because And is used rather than AndAlso, m_OPCWCF.UseProtobuf is read
                        ' even when the version is below 300; the guard at the top keeps m_OPCWCF
                        ' from being Nothing here.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then 'Tag Editor Extended with secure binary protobuf
                            Dim Ver_User_Pass_IP_Port As New Add_IPAddress_And_Port
                            Ver_User_Pass_IP_Port.Version = 1
                            ' Credential placement depends on version. Below 311 the user name and
                            ' encrypted password go in as stored. At 311 and above with a remote
                            ' host, the user name is empty and EncryptedPassword holds
                            ' ABFunctions.ComputeABAsString of the two. At 311 and above without a
                            ' remote host, both fields are left unset.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                Ver_User_Pass_IP_Port.UserName = SelectedUser.User
                                Ver_User_Pass_IP_Port.EncryptedPassword = SelectedUser.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    Ver_User_Pass_IP_Port.UserName = ""
                                    Ver_User_Pass_IP_Port.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                                End If
                            End If
                            Ver_User_Pass_IP_Port.Port = PortNumber
                            Dim InStream As New IO.MemoryStream
                            ' The request is serialized twice: first the Add_IPAddress_And_Port
                            ' message on its own, then those bytes as DataAsBytes inside the outer
                            ' packet. The receiver therefore decodes the packet before the
                            ' request.
                            ProtoBuf.Serializer.Serialize(Of Add_IPAddress_And_Port)(InStream, Ver_User_Pass_IP_Port)
                            Dim Ver_User_Pass_IP_PortByte() As Byte = InStream.ToArray
                            Dim OutStream As New IO.MemoryStream
                            Dim MyFENREVELPacket As New FENREVELPacket
                            ' A selected remote host switches the packet to the V2 version, with
                            ' Remote_Request mode and the host name in LDCHost; otherwise the V1
                            ' version with no host is used. Every protobuf request in this class
                            ' repeats the same choice.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                MyFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                MyFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            MyFENREVELPacket.CommandNumber = 193
                            MyFENREVELPacket.DataAsBytes = Ver_User_Pass_IP_PortByte
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(OutStream, MyFENREVELPacket)
                            Dim MyFENREVELPacketByte() As Byte = OutStream.ToArray
                            ' The final argument is True exactly when a remote host is selected,
                            ' matching the packet version chosen above.
                            Dim returnvalue() As Byte = m_OPCWCF.SecureFENREVELProtobuf(MyFENREVELPacketByte, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ReturnResults_FENREVEL_Protobuf_MS As New MemoryStream(returnvalue)
                            ' The reply bytes are read as a string array, which the checks below
                            ' treat as a status at index 0 and a message at index 1.
                            ReturnResults = ProtoBuf.Serializer.Deserialize(Of String())(ReturnResults_FENREVEL_Protobuf_MS)
                        Else
                            ' Object-array format. The remote form has six slots: envelope value
                            ' 2, 1, the host name, an empty string, the method name and the
                            ' argument array. The local form has three: 1, the method name and the
                            ' argument array. In both, SecureArgs holds version 1, user, encrypted
                            ' password, the operation name and the port payload.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Temp(5) As Object
                                Temp(0) = 2
                                Temp(1) = 1
                                Temp(2) = m_RemoteSCADAHostNameSelected
                                Temp(3) = ""
                                Temp(4) = "SecureSetWelreZoObject"
                                Dim SecureArgs(4) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "RemoveUDPReceiveIPAddress"
                                SecureArgs(4) = UDPReceiveObjects
                                Temp(5) = SecureArgs
                                ' ClassByteConvert turns the object array into bytes for
                                ' SecureWelreZo and turns the returned bytes back into the result
                                ' array.
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            Else
                                Dim Temp(2) As Object
                                Temp(0) = 1
                                Temp(1) = "SecureSetWelreZoObject"
                                Dim SecureArgs(4) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "RemoveUDPReceiveIPAddress"
                                SecureArgs(4) = UDPReceiveObjects
                                Temp(2) = SecureArgs
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception while building, sending or decoding marks the form
                        ' offline; ReturnResults then stays Nothing and the error message below is
                        ' shown.
                        SetAsOffline()
                    End Try
                End If
                If ReturnResults Is Nothing Then
                    MessageBox.Show("Error in Deleting Port Number", "Port Number Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' Requires an exact match on Success. Any other status shows the service's
                    ' text from index 1 and leaves PromptForSaveChanges untouched.
                    If ReturnResults(0) = "Success" Then
                        ' Flags the configuration as changed, so the CSV import in this class asks
                        ' before loading over it.
                        PromptForSaveChanges = True
                    Else
                        MessageBox.Show(ReturnResults(1), "Port Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If
            Else
                MessageBox.Show("Update " & OEM_Engine_Service & " to obtain new feature", "This version of the " & OEM_Engine_Service & " does not support UDP Receive", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' Reached only after a reported success, since every other path exits first.
            SecureGetUDPReceive(True)
        End If
    End Sub
    ''' <summary>
    ''' Reads a CSV file chosen by the user into a string array and sends the whole array to the
    ''' service as one import request. It then re-selects the current remote host or network node
    ''' and reports the service's message. Confirmation prompts protect unapplied or unsaved
    ''' changes. Versions below 60 send nothing and report Failure.
    ''' </summary>
    Private Sub ImportCSVUDPReceiveConfiguration()
        If m_OPCWCF Is Nothing Then MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
        Dim OFD As New Microsoft.Win32.OpenFileDialog
        OFD.FileName = ""
        OFD.Filter = "CSV Files | *.csv"
        ' There are two separate confirmations: m_ApplyChanges covers edits not yet applied and
        ' PromptForSaveChanges covers changes not yet saved. Answering anything but Yes to either
        ' leaves all state untouched.
        If m_ApplyChanges Then 'Confirm that the Changes should not be applied
            If Not MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then Exit Sub 'Abort unless Yes is selected
        End If
        If PromptForSaveChanges Then 'Confirm that the changes should not be saved
            If Not MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then Exit Sub 'Abort unless Yes is selected
        End If
        ' Both flags are cleared before the file dialog opens, so they stay cleared even if the
        ' user then cancels the dialog.
        m_NameChanged = False
        m_ApplyChanges = False
        ' ShowDialog returns a nullable Boolean; .Value is True only when the user confirmed a
        ' file.
        If OFD.ShowDialog().Value Then 'Get UDP Receive Filename to import
            If OFD.FileName = "" Then MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
            Dim FileName As String = OFD.FileName
            Dim sr As StreamReader
            Dim LineFromFile As String
            Dim hlString As String() = Nothing
            Dim Cnt As Integer = 0
            Dim OpenSuccess As Boolean = False
            Try
                sr = New StreamReader(FileName) 'Open CSV File
                ' The first row is stored at index 0 even when it is empty or Nothing, so the
                ' header always occupies hlString(0); later rows are appended only when non-empty.
                LineFromFile = sr.ReadLine 'get first row
                'handle the row
                ReDim Preserve hlString(Cnt)
                hlString(Cnt) = LineFromFile
                ' Set after the first read succeeds, so the file-in-use message below appears only
                ' when opening the file or that first read fails.
                OpenSuccess = True
                ' Each non-empty line grows the array by one with ReDim Preserve, and blank lines
                ' are skipped. For lines Header, A, blank, B the result is {Header, A, B} with Cnt
                ' 2. The loop ends after ReadLine returns Nothing at end of file.
                Do Until LineFromFile Is Nothing
                    LineFromFile = sr.ReadLine 'get next row
                    If LineFromFile IsNot Nothing AndAlso LineFromFile.Length > 0 Then
                        Cnt += 1
                        ReDim Preserve hlString(Cnt)
                        hlString(Cnt) = LineFromFile
                    End If
                Loop
                sr.Close()
            Catch ex As Exception
                If OpenSuccess = False Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbNewLine & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' sr is Nothing when the StreamReader constructor threw, so Close can itself
                ' throw; that exception is discarded.
                Try
                    sr.Close()
                Catch ex2 As Exception
                End Try
            End Try
            ' Cnt counts rows after the first, so a file holding only a header, or nothing at all,
            ' ends here without a message.
            If Cnt < 1 Then Exit Sub
            ' Stays Failure for versions below 60, where no request is sent but the message box at
            ' the end still appears.
            Dim RetMessage As String = "Failure"
            Dim ReturnResults() As String
            Dim SelectedNetworkUser As ClassUserAndPassword
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                SelectedNetworkUser = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then 'Tag Editor Extended with secure binary protobuf
                        Dim Ver_User_Pass_Strings As New Ver_User_Pass_Strings
                        Ver_User_Pass_Strings.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Ver_User_Pass_Strings.UserName = SelectedUser.User
                            Ver_User_Pass_Strings.EncryptedPassword = SelectedUser.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Ver_User_Pass_Strings.UserName = ""
                                Ver_User_Pass_Strings.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                            End If
                        End If
                        ' The full array is sent, so the service receives the header row at index
                        ' 0 followed by the data rows.
                        Ver_User_Pass_Strings.StringValues = hlString
                        Dim InStream As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(InStream, Ver_User_Pass_Strings)
                        Dim Data() As Byte = InStream.ToArray
                        Dim OutStream As New IO.MemoryStream
                        Dim MyFENREVELPacket As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            MyFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            MyFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            MyFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            MyFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' At 311 and above without a remote host, command 1174 is used and the
                        ' payload is wrapped by ABFunctions.ConfigPack with the computed value and
                        ' m_OPCWCF.BaseInstanceID. Remote hosts and older versions use command 174
                        ' with the unwrapped payload. In the local case, the export routine passes
                        ' the same BaseInstanceID to ConfigUnPack.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            MyFENREVELPacket.CommandNumber = 1174
                            Data = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted), m_OPCWCF.BaseInstanceID, Data)
                        Else
                            MyFENREVELPacket.CommandNumber = 174
                        End If
                        MyFENREVELPacket.DataAsBytes = Data
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(OutStream, MyFENREVELPacket)
                        Dim MyFENREVELPacketByte() As Byte = OutStream.ToArray
                        Dim returnvalue() As Byte = m_OPCWCF.SecureFENREVELProtobuf(MyFENREVELPacketByte, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim ReturnResults_FENREVEL_Protobuf_MS As New MemoryStream(returnvalue)
                        ReturnResults = ProtoBuf.Serializer.Deserialize(Of String())(ReturnResults_FENREVEL_Protobuf_MS)
                    Else
                        ' Uses the same object-array envelopes as the delete routine, with
                        ' operation name UDPReceiveCSVImport and the row array as payload.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim Temp(5) As Object
                            Temp(0) = 2
                            Temp(1) = 1
                            Temp(2) = m_RemoteSCADAHostNameSelected
                            Temp(3) = ""
                            Temp(4) = "SecureSetWelreZoObject"
                            Dim SecureArgs(4) As Object
                            SecureArgs(0) = 1
                            SecureArgs(1) = SelectedUser.User
                            SecureArgs(2) = SelectedUser.PasswordEncrypted
                            SecureArgs(3) = "UDPReceiveCSVImport"
                            SecureArgs(4) = hlString
                            Temp(5) = SecureArgs
                            ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                        Else
                            Dim Temp(2) As Object
                            Temp(0) = 1
                            Temp(1) = "SecureSetWelreZoObject"
                            Dim SecureArgs(4) As Object
                            SecureArgs(0) = 1
                            SecureArgs(1) = SelectedUser.User
                            SecureArgs(2) = SelectedUser.PasswordEncrypted
                            SecureArgs(3) = "UDPReceiveCSVImport"
                            SecureArgs(4) = hlString
                            Temp(2) = SecureArgs
                            ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                        End If
                    End If
                Catch ex As Exception
                    ' On an exception ReturnResults stays Nothing, which selects the generic error
                    ' text below.
                    SetAsOffline()
                End Try
                If ReturnResults Is Nothing Then
                    RetMessage = "Error Importing UDP Receve Interfaces"
                Else
                    ' Index 1 is shown whatever the status at index 0, so success and service-side
                    ' errors both reach the user through the same box.
                    RetMessage = ReturnResults(1)
                End If
                ' Re-selects whichever target is current, remote host or network node, before the
                ' result is shown.
                If LDCIsSelected Then
                    SelectRemoteSCADAHost()
                Else
                    SelectNetworkNode(False, False, "", "")
                End If
                ' Set after every attempt that reached the service call, including failed ones.
                PromptForSaveChanges = True
            End If
            ' Shown with an information icon for both success and failure.
            MessageBox.Show(RetMessage, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub
    ''' <summary>
    ''' Writes a CSV file: first the header string fetched from the service, then one line per row
    ''' returned by a second request. The header is requested only at version 128 and above. An
    ''' empty header stops the export before the file is created, so versions below 128 always end
    ''' at the header error. Failures after the file is opened close the writer and leave whatever
    ''' was already written.
    ''' </summary>
    Private Sub ExportCSVUDPReceiveConfiguration()
        Dim sw As StreamWriter
        Dim IsError As Boolean = False
        If m_OPCWCF Is Nothing Then MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
        Dim OFD As New Microsoft.Win32.SaveFileDialog
        OFD.Filter = "Text documents (.csv)|*.csv"
        OFD.FileName = ""
        OFD.Filter = "CSV Files | *.csv"
        If OFD.ShowDialog().Value Then
            If OFD.FileName = "" Then MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
            Try
                Dim CSVHeaderString As String = ""
                Dim UDPReceiveCSVFileName As String = OFD.FileName
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim SelectedNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then 'Tag Editor Extended with secure binary protobuf
                            Dim OutStream As New IO.MemoryStream
                            Dim MyFENREVELPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                MyFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                MyFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' The header request carries no DataAsBytes and no credentials inside
                            ' the packet; only the network user passed to SecureFENREVELProtobuf
                            ' accompanies it.
                            MyFENREVELPacket.CommandNumber = 183
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(OutStream, MyFENREVELPacket)
                            Dim MyFENREVELPacketByte() As Byte = OutStream.ToArray
                            Dim returnvalue() As Byte = m_OPCWCF.SecureFENREVELProtobuf(MyFENREVELPacketByte, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim ReturnResults_FENREVEL_Protobuf_MS As New MemoryStream(returnvalue)
                            ' This reply is read as a single string, unlike the string arrays used
                            ' by the other protobuf requests, and becomes the header line.
                            CSVHeaderString = ProtoBuf.Serializer.Deserialize(Of String)(ReturnResults_FENREVEL_Protobuf_MS)
                        Else
                            Dim ReturnResults() As Object
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Temp(5) As Object
                                Temp(0) = 2
                                Temp(1) = 1
                                Temp(2) = m_RemoteSCADAHostNameSelected
                                Temp(3) = ""
                                ' Object-array request for the header through
                                ' SecureGetWelreZoObject. SecureArgs has four slots because the
                                ' operation name UDPReceiveCSVHeaderString carries no payload.
                                Temp(4) = "SecureGetWelreZoObject"
                                Dim SecureArgs(3) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "UDPReceiveCSVHeaderString"
                                Temp(5) = SecureArgs
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            Else
                                Dim Temp(2) As Object
                                Temp(0) = 1
                                Temp(1) = "SecureGetWelreZoObject"
                                Dim SecureArgs(3) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "UDPReceiveCSVHeaderString"
                                Temp(2) = SecureArgs
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            End If
                            ' A Nothing reply shows a message but does not exit; CSVHeaderString
                            ' is still empty, so the check below exits instead.
                            If ReturnResults Is Nothing Then
                                MessageBox.Show("Error obtaining Live Data Cloud Servers CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Else
                                ' Index 0 holds the status, and index 1 holds the header text on
                                ' success or the error text otherwise.
                                If ReturnResults(0).ToString = "Success" Then
                                    CSVHeaderString = CType(ReturnResults(1).ToString, String)
                                Else
                                    MessageBox.Show(ReturnResults(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Marks the form offline; the header stays empty and the check below ends
                        ' the export.
                        SetAsOffline()
                    End Try
                End If
                ' Checked before the StreamWriter is created, so a failed header fetch never
                ' creates or overwrites the chosen file.
                If CSVHeaderString = "" Then MessageBox.Show("Error obtaining Live Data Cloud Servers CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
                ' The StreamWriter overwrites an existing file rather than appending to it.
                sw = New System.IO.StreamWriter(UDPReceiveCSVFileName)
                sw.WriteLine(CSVHeaderString)
                ' True whenever reached, since getting here needs a non-empty header, which only
                ' versions 128 and above can produce.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                    Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim SelectedNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then 'Tag Editor Extended with secure binary protobuf
                            ' Credentials are placed by version exactly as in the delete request,
                            ' carried in a Ver_User_Pass message with no other data, and sent as
                            ' command 188.
                            Dim Ver_User_Pass As New Ver_User_Pass
                            Ver_User_Pass.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                Ver_User_Pass.UserName = SelectedUser.User
                                Ver_User_Pass.EncryptedPassword = SelectedUser.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    Ver_User_Pass.UserName = ""
                                    Ver_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                                End If
                            End If
                            Dim InStream As New IO.MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(InStream, Ver_User_Pass)
                            Dim Ver_User_PassByte() As Byte = InStream.ToArray
                            Dim OutStream As New IO.MemoryStream
                            Dim MyFENREVELPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                MyFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                MyFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                MyFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            MyFENREVELPacket.CommandNumber = 188
                            MyFENREVELPacket.DataAsBytes = Ver_User_PassByte
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(OutStream, MyFENREVELPacket)
                            Dim MyFENREVELPacketByte() As Byte = OutStream.ToArray
                            Dim returnvalue() As Byte = m_OPCWCF.SecureFENREVELProtobuf(MyFENREVELPacketByte, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim InvalidSecurityAccess As Boolean = False
                            Dim ReturnResults() As String
                            ' At 311 and above the reply first goes through
                            ' ABFunctions.ConfigUnPack. The second argument is the computed value
                            ' for a remote host and m_OPCWCF.BaseInstanceID otherwise. If
                            ' unpacking throws, a two-element Error result is built and
                            ' deserialization is skipped.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim EncryptedString As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    EncryptedString = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                                Else
                                    EncryptedString = m_OPCWCF.BaseInstanceID
                                End If
                                Try
                                    returnvalue = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted), EncryptedString, returnvalue)
                                Catch ex As Exception
                                    ReDim ReturnResults(1)
                                    ReturnResults(0) = "Error"
                                    ReturnResults(1) = "Invalid security access."
                                    InvalidSecurityAccess = True
                                End Try
                            End If
                            If Not InvalidSecurityAccess Then
                                Dim ReturnResults_FENREVEL_Protobuf_MS As New MemoryStream(returnvalue)
                                ReturnResults = ProtoBuf.Serializer.Deserialize(Of String())(ReturnResults_FENREVEL_Protobuf_MS)
                            End If
                            ' A protobuf reply counts as an error only when its first element is
                            ' exactly Error. Any other array is written out in full, each element
                            ' as one line, and an empty array writes no rows.
                            If ReturnResults.Length > 0 AndAlso ReturnResults(0) = "Error" Then
                                ' The writer is closed before the message, so the file is released
                                ' holding only the header; a failure to close is ignored.
                                Try
                                    sw.Close()
                                Catch ex As Exception

                                End Try
                                MessageBox.Show(ReturnResults(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            Else
                                Dim UDP_Receive_CSV_Arry() As String = CType(ReturnResults, String())
                                If UDP_Receive_CSV_Arry Is Nothing Then
                                    MessageBox.Show("Error", "Error Exporting CSV UDP Receive Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                    IsError = True
                                End If
                                If Not IsError Then
                                    ' Each returned element becomes one line after the header,
                                    ' written as is with no quoting added.
                                    For Each tagtext As String In UDP_Receive_CSV_Arry
                                        sw.WriteLine(tagtext)
                                    Next
                                End If
                            End If
                        Else
                            ' Object-array rows request with operation name UDPReceiveCSVExport;
                            ' on success, index 1 holds the rows as a string array.
                            Dim ReturnResults() As Object
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Temp(5) As Object
                                Temp(0) = 2
                                Temp(1) = 1
                                Temp(2) = m_RemoteSCADAHostNameSelected
                                Temp(3) = ""
                                Temp(4) = "SecureGetWelreZoObject"
                                Dim SecureArgs(3) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "UDPReceiveCSVExport"
                                Temp(5) = SecureArgs
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            Else
                                Dim Temp(2) As Object
                                Temp(0) = 1
                                Temp(1) = "SecureGetWelreZoObject"
                                Dim SecureArgs(3) As Object
                                SecureArgs(0) = 1
                                SecureArgs(1) = SelectedUser.User
                                SecureArgs(2) = SelectedUser.PasswordEncrypted
                                SecureArgs(3) = "UDPReceiveCSVExport"
                                Temp(2) = SecureArgs
                                ReturnResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Temp)))
                            End If
                            ' A Nothing reply closes the writer, leaving only the header in the
                            ' file, and ends the export.
                            If ReturnResults Is Nothing Then
                                Try
                                    sw.Close()
                                Catch ex As Exception

                                End Try
                                MessageBox.Show("Error obtaining UDP Receive Interfaces for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                            If ReturnResults(0).ToString = "Success" Then
                                ' Index 1 must be a String array; any other type makes CType
                                ' throw, and the export then ends through the catch blocks below.
                                Dim UDP_Receive_CSV_Arry() As String = CType(ReturnResults(1), String())
                                If UDP_Receive_CSV_Arry Is Nothing Then
                                    MessageBox.Show("Error", "Error Exporting CSV UDP Receive Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                    IsError = True
                                End If
                                If Not IsError Then
                                    For Each tagtext As String In UDP_Receive_CSV_Arry
                                        sw.WriteLine(tagtext)
                                    Next
                                End If
                            Else
                                ' A non-success status closes the file with only the header in it
                                ' and shows the service's text from index 1.
                                Try
                                    sw.Close()
                                Catch ex As Exception
                                End Try
                                MessageBox.Show(ReturnResults(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        End If
                    Catch ex As Exception
                        ' After an exception here, the outer handler closes the writer and shows
                        ' the error. The file keeps the header and any rows already written.
                        SetAsOffline()
                        Throw
                    End Try
                End If
                ' Closing flushes the buffered lines to disk; without it the rows written above
                ' may never reach the file.
                sw.Close()
            Catch ex As Exception
                ' sw is Nothing when the failure came before the writer was created, so Close may
                ' throw; that exception is discarded before the message is shown.
                Try
                    sw.Close()
                Catch ex2 As Exception

                End Try
                MessageBox.Show("Error obtaining UDP Receive Interfaces for Export" & vbNewLine & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
End Class
