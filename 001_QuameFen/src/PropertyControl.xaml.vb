' Holds two handlers of the property form that ask the engine service for data and act on its
' reply: one writes the alarm and event configuration to a CSV file, and the other adds a report
' group. Both choose the wire format from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and
' m_OPCWCF.UseProtobuf(). Below 128 nothing is sent. From 300 with protobuf, a serialized
' FENREVELPacket goes through SecureFENREVELProtobuf; otherwise an object array goes through
' SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected routes a request to that remote host
' instead of the main plugin. A reply's first element is "Success" or an error status, and the
' second carries the payload or the error text shown to the user.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Exports in two requests: first the CSV header line, then the group lines. The file is
    ''' written only after the header arrives, so a failed first request leaves no file on disk. A
    ''' failed second request still leaves a file that holds only the header.
    ''' </summary>
    Private Sub ExportCSVAEConfiguration()
        Dim SaveExport = New Microsoft.Win32.SaveFileDialog
        Dim ConfigString As String

        ' Only .csv files are offered; the name starts blank, so the dialog never proposes a
        ' previous file.
        SaveExport.Filter = "Text documents (.csv)|*.csv"
        SaveExport.FileName = ""
        ' ShowDialog returns a nullable Boolean; cancelling the dialog skips the whole export
        ' without any message.
        If SaveExport.ShowDialog() Then
            If SaveExport.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration",
                                "No File Selected",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            Else
                Dim sr As System.IO.StreamWriter
                Dim result() As String
                Dim Exp As String
                Try
                    'COMMAND 184
                    ConfigString = ""
                    Dim FileName As String
                    Dim RetVal As Object()
                    FileName = SaveExport.FileName
                    Dim User As ClassUserAndPassword
                    ' These network credentials authenticate the transport call itself, while the
                    ' userObject credentials fetched below travel inside the request payload.
                    User = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    ' At a version below 128, neither request is sent. For example, at version 100
                    ' ConfigString stays "", so the header error below is shown and no file is
                    ' created.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim userObject As ClassUserAndPassword
                        userObject = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            ' Both branches ask for the same header. This branch sends only a
                            ' packet with command &HB8 and no payload, and its reply deserializes
                            ' straight to the header string.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                Dim ser As System.IO.MemoryStream = New System.IO.MemoryStream()
                                Dim sendPacket As FENREVELPacket = New FENREVELPacket
                                ' A remote host switches the packet to the remote-host plugin
                                ' version and names the target host in LDCHost; otherwise the main
                                ' plugin handles it.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    sendPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    sendPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    sendPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    sendPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                sendPacket.CommandNumber = &HB8
                                ProtoBuf.Serializer.Serialize(ser, sendPacket)
                                Dim soapByteSend() As Byte = ser.ToArray()
                                Dim byteReceive() As Byte = m_OPCWCF.SecureFENREVELProtobuf(soapByteSend, User.User, User.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                ConfigString = ProtoBuf.Serializer.Deserialize(Of String)(New System.IO.MemoryStream(byteReceive))
                            Else
                                ' Legacy path: the remote form prefixes the call with 2, 1 and the
                                ' host name, while the local form starts with 1. Both ask
                                ' SecureGetWelreZoObject for "AEOPCServersCSVHeaderString".
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    RetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() _
                                                                          {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject",
                                                                           New Object() {1, userObject.User, userObject.PasswordEncrypted, "AEOPCServersCSVHeaderString"}})))
                                Else
                                    RetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() _
                                                                      {1, "SecureGetWelreZoObject",
                                                                       New Object() {1, userObject.User, userObject.PasswordEncrypted, "AEOPCServersCSVHeaderString"}})))
                                End If
                                ' A Nothing reply means the service could not be reached, so the
                                ' node is marked offline and the export stops before any file
                                ' exists.
                                If RetVal Is Nothing Then
                                    SetAsOffline()
                                    MessageBox.Show("Unable to access " & OEM_Engine_Service,
                                                    "Error",
                                                    MessageBoxButton.OK,
                                                    MessageBoxImage.Error)
                                    Return
                                Else
                                    ' The first element is the status and the second is the header
                                    ' text; any other status shows the returned text and stops the
                                    ' export.
                                    If RetVal(0) = "Success" Then
                                        ConfigString = CStr(RetVal(1))
                                    Else
                                        MessageBox.Show(RetVal(1).ToString(),
                                                        "Error",
                                                        MessageBoxButton.OK,
                                                        MessageBoxImage.Error)
                                        Return
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' The node is marked offline; ConfigString stays "", so the
                            ' export stops below.
                            SetAsOffline()
                        End Try
                    End If
                    ' The file is created, overwriting any existing one, only once a header
                    ' has been obtained; without one the export stops with a message.
                    If ConfigString <> "" Then
                        ' Creates the file or overwrites it, and writes the header as the first
                        ' line. Every later write depends on sr being set here.
                        sr = New System.IO.StreamWriter(FileName)
                        sr.WriteLine(ConfigString)
                    Else
                        MessageBox.Show("Error obtaining Alarm and Event header for Export",
                                        "Error",
                                        MessageBoxButton.OK,
                                        MessageBoxImage.Error)
                        Return
                    End If
                    ' The second request uses the same version gate and asks for the group rows.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim userObject As ClassUserAndPassword
                        userObject = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            ' The group rows come back as a string array whose first element is
                            ' the status, so only the entries after it are written.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                Dim PWIP = New Ver_User_Pass
                                PWIP.Version = 1
                                'With the new security, always use the active hash ID
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    PWIP.UserName = userObject.User
                                    PWIP.EncryptedPassword = userObject.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        PWIP.UserName = ""
                                        PWIP.EncryptedPassword = ABFunctions.ComputeABAsString(userObject.User, userObject.PasswordEncrypted)
                                    End If
                                End If
                                Dim SerPWIP1 As New System.IO.MemoryStream()
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(SerPWIP1, PWIP)
                                Dim PWIPBytes() As Byte = SerPWIP1.ToArray()
                                Dim SerPackageWithPWIP As New System.IO.MemoryStream()
                                Dim sendPacket As FENREVELPacket = New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    sendPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    sendPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    sendPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    sendPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command &HC2 carries the serialized credentials as its data,
                                ' unlike the header request, which had no data.
                                sendPacket.CommandNumber = &HC2
                                sendPacket.DataAsBytes = PWIPBytes
                                ProtoBuf.Serializer.Serialize(SerPackageWithPWIP, sendPacket)
                                Dim SerPackageWithPWIPBytes As Byte() = SerPackageWithPWIP.ToArray()
                                Dim soapByteSend() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SerPackageWithPWIPBytes, User.User, User.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim isError As Boolean = False
                                Dim response() As String
                                ' From 311 on, the reply bytes are unpacked with a key computed
                                ' from the user's credentials and an instance ID. A remote reply
                                ' uses the same computed value as its ID, and a local reply uses
                                ' the base instance ID of the service.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim InstanceID As String = ""
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        InstanceID = ABFunctions.ComputeABAsString(userObject.User, userObject.PasswordEncrypted)
                                    Else
                                        InstanceID = m_OPCWCF.BaseInstanceID()
                                    End If
                                    Try
                                        soapByteSend = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userObject.User, userObject.PasswordEncrypted), InstanceID, soapByteSend)
                                    Catch ex As Exception
                                        ' A failed unpack produces a substitute error reply, so
                                        ' the status check below reports "Invalid security
                                        ' access." through the same path as a server error.
                                        response = {"Error", "Invalid security access."}
                                        isError = True
                                    End Try
                                End If
                                If Not isError Then
                                    response = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(soapByteSend))
                                End If
                                If response(0) = "Success" Then
                                    Dim newres() As String
                                    ' Drops the status element. For example, a reply {"Success",
                                    ' "A", "B"} of length 3 gives ReDim newres(1), which holds the
                                    ' two rows "A" and "B".
                                    ReDim newres(response.Length - 2) 'remove the success flag
                                    For i As Integer = 0 To newres.Length - 1
                                        newres(i) = response(i + 1)
                                    Next
                                    result = newres
                                Else
                                    ' On an error status, result stays unset, so the file keeps
                                    ' only its header line.
                                    MessageBox.Show(response(1),
                                                    "Error",
                                                    MessageBoxButton.OK,
                                                    MessageBoxImage.Error)
                                End If
                            Else
                                ' The legacy path asks for "AEOPCServersCSVExport" with the same
                                ' remote or local prefixes as the header request.
                                Dim RetVal1 As Object()
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    RetVal1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                                        ClassByteConvert.ToByte(New Object() _
                                    {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject",
                                    New Object() {1, userObject.User, userObject.PasswordEncrypted, "AEOPCServersCSVExport"}})))
                                Else
                                    RetVal1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                                        ClassByteConvert.ToByte(New Object() _
                                    {1, "SecureGetWelreZoObject",
                                    New Object() {1, userObject.User, userObject.PasswordEncrypted, "AEOPCServersCSVExport"}})))
                                End If
                                If RetVal1 Is Nothing Then
                                    MessageBox.Show("Error obtaining Alarm and Event Groups for Export",
                                                    "Error",
                                                    MessageBoxButton.OK,
                                                    MessageBoxImage.Error)
                                Else
                                    ' On success, the second element is already the row array, so
                                    ' no status trimming is needed here.
                                    If RetVal1(0).ToString() = "Success" Then
                                        result = CType(RetVal1(1), String())
                                    Else
                                        MessageBox.Show(RetVal1(1).ToString(),
                                                        "Error",
                                                        MessageBoxButton.OK,
                                                        MessageBoxImage.Error)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' An exception during the group request marks the node offline but
                            ' does not abandon the file; the header already written is still
                            ' closed below.
                            SetAsOffline()
                            MessageBox.Show("Error obtaining Alarm and Event Groups for Export. Error: " & ex.Message,
                                            "Error",
                                            MessageBoxButton.OK,
                                            MessageBoxImage.Error)
                        End Try
                    End If

                    ' Each row becomes one line after the header; for example, two rows give a
                    ' three-line file.
                    If result IsNot Nothing Then
                        For Each Exp In result
                            sr.WriteLine(Exp)
                        Next
                    End If
                    ' Closing flushes the writer and releases the file.
                    sr.Close()
                Catch ex As Exception
                    ' The close is wrapped in its own Try, so a failure while closing cannot
                    ' replace the message that reports the original error.
                    Try
                        sr.Close()
                    Catch exx As Exception
                    End Try
                    MessageBox.Show("Export of Alarm and Event Configuration failed. Error: " & ex.Message,
                                    "Error",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a report group named by the "Name" property and returns True only when the service
    ''' reports success. On success, it refreshes the report names and selects the new group in the
    ''' tree or the list, depending on m_IsGroupsMode.
    ''' </summary>
    Private Function AddReportGroup() As Boolean
        Dim GroupName As String
        Dim result1() As String

        GroupName = m_controls("Name").Prop.PropValue
        ' An empty name returns False right away, before any request and without resetting the
        ' form's selection state.
        If GroupName = "" Then
            MessageBox.Show("Please Enter a Report Group Name", "Add Report Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Try
            Dim RetVal1 As Object()
            Dim GoodStatus As Boolean = False
            Dim User As ClassUserAndPassword
            User = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim userObject As ClassUserAndPassword
                userObject = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim SerPWIP As New System.IO.MemoryStream()
                        ' From 314, the request also carries an instance ID read from
                        ' instance.guid in the application's base directory and decoded as UTF-8.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
                            Dim InstanceID As String = ""
                            Try
                                Dim bytes() As Byte
                                bytes = System.IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory + "instance.guid")
                                InstanceID = Encoding.UTF8.GetString(bytes)
                            Catch ex As Exception
                            End Try
                            Dim PWIPTree As New Ver_User_Pass_String_String()
                            PWIPTree.Version = 1
                            ' Only a remote request fills the credential fields here: a blank name
                            ' plus the computed value. A local request leaves them unset.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                PWIPTree.UserName = ""
                                PWIPTree.EncryptedPassword = ABFunctions.ComputeABAsString(userObject.User, userObject.PasswordEncrypted)
                            End If
                            PWIPTree.StringValue1 = GroupName
                            PWIPTree.StringValue2 = InstanceID
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String_String)(SerPWIP, PWIPTree)
                        Else
                            ' From 300 to 313, the name travels without an instance ID, and the
                            ' credential rule is the same as in the export: the real credentials
                            ' below 311, and the computed value for remote requests after that.
                            Dim PWIPTree As New Ver_User_Pass_String()
                            PWIPTree.Version = 1
                            'With the new security, always use the active hash ID
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                PWIPTree.UserName = userObject.User
                                PWIPTree.EncryptedPassword = userObject.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    PWIPTree.UserName = ""
                                    PWIPTree.EncryptedPassword = ABFunctions.ComputeABAsString(userObject.User, userObject.PasswordEncrypted)
                                End If
                            End If
                            PWIPTree.StringValue = GroupName
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(SerPWIP, PWIPTree)
                        End If
                        Dim PWIPBytes() As Byte = SerPWIP.ToArray()
                        Dim SerPackageWithPWIP As New System.IO.MemoryStream()
                        Dim sendPacket As FENREVELPacket = New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            sendPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            sendPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            sendPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            sendPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command &H104 carries the serialized group request. Its reply is
                        ' deserialized directly, without the unpack step that the export uses from
                        ' 311.
                        sendPacket.CommandNumber = &H104
                        sendPacket.DataAsBytes = PWIPBytes
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(SerPackageWithPWIP, sendPacket)
                        Dim SerPackageWithPWIPBytes As Byte() = SerPackageWithPWIP.ToArray()
                        Dim soapByteSend() As Byte = m_OPCWCF.SecureFENREVELProtobuf(SerPackageWithPWIPBytes, User.User, User.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                        result1 = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(soapByteSend))
                    Else
                        ' The legacy path calls SecureAddReport with the group name, using the
                        ' remote or local prefix that matches the selected host.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            RetVal1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                            ClassByteConvert.ToByte(New Object() _
                            {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddReport",
                            New Object() {1, userObject.User, userObject.PasswordEncrypted, GroupName}})))
                            result1 = CType(RetVal1, String())
                        Else
                            RetVal1 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                            ClassByteConvert.ToByte(New Object() _
                            {1, "SecureAddReport",
                            New Object() {1, userObject.User, userObject.PasswordEncrypted, GroupName}})))
                            result1 = CType(RetVal1, String())
                        End If
                    End If
                Catch ex As Exception
                    ' An exception leaves result1 as Nothing, so the "not added" message below is
                    ' shown and the method returns False.
                    SetAsOffline()
                End Try
            End If

            ' A Nothing reply, which also covers versions below 128, shows a generic failure; an
            ' error status shows the service's own text.
            If result1 Is Nothing Then
                MessageBox.Show("Report Group Was Not Added to " & OEM_Engine_Service,
                                "Error Adding Report Group",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
            Else
                If result1(0) = "Success" Then
                    GoodStatus = True
                Else
                    MessageBox.Show(result1(1),
                                    "Error Adding Report Group",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                End If
            End If
            ' On success, the form shows the new group's properties, enables tag addition and
            ' records that a logging group is selected.
            If GoodStatus Then
                SetProperties(GroupName, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded ensures the two Click handlers are attached only once,
                ' however many groups are added.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, AddressOf AddReportGroup
                    AddHandler btnAddGroup.Click, AddressOf DeleteReportGroup
                    m_TagHandlersAdded = True
                End If

                ' Reloads the report names first, so the new group exists in TV or LV before it is
                ' searched for below. Clearing the change flags and disabling Apply then leaves no
                ' pending edits for the group.
                SecureGetReportNames()
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                ' In groups mode, each root item of the tree is searched with SearchNode, and the
                ' first match is brought into view and selected. The loop stops at the first root
                ' that contains a match.
                If m_IsGroupsMode = True Then
                    'Search the tree for the new group, mark it as selected and bring it into view.
                    For Each child As TreeViewItem In TV.Items
                        If child Is Nothing Then
                            Continue For
                        End If
                        Dim found As New List(Of TreeViewItem)
                        SearchNode(child, GroupName, found)
                        If found.Count > 0 Then
                            BringRootIntoView(found(0))
                            found(0).IsSelected = True
                            Exit For
                        End If
                    Next
                Else
                    'Mark the new group as selected in the list and invoke LVItemSelected().
                    For Each listItem As ListViewItem In LV.Items
                        ' In list mode, an item matches when its Tag equals the group name.
                        ' LVItemSelected runs after focusing the list even when no item matched.
                        If listItem.Tag = GroupName Then
                            LV.SelectedItem = listItem
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()

                End If
                ' Both success branches end here, so the add-group button is re-enabled before the
                ' method returns True.
                btnAddGroup.IsEnabled = True
                Return True
            Else
                ' A failure reported by the service returns False without resetting the selection
                ' state.
                Return False
            End If
        Catch ex As Exception
            ' An exception thrown outside the request, for example while updating the form, ends
            ' up here.
            MessageBox.Show("Cannot Access " & OEM_Engine_Service & ". Error: " & ex.Message,
                            "Report Group Was Not Added",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
        ' Both outcomes of the Try return, so this reset runs only after an exception. It clears
        ' the group selection, the pending-change flags and both buttons.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function

End Class
