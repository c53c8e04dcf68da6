' Imports alarm logging group configuration from a CSV file, exports it back to a CSV file, and
' adds an alarm notification group, each by sending a request over the connection held in
' m_OPCWCF. Every request picks its encoding from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
' and m_OPCWCF.UseProtobuf: at 300 or above with protobuf it is a FENREVELPacket carrying a
' command number and serialized credentials and data, otherwise a ClassByteConvert object array
' naming the server method. A non-empty m_RemoteSCADAHostNameSelected routes the request on to
' that remote host. Most replies are string arrays whose first element "Success" marks success and
' whose second element carries the message. A failed call runs SetAsOffline and leaves the reply
' empty, which the caller reports as an error.
Imports System.Configuration
Imports System.IO
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class PropertyForm
    Inherits Control


#Region "XAML Variables"




#End Region


#Region "Alarm Notification Group Function"

    ''' <summary>
    ''' Reads the chosen CSV file into csvTest, keeping the first line at index 0 and every later
    ''' non-empty line after it, then sends the whole array to the server in one request. For
    ''' example, a header plus three rows and a blank trailing line gives a four-element csvTest and
    ''' csvLines = 3. On success it shows the server's summary and reselects the current node or
    ''' host so the display reloads.
    ''' </summary>
    Private Sub ImportCSVAlarmDBConfiguration()
        ' Every request below goes through m_OPCWCF, so the import is refused before any file is
        ' opened when no connection is selected.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim myStream As StreamReader
        Dim fileName As String
        Dim openFileDialog1 As New OpenFileDialog()
        Dim header As String
        Dim csvTest() As String
        Dim csvLines As Integer
        Dim fileOpenSuccess As Boolean
        openFileDialog1.Filter = "Text documents (.csv)|*.csv"

        If openFileDialog1.ShowDialog() = True Then
            If openFileDialog1.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' This is set as soon as a file is chosen, so it stays True even when the read or the
            ' import later fails.
            PromptForSaveChanges = True
            fileName = openFileDialog1.FileName
            csvLines = 0
            fileOpenSuccess = False
            Try
                myStream = New StreamReader(fileName)
                header = myStream.ReadLine()
                ' The array grows one slot per kept line with ReDim Preserve. The first line is
                ' stored even when it is empty or Nothing, so index 0 always exists once the file
                ' opens.
                ReDim Preserve csvTest(csvLines)
                csvTest(csvLines) = header
                fileOpenSuccess = True
                ' The loop ends on the first Nothing from ReadLine, which is end of file. Blank
                ' lines are skipped, so csvLines counts only non-empty lines after the first.
                While header IsNot Nothing
                    header = myStream.ReadLine()
                    If Not header Is Nothing AndAlso header.Length > 0 Then
                        csvLines += 1
                        ReDim Preserve csvTest(csvLines)
                        csvTest(csvLines) = header
                    End If
                End While
                myStream.Close()
            Catch ex As Exception
                ' fileOpenSuccess tells a failure to open or read the first line apart from a
                ' later read failure. Only the first case shows a message; in the second, the
                ' lines already read are kept and still sent.
                If fileOpenSuccess = False Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." + vbNewLine + "Exception: " + ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Try
                    ' If the StreamReader constructor threw, myStream is Nothing. The inner Try
                    ' swallows the exception that Close then raises.
                    myStream.Close()
                Catch ex1 As Exception
                End Try
            End Try
            ' At least one data row beyond the first line is needed. A file holding only a header,
            ' or one that failed to open, ends the method without any message.
            If csvLines >= 1 Then
                ' UnamePword holds the network node's credentials, which authenticate the
                ' transport call. UnamePasswordRemoteSCADA below holds the credentials that travel
                ' inside the payload.
                Dim UnamePword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Dim ReturnValue() As String
                ' Below 128 no request is made, so ReturnValue stays Nothing and the import
                ' reports an error.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim UnamePasswordRemoteSCADA As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        ' From 300 on with protobuf enabled, the request goes as a FENREVELPacket.
                        ' Otherwise it goes as a ClassByteConvert object array naming the server
                        ' method.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                            Dim dat As New Ver_User_Pass_Strings
                            dat.Version = 1
                            ' Below 311 the plain user and encrypted password go into the payload.
                            ' At 311 or above they are filled only for a remote host, with a blank
                            ' user and the ComputeABAsString result. For a local request they are
                            ' left unset, and the credentials instead key the ConfigPack wrapping
                            ' further down.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                dat.UserName = UnamePasswordRemoteSCADA.User
                                dat.EncryptedPassword = UnamePasswordRemoteSCADA.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    dat.UserName = ""
                                    dat.EncryptedPassword = ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted)
                                End If
                            End If
                            ' The first CSV line is sent together with the data rows, so the
                            ' server receives the file exactly as read, minus blank lines.
                            dat.StringValues = csvTest
                            Dim ms1 As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(ms1, dat)
                            Dim datas1 As Byte() = ms1.ToArray()
                            Dim FENREVELPack As New FENREVELPacket
                            ' A remote host switches the packet to the V2 plugin version and names
                            ' the host that should handle the request.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' At 311 or above on the local node, command 1241 is used and the
                            ' serialized payload is wrapped by ConfigPack, keyed by the
                            ' ComputeABAsString result and the instance ID. Every other case sends
                            ' command 241 with the payload unwrapped.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                FENREVELPack.CommandNumber = 1241
                                datas1 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted), m_OPCWCF.BaseInstanceID, datas1)
                            Else
                                FENREVELPack.CommandNumber = 241
                            End If
                            FENREVELPack.DataAsBytes = datas1
                            Dim ms As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, FENREVELPack)
                            Dim datas As Byte() = ms.ToArray()
                            ' The final argument tells the transport whether the request is bound
                            ' for a remote host.
                            Dim retBts As Byte() = m_OPCWCF.SecureFENREVELProtobuf(datas, UnamePword.User, UnamePword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                            ReturnValue = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(retBts))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy remote layout is {2, 1, host, "", method name,
                                ' arguments}, while the local layout at the next branch is {1,
                                ' method name, arguments}. The arguments array in both starts with
                                ' the version number 1.
                                ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                                                                                                   1,
                                                                                                                                   m_RemoteSCADAHostNameSelected, "", "SecureCSVImportAlarmDBs",
                                                                                                                                   New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted, csvTest}})))
                            Else
                                ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportAlarmDBs",
                                                                                                                                   New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted, csvTest}})))
                            End If
                        End If
                    Catch ex As Exception
                        ' Any transport or deserialization failure lands here, so ReturnValue
                        ' stays Nothing and is reported just below.
                        SetAsOffline()
                    End Try
                End If
                If ReturnValue Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error Importing Alarm Logging Groups", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' Element 1 holds the server's import summary on success or its error text
                    ' otherwise.
                    If ReturnValue(0) = "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(ReturnValue(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                        ' LDCIsSelected decides whether the remote host or the network node is
                        ' reselected to refresh the view with the imported groups.
                        If LDCIsSelected Then
                            SelectRemoteSCADAHost()
                        Else
                            SelectNetworkNode(False, False, "", "")
                        End If
                        PromptForSaveChanges = True
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(ReturnValue(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exports in two server calls made in order. The first fetches the CSV header line, and the
    ''' output file is created only if that header is non-empty. The second fetches the group rows,
    ''' whose reply starts with a status element that is dropped before the rows are written after
    ''' the header.
    ''' </summary>
    Private Sub ExportCSVAlarmConfiguration()
        Dim saveFileDialog1 As New SaveFileDialog()
        Dim myStream As StreamWriter
        Dim fileName As String
        Dim header As String
        Dim csvTest() As String
        Dim headers() As String

        saveFileDialog1.Filter = "Text documents (.csv)|*.csv"
        saveFileDialog1.FileName = ""

        If saveFileDialog1.ShowDialog() = True Then
            If saveFileDialog1.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Try
                header = ""
                fileName = saveFileDialog1.FileName
                Dim UnamePWord As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                ' Below 128 neither call is made, so header stays "" and the export stops with an
                ' error before any file is written.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        ' The header request (command 242) carries no DataAsBytes and no payload
                        ' credentials. Only the transport credentials authenticate it.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                            Dim ms3 As New MemoryStream
                            Dim FENREVELPack As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            FENREVELPack.CommandNumber = 242
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms3, FENREVELPack)
                            Dim datas1 As Byte() = ms3.ToArray()
                            Dim retBts As Byte() = m_OPCWCF.SecureFENREVELProtobuf(datas1, UnamePWord.User, UnamePWord.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                            ' Unlike the other replies, this one deserializes to a single String
                            ' rather than an array.
                            header = ProtoBuf.Serializer.Deserialize(Of String)(New MemoryStream(retBts))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy reply is an object array, and its element 0 is cast
                                ' to the header string.
                                header = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                               1,
                                                               m_RemoteSCADAHostNameSelected, "", "CSVAlarmDBHeaderString",
                                                                New Object() {1}})))(0), String)
                            Else
                                header = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "CSVAlarmDBHeaderString",
                                                               New Object() {1}})))(0), String)
                            End If
                        End If
                    Catch ex As Exception
                        ' header stays "" after a failure, so the check below stops the export
                        ' without creating the file.
                        SetAsOffline()
                    End Try
                End If
                ' The file is created and the header written only when the server returned a
                ' non-empty header string; otherwise the export stops with a message.
                If header <> "" Then
                    ' The StreamWriter overwrites any existing file at this path. From here on,
                    ' myStream must be closed on every path.
                    myStream = New StreamWriter(fileName)
                    myStream.WriteLine(header)
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Alarm Logging header for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' The second request fetches the rows. It runs only after the header has already
                ' been written to the file.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim UnamePasswordRemoteSCADA As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                            ' This payload has no string fields; it carries only the version and
                            ' credentials, filled by the same version rules as the import.
                            Dim dat As New Ver_User_Pass
                            dat.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                dat.UserName = UnamePasswordRemoteSCADA.User
                                dat.EncryptedPassword = UnamePasswordRemoteSCADA.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    dat.UserName = ""
                                    dat.EncryptedPassword = ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted)
                                End If
                            End If
                            Dim ms1 As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms1, dat)
                            Dim datas1 As Byte() = ms1.ToArray()
                            Dim FENREVELPack As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 243 requests the alarm DB rows. It is the counterpart of the
                            ' 241/1241 import.
                            FENREVELPack.CommandNumber = 243
                            FENREVELPack.DataAsBytes = datas1
                            Dim ms As New MemoryStream
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, FENREVELPack)
                            Dim datas As Byte() = ms.ToArray()
                            Dim retBts As Byte() = m_OPCWCF.SecureFENREVELProtobuf(datas, UnamePWord.User, UnamePWord.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                            Dim rbCommandReturnError As Boolean = False
                            ' At 311 or above the reply is unwrapped by ConfigUnPack. The key is
                            ' the ComputeABAsString result together with an instance string, which
                            ' is that same AB string for a remote host or BaseInstanceID for the
                            ' local node.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim instancestringfordecrypt As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    instancestringfordecrypt = ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted)
                                Else
                                    instancestringfordecrypt = m_OPCWCF.BaseInstanceID
                                End If
                                Try
                                    retBts = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted), instancestringfordecrypt, retBts)
                                Catch ex2 As Exception
                                    ' An unpack failure is turned into a normal error reply, so it
                                    ' reaches the message box below instead of the outer Catch.
                                    headers = New String() {"Error", "Invalid security access."}
                                    rbCommandReturnError = True
                                End Try
                            End If
                            ' The reply is deserialized only when it was not already replaced by
                            ' the error pair above.
                            If Not rbCommandReturnError Then headers = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(retBts))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy reply is cast straight to String(). A reply of
                                ' another shape throws here and is handled by the Catch that runs
                                ' SetAsOffline.
                                headers = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                                                                                                   1,
                                                                                                                                   m_RemoteSCADAHostNameSelected, "", "SecureGetCSVAlarmDBStrings",
                                                                                                                                   New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted}}))), String())
                            Else
                                headers = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVAlarmDBStrings",
                                                                                                                                   New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted}}))), String())
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If
                Dim nx As Integer
                ' A failed row request still leaves the file holding just the header line, because
                ' the file was created before this call.
                If headers Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Alarm Logging Groups for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf headers(0) = "Success" Then
                    ' Element 0 is the status, so the rows are elements 1 onward. For example,
                    ' {"Success","a","b","c"} has length 4, so ReDim gives upper bound 2 and
                    ' copies "a", "b", "c". A reply holding only "Success" gives ReDim
                    ' csvTest(-1), an empty array, and no rows.
                    ReDim csvTest(headers.GetLength(0) - 2)
                    For nx = 1 To headers.GetLength(0) - 1
                        csvTest(nx - 1) = headers(nx)
                    Next
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show(headers(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' csvTest is Nothing after any error reply, so only the header line stays in the
                ' file.
                If Not csvTest Is Nothing Then
                    ' The header variable is reused as the loop variable, because the header has
                    ' already been written.
                    For Each header In csvTest
                        myStream.WriteLine(header)
                    Next
                End If
                myStream.Close()
            Catch ex As Exception
                ' This covers file creation and write errors. myStream may be Nothing if the
                ' failure came before the file was opened, and the inner Try swallows the
                ' resulting Close exception.
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Exporting Alarm Logging Groups. Error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    myStream.Close()
                Catch exx As Exception
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends the name typed in the "Name" control to the server as a new alarm notification group.
    ''' On success it applies the name to the properties, attaches the button handlers once, reloads
    ''' the group names and selects the new entry in the tree or list. It returns True only when the
    ''' server replied "Success".
    ''' </summary>
    Private Function AddAlarmNotificationGroup() As Boolean
        Dim ts As String = m_controls("Name").GetTextBoxText()
        ' An empty name returns False at once, leaving the buttons and flags as they were.
        If ts = "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please Enter a Alarm Notification Group Name", "Add Notification Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim ReturnValue() As String
        Try
            Dim rbListUpdate As Boolean = False
            Dim UnamePWord As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim UnamePasswordRemoteSCADA As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                        ' The payload carries a single string, the new group name, alongside the
                        ' version and credentials.
                        Dim dat As New Ver_User_Pass_String
                        dat.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            dat.UserName = UnamePasswordRemoteSCADA.User
                            dat.EncryptedPassword = UnamePasswordRemoteSCADA.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                dat.UserName = ""
                                dat.EncryptedPassword = ABFunctions.ComputeABAsString(UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted)
                            End If
                        End If
                        dat.StringValue = ts
                        Dim ms1 As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(ms1, dat)
                        Dim datas1 As Byte() = ms1.ToArray()
                        Dim FENREVELPack As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 244 adds the group. At 311 or above on the local node, this
                        ' request leaves the payload credentials unset and applies no ConfigPack
                        ' wrapping.
                        FENREVELPack.CommandNumber = 244
                        FENREVELPack.DataAsBytes = datas1
                        Dim ms As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms, FENREVELPack)
                        Dim datas As Byte() = ms.ToArray()
                        Dim retBts As Byte() = m_OPCWCF.SecureFENREVELProtobuf(datas, UnamePWord.User, UnamePWord.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        ReturnValue = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(retBts))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                                           1,
                                                                           m_RemoteSCADAHostNameSelected, "", "SecureAddAlarmNotification",
                                                                           New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted, ts}})))
                        Else
                            ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddAlarmNotification",
                                                               New Object() {1, UnamePasswordRemoteSCADA.User, UnamePasswordRemoteSCADA.PasswordEncrypted, ts}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' A Nothing reply covers both a version below 128, where no call is made, and a failed
            ' call.
            If ReturnValue Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Alarm Logging Group Was Not Added to " + ModuleNetworkConnect.OEM_Engine_Service, "Error Adding Alarm Notification Group", MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf ReturnValue(0) = "Success" Then
                rbListUpdate = True
            Else
                Xceed.Wpf.Toolkit.MessageBox.Show(ReturnValue(1), "Error Adding Alarm Notification Group", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' All UI updates below run only after a "Success" reply.
            If rbListUpdate = True Then
                ' The properties are set from the new name, with True passed as the second
                ' argument.
                SetProperties(ts, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded makes sure the Click handlers are attached only once. Adding
                ' them again would make each click run the handler once more for each time it was
                ' added.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, AddressOf AddAlarmNotificationGroup
                    AddHandler btnAddGroup.Click, AddressOf DeleteAlarmNotificationGroup
                    m_TagHandlersAdded = True
                End If
                ' The name list is reloaded before the search below, so that the new group can be
                ' found among the items.
                SecureGetAlarmNotificationNames()
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                ' In groups mode, SearchNode collects matches for the name under each root. The
                ' first match is scrolled into view and selected, and the search stops.
                If m_IsGroupsMode Then
                    Dim tvi As TreeViewItem
                    For Each tvi In TV.Items
                        If Not tvi Is Nothing Then
                            Dim nodeSearch As New List(Of TreeViewItem)
                            SearchNode(tvi, ts, nodeSearch)
                            If nodeSearch.Count > 0 Then
                                BringRootIntoView(nodeSearch(0))
                                nodeSearch(0).IsSelected = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    Dim lvi As ListViewItem
                    ' In list mode, the item whose Tag equals the name is selected. Focus and
                    ' LVItemSelected then run even if no item matched.
                    For Each lvi In LV.Items
                        If lvi.Tag = ts Then
                            LV.SelectedItem = lvi
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()
                End If
                btnAddGroup.IsEnabled = True
                Return True     'True = success
            End If
            ' A missing or non-success reply returns here directly, so the reset steps below are
            ' skipped and the button states are left unchanged.
            Return False    'False = failed
        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot Access " + ModuleNetworkConnect.OEM_Engine_Service + ". Error: " & ex.Message, "Alarm Notification Group Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Reached only after an exception in the Try block. The group selection and pending edits
        ' are cleared, and the delete and apply buttons are disabled.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False

    End Function
#End Region

End Class
