' Runs alarm notification group checks from the property form: a test email, SMS or voice
' notification, or a "from" number verification, each for the group named in the form's "Name"
' control. The four methods share one flow: they check the service connection, check a minimum
' server version, ask the user when edits are unapplied, fetch credentials for the selected node,
' then pick a transport by server version. At version 300 and above, when the connection uses
' protobuf, they send a nested protobuf packet with a command number from 245 to 248; otherwise
' they send a byte-converted object array through SecureWelreZo. All of them read m_OPCWCF,
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, m_RemoteSCADAHostNameSelected and
' m_SelectedNetworkNode, so these must be set before a test runs. VerifyLDCParameters works on its
' own and rejects a server and hosting name pair that already appears in the list view.
Imports QuameFen.SharedSubsAndFunctions
Imports Xceed.Wpf.Toolkit
Imports MahApps.Metro.Controls
Imports System.Reflection.Emit
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.IO
Imports System.ServiceModel
Imports QuameFen.PropertyGridEditors

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control



    ''' <summary>
    ''' Sends a test email for the group and reports only failures; a successful test shows nothing.
    ''' TestSMS and TestVoice repeat this code, differing only in version threshold, command number
    ''' and old-protocol call name.
    ''' </summary>
    Private Sub TestEmail()
        ' This check comes first because every later branch dereferences m_OPCWCF, including the
        ' UseProtobuf read in the transport choice.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Version gate for the email test: a server reporting 175 stops here with an information
        ' box, while 180 or above proceeds.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 180 Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " is an older version that does not support testing Alarm Notification", "Need to upgrade " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' An enabled Apply button means the form holds edits not yet applied. Only the group name
        ' is sent, so edits in other fields take no part in the test, and the user chooses whether
        ' to go on; any answer but Yes returns.
        If Me.btnApplyChanges.IsEnabled Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Continue with Test", "Changes to Alarm Notification Group have not yet been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        Dim Name As String
        ' The name comes from the form control, so it can itself be an unapplied edit.
        Name = Me.m_controls.Item("Name").Prop.PropValue
        ' Visual Basic starts this local array as Nothing, and it stays Nothing if anything in the
        ' Try block throws, which is how failure is detected below.
        Dim TestReturn() As String
        Try
            ' Two credential sets are used: UserAndPass, looked up by node and remote host, goes
            ' inside the payload, while NetworkUserAndPass is passed to the transport call itself.
            Dim UserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            'with protobuf-net
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                ' Protobuf branch, taken only when the version is 300 or more and the connection
                ' reports UseProtobuf; VB And evaluates both sides, which works here because
                ' m_OPCWCF was checked above.
                Dim OBJ As New Ver_User_Pass_String
                OBJ.Version = 1
                ' Below version 311 the payload carries the plain user and encrypted password. At
                ' 311 and above the fields are filled only when a remote host is selected, with an
                ' empty user and the ComputeABAsString result, and with no remote host both fields
                ' are left unset.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    OBJ.UserName = UserAndPass.User
                    OBJ.EncryptedPassword = UserAndPass.PasswordEncrypted
                Else
                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                        OBJ.UserName = ""
                        OBJ.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPass.User, UserAndPass.PasswordEncrypted)
                    End If
                End If
                OBJ.StringValue = Name
                ' Two layers: the payload is serialized first and its bytes become DataAsBytes of
                ' the outer packet, which is serialized again into ByteFinal.
                Dim ms As New System.IO.MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, OBJ)
                Dim BytData() As Byte = ms.ToArray()

                Dim MST As New System.IO.MemoryStream()
                Dim FENREVELPacket As New FENREVELPacket
                ' A selected remote host makes the packet V2 with Remote_Request mode and LDCHost
                ' set to that host; otherwise it is V1 and the LDC fields are left unset.
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' The command number is the only field that sets this packet apart from the SMS
                ' (246) and voice (247) requests, which build the same payload and packet layout.
                FENREVELPacket.CommandNumber = 245
                FENREVELPacket.DataAsBytes = BytData
                ProtoBuf.Serializer.Serialize(MST, FENREVELPacket)
                Dim ByteFinal() As Byte = MST.ToArray()

                ' The last argument is True when a remote host is selected. The reply bytes are
                ' deserialized as a string array of status and message.
                Dim ReturnBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ByteFinal, NetworkUserAndPass.User, NetworkUserAndPass.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")
                TestReturn = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(ReturnBytes))
            Else 'prior versions
                ' Older servers take an object array converted to bytes. The remote form puts 2,
                ' 1, the host name and an empty string before the call name; the direct form puts
                ' only 1. In both, the argument array holds 1, the user, the encrypted password
                ' and the group name.
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureTestEMailAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                Else
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureTestEMailAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                End If
            End If
        Catch ex As Exception
            ' Any failure in credential lookup, serialization, the service call or deserialization
            ' marks the form offline. The exception text is not shown, and TestReturn stays
            ' Nothing.
            SetAsOffline()
        End Try
        ' Nothing here means the call threw, so one generic error box is shown.
        If TestReturn Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error in Testing Alarm Notification Group", "Alarm Notification Group not testing in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Element 0 carries the status and element 1 the message, and element 1 is read only when
        ' the status is not exactly "Success".
        If TestReturn(0) <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(TestReturn(1), "Alarm Notification Group not tested in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Sends a test SMS for the group. It follows TestEmail step for step, but uses threshold 188,
    ''' command 246 and the SecureTestSMSAlarmNotification call.
    ''' </summary>
    Private Sub TestSMS()
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' This threshold is higher than the email test's 180, so a server at 185 can test email
        ' but is stopped here.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 188 Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " is an older version that does not support testing SMS Notification", "Need to upgrade " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If Me.btnApplyChanges.IsEnabled Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Continue with Test", "Changes to Alarm Notification Group have not yet been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        Dim Name As String
        Name = Me.m_controls.Item("Name").Prop.PropValue
        Dim TestReturn() As String
        Try
            Dim UserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            ' Same transport choice as the email test: protobuf for version 300 and above with
            ' UseProtobuf, else the object-array call.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim OBJ As New Ver_User_Pass_String
                OBJ.Version = 1
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    OBJ.UserName = UserAndPass.User
                    OBJ.EncryptedPassword = UserAndPass.PasswordEncrypted
                Else
                    ' Same credential rule: at 311 and above, with no remote host, UserName and
                    ' EncryptedPassword stay unset.
                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                        OBJ.UserName = ""
                        OBJ.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPass.User, UserAndPass.PasswordEncrypted)
                    End If
                End If
                OBJ.StringValue = Name
                Dim ms As New System.IO.MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, OBJ)
                Dim BytData() As Byte = ms.ToArray()

                Dim MST As New System.IO.MemoryStream()
                Dim FENREVELPacket As New FENREVELPacket
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' SMS requests use 246; the payload is the same Ver_User_Pass_String as the email
                ' and voice tests.
                FENREVELPacket.CommandNumber = 246
                FENREVELPacket.DataAsBytes = BytData
                ProtoBuf.Serializer.Serialize(MST, FENREVELPacket)
                Dim ByteFinal() As Byte = MST.ToArray()

                Dim ReturnBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ByteFinal, NetworkUserAndPass.User, NetworkUserAndPass.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")
                TestReturn = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(ReturnBytes))
            Else 'older versions
                ' The old-protocol path differs from the email one only in the call name
                ' SecureTestSMSAlarmNotification.
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureTestSMSAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                Else
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureTestSMSAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                End If
            End If
        Catch ex As Exception
            ' As in the email test, failures are swallowed here and show up as a Nothing reply
            ' below.
            SetAsOffline()
        End Try
        If TestReturn Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error in Testing Alarm Notification Group", "Alarm Notification Group not testing in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' No message on success, as in the email test.
        If TestReturn(0) <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(TestReturn(1), "Alarm Notification Group not tested in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Sends a test voice notification for the group. It has the same flow as TestSMS, with the
    ''' same 188 threshold, but uses command 247 and SecureTestVoiceAlarmNotification.
    ''' </summary>
    Private Sub TestVoice()
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Voice shares the SMS threshold of 188.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 188 Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " is an older version that does not support testing Voice Notification", "Need to upgrade " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Me.btnApplyChanges.IsEnabled Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Continue with Test", "Changes to Alarm Notification Group have not yet been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If

        Dim Name As String
        Name = Me.m_controls.Item("Name").Prop.PropValue
        Dim TestReturn() As String
        Try
            Dim UserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim OBJ As New Ver_User_Pass_String
                OBJ.Version = 1
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    OBJ.UserName = UserAndPass.User
                    OBJ.EncryptedPassword = UserAndPass.PasswordEncrypted
                Else
                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                        OBJ.UserName = ""
                        OBJ.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPass.User, UserAndPass.PasswordEncrypted)
                    End If
                End If
                OBJ.StringValue = Name
                Dim ms As New System.IO.MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, OBJ)
                Dim BytData() As Byte = ms.ToArray()

                Dim MST As New System.IO.MemoryStream()
                Dim FENREVELPacket As New FENREVELPacket
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Voice requests use 247; everything else in the packet matches the other two
                ' tests.
                FENREVELPacket.CommandNumber = 247
                FENREVELPacket.DataAsBytes = BytData
                ProtoBuf.Serializer.Serialize(MST, FENREVELPacket)
                Dim ByteFinal() As Byte = MST.ToArray()

                Dim ReturnBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ByteFinal, NetworkUserAndPass.User, NetworkUserAndPass.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")
                TestReturn = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(ReturnBytes))
            Else 'older versions
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    ' The old-protocol call name is the only difference from the SMS path.
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureTestVoiceAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                Else
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureTestVoiceAlarmNotification", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, Name}})))
                End If
            End If
        Catch ex As Exception
            SetAsOffline()
        End Try
        ' A Nothing reply again means the call threw and the form was set offline.
        If TestReturn Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error in Testing Alarm Notification Group", "Alarm Notification Group not testing in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If TestReturn(0) <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(TestReturn(1), "Alarm Notification Group not tested in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to verify a "from" number for the group. ServiceType comes from the caller
    ''' and is passed on unchanged; sender and e are not read. Compared with the three tests, it
    ''' adds a VerifyParameters gate, sends a different payload under command 248, and also shows
    ''' the reply on success.
    ''' </summary>
    Private Sub VerifyFromNumber(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs, ByVal ServiceType As Integer)
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 188 Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " is an older version that does not support verifying Account Authentication", "Need to upgrade " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Me.btnApplyChanges.IsEnabled Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Continue with Verification", "Changes to Alarm Notification Group have not yet been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If

        ' VerifyParameters runs after the unapplied-changes prompt, and a False result ends the
        ' method here with no further message from this method.
        If VerifyParameters() = False Then
            Exit Sub
        End If
        Dim Name As String
        Name = Me.m_controls.Item("Name").Prop.PropValue
        Dim TestReturn() As String
        Try
            Dim UserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPass As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                ' This payload holds ServiceType and GroupName instead of StringValue. GroupName
                ' is read again from the same "Name" control, and the credential fields follow the
                ' same 311 and remote-host rule as the tests.
                Dim OBJ As New Verify_From_Number
                OBJ.Version = 1
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    OBJ.UserName = UserAndPass.User
                    OBJ.EncryptedPassword = UserAndPass.PasswordEncrypted
                Else
                    If Me.m_RemoteSCADAHostNameSelected <> "" Then
                        OBJ.UserName = ""
                        OBJ.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPass.User, UserAndPass.PasswordEncrypted)
                    End If
                End If
                OBJ.ServiceType = ServiceType
                OBJ.GroupName = Me.m_controls.Item("Name").Prop.PropValue
                Dim ms As New System.IO.MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, OBJ)
                Dim BytData() As Byte = ms.ToArray()

                Dim MST As New System.IO.MemoryStream()
                Dim FENREVELPacket As New FENREVELPacket
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacket.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Command 248 selects the verification request within the protobuf packet.
                FENREVELPacket.CommandNumber = 248
                FENREVELPacket.DataAsBytes = BytData
                ProtoBuf.Serializer.Serialize(MST, FENREVELPacket)
                Dim ByteFinal() As Byte = MST.ToArray()

                Dim ReturnBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(ByteFinal, NetworkUserAndPass.User, NetworkUserAndPass.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")
                TestReturn = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(ReturnBytes))
            Else
                'previous versions
                Dim Params() As Object = New Object() {1, ServiceType, Me.m_controls.Item("Name").Prop.PropValue}
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    ' Older servers have no dedicated call. The generic SecureSetWelreZoObject
                    ' is used with the name "VerifyFromNumber" and Params of 1, ServiceType and
                    ' the group name.
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, "VerifyFromNumber", Params}})))
                Else
                    ' The direct form nests the same "VerifyFromNumber" name and Params as the
                    ' remote form, without the host prefix.
                    TestReturn = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, UserAndPass.User, UserAndPass.PasswordEncrypted, "VerifyFromNumber", Params}})))
                End If
            End If
        Catch ex As Exception
            SetAsOffline()
        End Try
        ' A Nothing reply means an exception set the form offline; the message box titles are
        ' shared with the test methods.
        If TestReturn Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error in Testing Alarm Notification Group", "Alarm Notification Group not testing in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Both outcomes show element 1, as an error on failure and as information titled "Verify
        ' From Number" on success, so any reply that reaches here is read as having at least two
        ' elements.
        If TestReturn(0) <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(TestReturn(1), "Alarm Notification Group not tested in " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Xceed.Wpf.Toolkit.MessageBox.Show(TestReturn(1), "Verify From Number", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Builds the key "Server: &lt;server&gt; Hosting Name: &lt;hosting name&gt;" from the two text
    ''' boxes and compares it with each list view item's content. For example, server "plc1" with
    ''' hosting name "north" gives "Server: plc1 Hosting Name: north". A match shows an error and
    ''' returns False; an empty list or no match returns True.
    ''' </summary>
    Private Function VerifyLDCParameters() As Boolean

        Dim Key As String = "Server: " & Me.m_controls.Item("Server").GetTextBoxText _
                  & " Hosting Name: " & Me.m_controls.Item("HostingName").GetTextBoxText
        For Each Item As ListViewItem In Me.LV.Items
            ' Content is read late-bound through its Text member, so every item's content must
            ' expose Text. The comparison is exact and case-sensitive, so a key differing only in
            ' case or spacing counts as unique.
            If Item.Content.Text = Key Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must specify unique Server and Hosting Name", "Server and Hosting Name Already Exists", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
        Next
        Return True
    End Function


End Class
