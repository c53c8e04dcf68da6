' Handles three actions on the selected service's UDP broadcast list: removing one IP address and
' port pair, importing rows from a CSV file, and exporting a header line plus rows to a CSV file.
' Each action needs m_OPCWCF to be set first. It then picks a request format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. For version 300 and up with UseProtobuf, a
' ProtoBuf payload is wrapped in a FENREVELPacket and sent through SecureFENREVELProtobuf;
' otherwise an object array is packed with ClassByteConvert and sent through SecureWelreZo. A
' non-empty m_RemoteSCADAHostNameSelected routes either format to that remote host, any exception
' during a call triggers SetAsOffline, and successful changes set PromptForSaveChanges.
Imports System.IO
Imports System.ServiceModel
Imports Microsoft.Win32
Imports FENREVEL_Configuration.NetworkNodeEndPointReference
Imports FENREVEL_Configuration.HardwareNodeEndpointReference
Imports FENREVEL_Configuration.PerformNodeEndPointReference
Imports Xceed.Wpf.Toolkit
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.Windows
Imports System.Windows.Threading
Imports bcParser
Imports bcParser.DataTools
Imports bcParser.ListTools
Imports bcParser.MathTools
Imports bcParser.StringTools
Imports bcParser.DateTimeTools
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Sockets
Imports System.Web.Services.Protocols

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Removes one address and port pair after a Yes/No confirmation. If the user answers No,
    ''' nothing happens. After a reply whose first element is "Success", SecureGetUDPBroadcast(True)
    ''' reloads the grid. A refusal, a missing reply or a version below 97 exits before that
    ''' refresh.
    ''' </summary>
    Private Sub DeleteUDPBroadcast(ByVal Sender As Object, ByVal e As System.Windows.RoutedEventArgs, IpAddress As String, PortNumber As Integer)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If MessageBox.Show("Delete IP Address and Port Number", "Delete Selected IP Address", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Dim Status() As String
            ' Versions below 97 only get the update message. For a version from 97 to 127 no
            ' request is sent, so Status stays Nothing and the deletion error message is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 97 Then
                ' IpPort has three elements, indexes 0 to 2: a leading 1, the address and the
                ' port. It is the argument for the RemoveUDPBroadcastIPAddress call on the legacy
                ' path.
                Dim IpPort(2) As Object
                IpPort(0) = 1
                IpPort(1) = IpAddress
                IpPort(2) = CInt(PortNumber)

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' SelectedObject holds the credentials for the node or remote host, which are
                    ' placed inside the command. NetworkObject holds the node credentials passed
                    ' to SecureFENREVELProtobuf for the outer exchange.
                    Dim SelectedObject As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim NetworkObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Try
                        ' This uses And, not AndAlso, so UseProtobuf() is called even below
                        ' version 300. Version 250 takes the SecureWelreZo path, and so does
                        ' version 300 when UseProtobuf returns False.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim aVersion_User_Pass_IPAddress_PortValues As New Add_IPAddress_And_Port
                            aVersion_User_Pass_IPAddress_PortValues.Version = 1
                            ' Below 311 the plain user and encrypted password go in the payload.
                            ' From 311 on, a remote host gets an empty user name and
                            ' ComputeABAsString of the pair as the password. A local request at
                            ' 311 or later leaves both fields unassigned.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                aVersion_User_Pass_IPAddress_PortValues.UserName = SelectedObject.User
                                aVersion_User_Pass_IPAddress_PortValues.EncryptedPassword = SelectedObject.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    aVersion_User_Pass_IPAddress_PortValues.UserName = ""
                                    aVersion_User_Pass_IPAddress_PortValues.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted)
                                End If
                            End If
                            aVersion_User_Pass_IPAddress_PortValues.IPAddress = IpAddress
                            aVersion_User_Pass_IPAddress_PortValues.Port = CInt(PortNumber)
                            ' The command payload is serialized on its own first, then carried as
                            ' raw bytes inside the outer FENREVELPacket.
                            Dim mStream3 As New IO.MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Add_IPAddress_And_Port)(mStream3, aVersion_User_Pass_IPAddress_PortValues)
                            Dim sendBytes3() As Byte
                            sendBytes3 = mStream3.ToArray()
                            Dim mStream1 As New IO.MemoryStream()
                            Dim aFENREVELPacket As New FENREVELPacket
                            ' With a remote host selected, the packet becomes V2 with
                            ' Remote_Request mode and the host name in LDCHost. Otherwise it is V1
                            ' and the LDC fields stay unset.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                aFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                aFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                aFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                aFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' The command payload goes in DataAsBytes, and CommandNumber tells the
                            ' service how to read it.
                            aFENREVELPacket.CommandNumber = 191
                            aFENREVELPacket.DataAsBytes = sendBytes3

                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mStream1, aFENREVELPacket)
                            Dim SendBytes As Byte()
                            SendBytes = mStream1.ToArray()

                            ' The last argument is True exactly when a remote host is selected.
                            ' The reply bytes are deserialized directly as a String array whose
                            ' element 0 is the status word and element 1 the message, as checked
                            ' below.
                            Dim sendBytes4() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendBytes, NetworkObject.User, NetworkObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim visibleBytesStream As Stream = New MemoryStream(sendBytes4)
                            Status = ProtoBuf.Serializer.Deserialize(Of String())(visibleBytesStream)
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy remote request starts with {2, 1, host, "", method,
                                ' args}, and the local one below uses {1, method, args}. Both name
                                ' SecureSetWelreZoObject, and the inner array carries the
                                ' credentials, the operation name and IpPort.
                                Status = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "RemoveUDPBroadcastIPAddress", IpPort}})))
                            Else
                                Status = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "RemoveUDPBroadcastIPAddress", IpPort}})))
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception while building, sending or decoding leaves Status as
                        ' Nothing. SetAsOffline runs, and the deletion error message follows.
                        SetAsOffline()
                    End Try
                End If
                If Status Is Nothing Then
                    MessageBox.Show("Error in Deleting IP Address and Port Number", "IP Address Not Removed from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' Only "Success" in element 0 marks changes as waiting to be saved. Any other
                    ' reply shows element 1 as the reason and skips the grid refresh.
                    If Status(0) = "Success" Then
                        PromptForSaveChanges = True
                    Else
                        MessageBox.Show(Status(1), "IP Address Not Removed from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If
            Else
                MessageBox.Show("Update " + OEM_Engine_Service + " to obtain new feature", "This version of the " + OEM_Engine_Service + " does not support UDP Broadcast", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' refresh the UDP Broadcast Data Grid
            SecureGetUDPBroadcast(True)
        End If
    End Sub

    ''' <summary>
    ''' Reads a chosen CSV file into a string array and sends all of it to the service in one
    ''' request. It then reselects the node or remote host so the form reloads, and shows the
    ''' service's message.
    ''' </summary>
    Private Sub ImportCSVUDPBroadcastConfiguration()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim OpenFileUDPBroadcast As New OpenFileDialog()
        OpenFileUDPBroadcast.FileName = ""
        OpenFileUDPBroadcast.Filter = "CSV Files | *.csv"

        ' Each pending state, unapplied changes or unsaved changes, needs its own confirmation,
        ' and declining either one exits with the flags unchanged. Both flags are then cleared
        ' before the file dialog opens, so cancelling the dialog still leaves them cleared.
        If m_ApplyChanges Then
            If Not MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        If PromptForSaveChanges Then
            If Not MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If

        m_NameChanged = False
        m_ApplyChanges = False

        ' ShowDialog returns a Nullable(Of Boolean), and its Value is True only when the user
        ' confirms a file.
        If OpenFileUDPBroadcast.ShowDialog().Value Then
            If OpenFileUDPBroadcast.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Dim aRecord As String
                Dim aStreamReader As StreamReader
                Dim aPath As String
                aPath = OpenFileUDPBroadcast.FileName
                Dim aRecordArray() As String
                Dim ArrayLoc As Integer
                ArrayLoc = 0
                Dim FirstRead As Boolean = False
                Try
                    aStreamReader = New StreamReader(aPath)
                    ' The first line is stored at index 0 even if it is empty. Later lines are
                    ' appended only when non-empty, so blank lines after the first are dropped.
                    ' For the lines "Header", "", "a,b" the array becomes {"Header","a,b"} and
                    ' ArrayLoc ends at 1. An empty file stores Nothing at index 0 and leaves
                    ' ArrayLoc at 0.
                    aRecord = aStreamReader.ReadLine()
                    ReDim Preserve aRecordArray(ArrayLoc)
                    aRecordArray(ArrayLoc) = aRecord
                    FirstRead = True
                    While aRecord IsNot Nothing
                        aRecord = aStreamReader.ReadLine()
                        If Not aRecord Is Nothing Then
                            If aRecord.Length > 0 Then
                                ArrayLoc += 1
                                ReDim Preserve aRecordArray(ArrayLoc)
                                aRecordArray(ArrayLoc) = aRecord
                            End If
                        End If
                    End While
                    aStreamReader.Close()

                Catch ex As Exception
                    ' FirstRead is False only when opening the file or reading its first line
                    ' failed, for example while Excel holds the file. A later read failure shows
                    ' no message and keeps the lines already read.
                    If FirstRead = False Then
                        MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." + vbNewLine + "Exception: " + ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    Try
                        ' aStreamReader is Nothing if the constructor failed. The close has its
                        ' own Try, so that case is absorbed quietly.
                        aStreamReader.Close()
                    Catch ex2 As Exception

                    End Try
                End Try

                ' An import needs ArrayLoc of at least 1, meaning the first line plus one
                ' non-empty line. With only one line, nothing is sent and no message appears.
                ' Below version 60 the dialog simply shows "Failure".
                If ArrayLoc >= 1 Then
                    Dim status As String = "Failure"
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                        Dim SelectedObject As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Dim NetworkObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                        Dim ImportStatus() As String = Nothing
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                Dim aVersion_User_Pass_Strings As New Ver_User_Pass_Strings
                                aVersion_User_Pass_Strings.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    aVersion_User_Pass_Strings.UserName = SelectedObject.User
                                    aVersion_User_Pass_Strings.EncryptedPassword = SelectedObject.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        aVersion_User_Pass_Strings.UserName = ""
                                        aVersion_User_Pass_Strings.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted)
                                    End If
                                End If
                                ' The whole array, including the first line read from the file, is
                                ' sent as StringValues.
                                aVersion_User_Pass_Strings.StringValues = aRecordArray

                                Dim mStream3 As New IO.MemoryStream()
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(mStream3, aVersion_User_Pass_Strings)
                                Dim sendBytes3() As Byte
                                sendBytes3 = mStream3.ToArray()

                                Dim mStream1 As New IO.MemoryStream()

                                Dim aFENREVELPacket As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    aFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    aFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    aFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    aFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' At version 311 or later with no remote host, the command becomes
                                ' 1173 and the payload is wrapped by ConfigPack. The wrap uses
                                ' ComputeABAsString of the credentials and BaseInstanceID. Version
                                ' 320 with host "" takes this branch, while version 320 with a
                                ' host name, or any version below 311, sends 173 with the plain
                                ' payload.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                    aFENREVELPacket.CommandNumber = 1173
                                    sendBytes3 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), sendBytes3)
                                Else
                                    aFENREVELPacket.CommandNumber = 173
                                End If
                                aFENREVELPacket.DataAsBytes = sendBytes3

                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mStream1, aFENREVELPacket)
                                Dim SendBytes As Byte()
                                SendBytes = mStream1.ToArray()

                                Dim sendBytes4() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendBytes, NetworkObject.User, NetworkObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                                Dim visibleBytesStream As Stream = New MemoryStream(sendBytes4)
                                ImportStatus = ProtoBuf.Serializer.Deserialize(Of String())(visibleBytesStream)
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ImportStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVImport", aRecordArray}})))
                                Else
                                    ImportStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVImport", aRecordArray}})))
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                        ' Element 1 of the reply is shown whatever element 0 says. A missing
                        ' reply, including one after an exception, gives the generic import error
                        ' text.
                        If ImportStatus Is Nothing Then
                            status = "Error Importing UDP Broadcast Interfaces"
                        Else
                            status = ImportStatus(1)
                        End If

                        ' Reselecting the remote host or the network node reloads the form's data
                        ' from the service. PromptForSaveChanges is set whether or not the import
                        ' succeeded.
                        If LDCIsSelected Then
                            SelectRemoteSCADAHost()
                        Else
                            SelectNetworkNode(False, False, "", "")
                        End If
                        PromptForSaveChanges = True
                    End If
                    MessageBox.Show(status, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Writes a header line from the service, then one line per configured row. The header is
    ''' requested only for version 128 and up. On older versions aLine stays "", so the method stops
    ''' with an error before any file is created.
    ''' </summary>
    Private Sub ExportCSVUDPBroadcastConfiguration()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim aStreamWriter As StreamWriter
        Dim NoError As Boolean = False

        Dim SaveFileUDPBroadcast As New SaveFileDialog()
        SaveFileUDPBroadcast.Filter = "Text documents (.csv)|*.csv"
        SaveFileUDPBroadcast.FileName = ""
        SaveFileUDPBroadcast.Filter = "CSV Files | *.csv"

        If SaveFileUDPBroadcast.ShowDialog().Value Then
            If SaveFileUDPBroadcast.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Try
                Dim aLine As String

                Dim aPath As String

                ' Obtain Values for the specific object selected
                aLine = ""
                aPath = SaveFileUDPBroadcast.FileName

                ' handled differently for different versions of the FENREVEL
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then ' UDP Broadcast
                    Dim SelectedObject As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim NetworkObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Try
                        ' The header request packet carries command 182 and no DataAsBytes
                        ' payload. Its reply deserializes to a single String rather than an array.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim mStream1 As New IO.MemoryStream()

                            Dim aFENREVELPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                aFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                aFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                aFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                aFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            aFENREVELPacket.CommandNumber = 182
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mStream1, aFENREVELPacket)
                            Dim SendBytes As Byte()
                            SendBytes = mStream1.ToArray()

                            Dim sendBytes4() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendBytes, NetworkObject.User, NetworkObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim visibleBytesStream As Stream = New MemoryStream(sendBytes4)
                            aLine = ProtoBuf.Serializer.Deserialize(Of String)(visibleBytesStream)
                        Else
                            ' A legacy reply with "Success" in element 0 supplies the header in
                            ' element 1. A Nothing reply shows one message and then falls through
                            ' to the empty-header check, which shows a second one.
                            Dim HeaderStatus() = Nothing
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                HeaderStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVHeaderString"}})))
                            Else
                                HeaderStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVHeaderString"}})))
                            End If
                            If HeaderStatus Is Nothing Then
                                MessageBox.Show("Error obtaining Live Data Cloud Servers CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            ElseIf HeaderStatus(0).ToString = "Success" Then
                                aLine = HeaderStatus(1)
                            Else
                                MessageBox.Show(HeaderStatus(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        End If
                    Catch ex As Exception
                        ' After an exception aLine is still "", so the check below stops the
                        ' export.
                        SetAsOffline()
                    End Try
                End If
                If aLine = "" Then
                    MessageBox.Show("Error obtaining UDP Broadcast CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' The StreamWriter is opened only after a header is obtained, so a failed
                    ' header request never creates or overwrites the target file.
                    aStreamWriter = New StreamWriter(aPath)
                    aStreamWriter.WriteLine(aLine)
                    ' obtain the configuration data
                    Dim aRecord() As String

                    Dim status() As Object
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                        Dim SelectedObject As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Dim NetworkObject As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                ' The row request sends only the version and credentials, using
                                ' the same per-version placement as the import and delete
                                ' payloads.
                                Dim aVersion_User_Pass As New Ver_User_Pass
                                aVersion_User_Pass.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    aVersion_User_Pass.UserName = SelectedObject.User
                                    aVersion_User_Pass.EncryptedPassword = SelectedObject.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        aVersion_User_Pass.UserName = ""
                                        aVersion_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted)
                                    End If
                                End If

                                Dim mStream3 As New IO.MemoryStream()
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(mStream3, aVersion_User_Pass)
                                Dim sendBytes3() As Byte
                                sendBytes3 = mStream3.ToArray()

                                Dim mStream1 As New IO.MemoryStream()

                                Dim aFENREVELPacket As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    aFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    aFENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    aFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    aFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 187 asks for the rows. The payload placed in DataAsBytes
                                ' is the serialized Ver_User_Pass.
                                aFENREVELPacket.CommandNumber = 187
                                aFENREVELPacket.DataAsBytes = sendBytes3

                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mStream1, aFENREVELPacket)
                                Dim SendBytes As Byte()
                                SendBytes = mStream1.ToArray()

                                Dim sendBytes4() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SendBytes, NetworkObject.User, NetworkObject.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim UsePassProtobuf As Boolean = False
                                ' From 311 on, the reply is unwrapped with ConfigUnPack. It is
                                ' keyed by ComputeABAsString of the credentials, with an instance
                                ' ID equal to that same string for a remote host or BaseInstanceID
                                ' for a local one. A failed unpack substitutes {"Error","Invalid
                                ' security access."} and skips deserialization, so the error
                                ' branch below shows that text.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim aInstanceID As String = ""
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        aInstanceID = ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted)
                                    Else
                                        aInstanceID = m_OPCWCF.BaseInstanceID()
                                    End If
                                    Try
                                        sendBytes4 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(SelectedObject.User, SelectedObject.PasswordEncrypted), aInstanceID, sendBytes4)
                                    Catch ex As Exception
                                        aRecord = {"Error", "Invalid security access."}
                                        UsePassProtobuf = True
                                    End Try
                                End If

                                If UsePassProtobuf = False Then
                                    ' new method added to reduce bandwidth and increase security
                                    Dim visibleBytesStream As Stream = New MemoryStream(sendBytes4)
                                    aRecord = ProtoBuf.Serializer.Deserialize(Of String())(visibleBytesStream)
                                End If

                                ' If the first element is "Error", the file is closed holding only
                                ' the header line, and element 1 is shown as the reason.
                                If aRecord.Length > 0 AndAlso aRecord(0) = "Error" Then
                                    Try
                                        aStreamWriter.Close()
                                    Catch ex As Exception

                                    End Try
                                    MessageBox.Show(aRecord(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                Else
                                    Dim UDPBroadcastData() As String = aRecord
                                    ' NoError is set to True when the row array is Nothing, and
                                    ' the write loop runs only while NoError is False.
                                    If UDPBroadcastData Is Nothing Then
                                        MessageBox.Show("Error", "Error Exporting CSV UDP Broadcast Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                        NoError = True
                                    End If
                                    If NoError = False Then
                                        For Each s As String In UDPBroadcastData
                                            aStreamWriter.WriteLine(s)
                                        Next
                                    End If
                                End If
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    status = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVExport"}})))
                                Else
                                    status = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, SelectedObject.User, SelectedObject.PasswordEncrypted, "UDPBroadcastCSVExport"}})))
                                End If
                                If status Is Nothing Then
                                    Try
                                        aStreamWriter.Close()
                                    Catch ex As Exception

                                    End Try
                                    MessageBox.Show("Error obtaining UDP Broadcast Interfaces for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                Else
                                    If status(0).ToString = "Success" Then
                                        ' On the legacy path, element 1 of a successful reply is
                                        ' read as a String array, and each of its elements is
                                        ' written as one CSV line.
                                        Dim UDPBroadcast As String() = status(1)
                                        If UDPBroadcast Is Nothing Then
                                            MessageBox.Show("Error obtaining UDP Broadcast CSV Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Else
                                            If UDPBroadcast Is Nothing Then
                                                MessageBox.Show("Error", "Error Exporting CSV UDP Broadcast Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                                NoError = True
                                            End If
                                            If NoError = False Then
                                                For Each s As String In UDPBroadcast
                                                    aStreamWriter.WriteLine(s)
                                                Next
                                            End If
                                        End If
                                    Else
                                        ' A non-success legacy reply closes the file with only the
                                        ' header written and shows element 1.
                                        Try
                                            aStreamWriter.Close()
                                        Catch ex As Exception

                                        End Try
                                        MessageBox.Show(status(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' After a failed row request the outer handler closes the file, holding
                            ' only the header, and shows the error.
                            SetAsOffline()
                            Throw
                        End Try
                    End If
                    ' On the normal path, closing flushes the header and rows to disk.
                    aStreamWriter.Close()
                End If
            Catch ex As Exception
                ' Catch managed when opening the file exclusively in two instances
                Try
                    ' aStreamWriter is Nothing when the failure came before it was created. The
                    ' inner Try absorbs that case so the error message is still shown.
                    aStreamWriter.Close()
                Catch ex2 As Exception

                End Try
                MessageBox.Show("Error obtaining UDP Broadcast Interfaces for Export" + vbNewLine + "Exception: " + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class
