' Dialog that lists the OPC UA servers a remote service finds at a host typed by the user, and
' lets the user copy one into TextBoxOPCItem before closing with OK or Cancel. The constructor
' stores the service proxy, the network node and an optional remote SCADA host, and asks the
' service for its version. It then calls CheckIfDifferentWelreZo, which records the node and host
' and runs ShowServers. ShowServers repeats version detection and then requests the server list,
' using protobuf packets or older object-array messages according to m_LastSelectedWelreZoVersion
' and the proxy's UseProtobuf flag. That version field is the state all three share, and some
' failure paths reset it to 0 so it is detected again.
Imports FENREVEL_DriverLibrary.ABFunctions

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Services
Imports System.Windows
Imports System.Xml.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MahApps.Metro.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class FormBrowseOPCUAServers
    Inherits MetroWindow

    ''' <summary>
    ''' Service proxy through which every request in this form is sent; it is set once in the
    ''' constructor from the caller's reference.
    ''' </summary>
    Dim m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Holds the proxy used in the previous pass of CheckIfDifferentWelreZo. While it is Nothing,
    ''' that method skips its own version check and goes straight to recording the selection and
    ''' listing servers.
    ''' </summary>
    Dim mLastUsedOPCWCF As IOPCWCF
    ''' <summary>
    ''' Last version number reported by the service, with 0 meaning not known. In ShowServers, 300
    ''' or more with UseProtobuf uses protobuf packets, 217 and up otherwise uses object-array
    ''' messages, and 1 to 216 is rejected as too old.
    ''' </summary>
    Friend m_LastSelectedWelreZoVersion As Integer = 0
    ''' <summary>
    ''' Node whose network credentials authenticate every call; it is compared with
    ''' m_LastUsedNetworkNodeSelected to detect a change of target.
    ''' </summary>
    Dim m_NetworkNodeNameSelected As String = ""
    Dim m_LastUsedNetworkNodeSelected As String = ""
    ''' <summary>
    ''' Empty sends requests to the main plugin. Any other value routes them to that host, both in
    ''' protobuf packet headers and in the legacy array prefix {2, 1, host, "", ...}.
    ''' </summary>
    Dim m_RemoteSCADAHostNameSelected As String = ""
    Dim m_LastUsedRemoteSCADAHostNameSelected As String = ""
    Dim m_InstanceGUIDFromForm As String = ""


    ''' <summary>
    ''' NOTE: This Code is duplicated in all the Browse Server Forms
    ''' This is so if we use multiple display machines we get a unique ID for each
    ''' All Instances on a Single Display Machine share the same GUID
    ''' </summary>
    Private Function LocalInstanceGUID() As String

        ' Generated on the first call and cached in the field, so later calls on this form return
        ' the same string.
        If m_InstanceGUIDFromForm = "" Then

            Dim g As Guid
            Dim bytes(15) As Byte
            ' Sixteen random bytes are exactly what the Guid(Byte()) constructor takes, so every
            ' bit of the resulting GUID comes from the random generator.
            Dim newRNG As New System.Security.Cryptography.RNGCryptoServiceProvider()
            'Fill the array with a random value.
            newRNG.GetBytes(bytes)
            'Return a new Guid.

            g = New Guid(bytes)
            m_InstanceGUIDFromForm = g.ToString
        End If

        Return m_InstanceGUIDFromForm

    End Function


    ''' <summary>
    ''' Clears the list, detects the service version, then asks for the OPC UA servers at the host
    ''' typed in TextBoxHostName, choosing the request format from that version. Failures are shown
    ''' in a message box and leave the list empty.
    ''' </summary>
    Private Sub ShowServers()
        Dim strServers() As String
        Dim strError As String
        ListBoxOPCUAServers.Items.Clear()
        Dim OPCServerString As String

        ' With an unchanged node and host this call does nothing; otherwise it lists the servers
        ' itself, and the listing below then runs a second time.
        CheckIfDifferentWelreZo()
        ' These network-node credentials authenticate the transport call and are passed to
        ' SecureFENREVELProtobuf separately from any credentials placed inside the request.
        Dim User_Pass As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try

            Dim NeedToCheckWelreZoVersion As Boolean = False
            ' VB's And binds tighter than Or, so this reads (version >= 300 And UseProtobuf) Or
            ' version < 1, and both operands are always evaluated. Example: version 0 tries
            ' protobuf first, version 250 goes straight to the legacy request, and version 320
            ' without UseProtobuf also goes legacy.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf = True Or m_LastSelectedWelreZoVersion < 1 Then


                Try


                    Dim ms2 As New IO.MemoryStream
                    ' The same value 6 is sent in the legacy GetVersion parameters below, and the
                    ' protobuf reply is read as Response_GetVersion_6.
                    Dim VersionSendToServer As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(ms2, VersionSendToServer)
                    Dim ms2bytes As Byte() = ms2.ToArray

                    Dim msFENREVEL As New IO.MemoryStream
                    Dim v As New FENREVELPacket()

                    ' With a remote host, the packet is marked for the remote-host plugin and
                    ' carries the host name in LDCHost; otherwise it goes to the main plugin with
                    ' no routing fields.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        v.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        v.LDCMode = LDC_Handling_Modes.Remote_Request
                        v.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        v.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    v.CommandNumber = command.GetFENREVELVersion
                    v.DataAsBytes = ms2bytes

                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msFENREVEL, v)
                    Dim vbytes() As Byte = msFENREVEL.ToArray

                    ' The last argument tells the service whether the packet targets a remote
                    ' host.
                    Dim bytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vbytes, User_Pass.User, User_Pass.PasswordEncrypted,
                                                                     m_RemoteSCADAHostNameSelected <> "")
                    Dim msResult As New IO.MemoryStream(bytes)
                    Dim RXVersion As Response_GetVersion_6

                    RXVersion = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(msResult)

                    ' A reply below 1 is treated like a failure and triggers the legacy request,
                    ' as does any exception from the call or from deserialization.
                    If RXVersion.FENREVELVersion < 1 Then
                        NeedToCheckWelreZoVersion = True
                    Else
                        m_LastSelectedWelreZoVersion = RXVersion.FENREVELVersion
                    End If

                Catch ex As Exception
                    NeedToCheckWelreZoVersion = True
                End Try

            Else
                NeedToCheckWelreZoVersion = True
            End If

            If NeedToCheckWelreZoVersion Then

                ' The local layout is {1, command name, parameters}. The remote branch replaces
                ' this with six slots {2, 1, host, "", command name, parameters}, and ReDim
                ' without Preserve is enough because no slot is set yet.
                Dim bytesSend(2) As Object
                Dim paramsSend(0) As Object
                paramsSend(0) = 6


                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim bytesSend(5)
                    bytesSend(0) = 2
                    bytesSend(1) = 1
                    bytesSend(2) = m_RemoteSCADAHostNameSelected
                    bytesSend(3) = ""
                    bytesSend(4) = "GetVersion"
                    bytesSend(5) = paramsSend
                Else

                    bytesSend(0) = 1
                    bytesSend(1) = "GetVersion"
                    bytesSend(2) = paramsSend

                End If

                ' ClassByteConvert turns the object array into bytes for SecureWelreZo and decodes
                ' the reply back into an object array, whose first element holds the version.
                Dim bytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(bytesSend))
                Dim bytesReceived() As Object = ClassByteConvert.FromByte(bytes)

                ' CInt throws if the first element is missing or not numeric. That exception lands
                ' in the outer handler, which shows it and leaves the list empty.
                m_LastSelectedWelreZoVersion = CInt(bytesReceived(0))

            End If

        Catch ex As Exception
            ' Any failure in version detection ends here with a message, with the list already cleared.
            MessageBox.Show(ex.Message, "Error Returning OPC Server List",
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Return

        End Try

        ' A version still below 1 here lists nothing and shows no message.
        If m_LastSelectedWelreZoVersion >= 1 Then

            If m_LastSelectedWelreZoVersion >= 217 Then

                If m_LastSelectedWelreZoVersion >= 128 Then

                    Dim bytesreceived() As Object

                    ' Credentials embedded in the request payload come from GetUserAndPassword
                    ' using both the node and the remote host, while the transport still uses
                    ' User_Pass.
                    Dim UAP_Output As ClassUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)


                    Try


                        ' Same protocol rule as detection: protobuf is used only when the service
                        ' reports 300 or more and the proxy has UseProtobuf set.
                        If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf = True Then

                            Dim px As New Ver_User_Pass_String
                            px.Version = 1
                            ' Versions 300 to 310 get the plain user name and encrypted password.
                            ' From 311 the fields are filled only for a remote host, with an empty
                            ' user name and a value from ComputeABAsString; for a local request at
                            ' 311 or more, both stay unset.
                            If m_LastSelectedWelreZoVersion < 311 Then
                                px.UserName = UAP_Output.User
                                px.EncryptedPassword = UAP_Output.PasswordEncrypted
                            Else
                                ' new with new user name
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    px.UserName = ""
                                    px.EncryptedPassword = ComputeABAsString(UAP_Output.User, UAP_Output.PasswordEncrypted)
                                End If
                            End If
                            ' TextBoxHostName supplies the host whose OPC UA servers are
                            ' requested, in both the protobuf and the legacy formats.
                            px.StringValue = TextBoxHostName.Text

                            Dim px_ms As New IO.MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(px_ms, px)
                            Dim pxb() As Byte = px_ms.ToArray

                            Dim msFENREVEL As New IO.MemoryStream
                            Dim px_FENREVEL As New FENREVELPacket()

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                px_FENREVEL.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                px_FENREVEL.LDCMode = LDC_Handling_Modes.Remote_Request
                                px_FENREVEL.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                px_FENREVEL.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            ' Here the request is identified by the plain command number 11,
                            ' whereas version detection uses the named command constant.
                            px_FENREVEL.CommandNumber = 11
                            px_FENREVEL.DataAsBytes = pxb

                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msFENREVEL, px_FENREVEL)
                            Dim bytes_fenrevel() As Byte = msFENREVEL.ToArray

                            Dim bytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes_fenrevel, User_Pass.User, User_Pass.PasswordEncrypted,
                                                                             m_RemoteSCADAHostNameSelected <> "")

                            Dim msResult As New IO.MemoryStream(bytes)
                            Dim RX As Strings_Result
                            ' When Success is False, the error text is shown and strServers stays
                            ' Nothing, so nothing is added below.
                            RX = ProtoBuf.Serializer.Deserialize(Of Strings_Result)(msResult)
                            If RX.Success Then
                                strServers = RX.theStrings
                            Else
                                MessageBox.Show(RX.ErrorString, "Error Returning OPC Server List",
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        Else


                            If m_RemoteSCADAHostNameSelected <> "" Then

                                ' Remote form of the legacy request; its parameter array carries
                                ' the same credentials and host name as the local form below.
                                Dim bytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "OPCUAFindServers", New Object() {1, UAP_Output.User, UAP_Output.PasswordEncrypted, TextBoxHostName.Text, strError, 0}}))
                                bytesreceived = ClassByteConvert.FromByte(bytes)
                            Else
                                Dim bytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "OPCUAFindServers", New Object() {1, UAP_Output.User, UAP_Output.PasswordEncrypted, TextBoxHostName.Text, strError, 0}}))
                                bytesreceived = ClassByteConvert.FromByte(bytes)
                            End If

                            ' A Nothing from FromByte is reported with a fixed message instead of
                            ' an exception.
                            If bytesreceived Is Nothing Then
                                MessageBox.Show("Error Returning OPC Server List", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If

                            ' The reply layout is {status, payload}. "Success" puts a String array
                            ' in slot 1, and any other status puts the error text there.
                            If CStr(bytesreceived(0)) = "Success" Then
                                strServers = CType(bytesreceived(1), String())
                            Else
                                MessageBox.Show(CStr(bytesreceived(1)), "Error Returning OPC Server List",
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If

                        End If


                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Error Returning OPC Server List",
                                        MessageBoxButton.OK, MessageBoxImage.Error)
                        ' Resetting to 0 makes the next ShowServers take the version < 1 branch,
                        ' so detection starts again with the protobuf attempt.
                        m_LastSelectedWelreZoVersion = 0
                    End Try

                End If
            Else
                ' Reached for versions 1 to 216.
                MessageBox.Show("The " & OEM_Engine_Service & " version is too old to support OPC UA", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            If strServers IsNot Nothing Then
                ' A list whose first entry is "Error" is an error report, with the text in the
                ' second entry. Because of the length test, a one-element list {"Error"} is not
                ' treated this way and is added as a server name.
                If strServers.GetLength(0) > 1 AndAlso strServers(0) = "Error" Then
                    MessageBox.Show(strServers(1), "Error Returning OPC Server List",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Each returned string becomes one list item in the order received; an empty array
                ' leaves the list empty.
                For Each OPCServerString In strServers
                    ListBoxOPCUAServers.Items.Add(OPCServerString)
                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Detects a change of network node or remote host since the last pass. On a change, it
    ''' re-detects the version when a previous proxy exists, ignoring any failure, then records the
    ''' current proxy, node and host and lists the servers.
    ''' </summary>
    Private Sub CheckIfDifferentWelreZo()
        Dim User_Pass As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        ' The last-used values start as "", so on the first call any non-empty node or host counts
        ' as a change. With both empty, this block is skipped and the list stays empty until
        ' Refresh is pressed.
        If m_LastUsedNetworkNodeSelected <> m_NetworkNodeNameSelected Or
            m_LastUsedRemoteSCADAHostNameSelected <> m_RemoteSCADAHostNameSelected Then
            ' On the first call this is Nothing, so the version found by the constructor is kept
            ' without a second request.
            If mLastUsedOPCWCF IsNot Nothing Then
                Try

                    Dim NeedToCheckWelreZoVersion As Boolean = False
                    ' Same detection order as in ShowServers: protobuf first when allowed or when
                    ' the version is unknown, then the legacy GetVersion request.
                    If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf = True Or m_LastSelectedWelreZoVersion < 1 Then

                        Try


                            Dim ms2 As New IO.MemoryStream
                            Dim VersionSendToServer As Integer = 6
                            ProtoBuf.Serializer.Serialize(Of Integer)(ms2, VersionSendToServer)
                            Dim ms2bytes As Byte() = ms2.ToArray

                            Dim msFENREVEL As New IO.MemoryStream
                            Dim v As New FENREVELPacket()

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                v.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                v.LDCMode = LDC_Handling_Modes.Remote_Request
                                v.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                v.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            v.CommandNumber = command.GetFENREVELVersion
                            v.DataAsBytes = ms2bytes

                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msFENREVEL, v)
                            Dim vbytes() As Byte = msFENREVEL.ToArray

                            Dim bytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vbytes, User_Pass.User, User_Pass.PasswordEncrypted,
                                                                             m_RemoteSCADAHostNameSelected <> "")
                            Dim msResult As New IO.MemoryStream(bytes)
                            Dim RXVersion As Response_GetVersion_6

                            RXVersion = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(msResult)

                            If RXVersion.FENREVELVersion < 1 Then
                                NeedToCheckWelreZoVersion = True
                            Else
                                m_LastSelectedWelreZoVersion = RXVersion.FENREVELVersion
                            End If

                        Catch ex As Exception
                            NeedToCheckWelreZoVersion = True
                        End Try

                    Else
                        NeedToCheckWelreZoVersion = True
                    End If

                    If NeedToCheckWelreZoVersion Then
                        Dim bytesSend(2) As Object
                        Dim paramsSend(0) As Object
                        paramsSend(0) = 6


                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ReDim bytesSend(5)
                            bytesSend(0) = 2
                            bytesSend(1) = 1
                            bytesSend(2) = m_RemoteSCADAHostNameSelected
                            bytesSend(3) = ""
                            bytesSend(4) = "GetVersion"
                            bytesSend(5) = paramsSend
                        Else

                            bytesSend(0) = 1
                            bytesSend(1) = "GetVersion"
                            bytesSend(2) = paramsSend

                        End If

                        Dim bytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(bytesSend))
                        Dim bytesReceived() As Object = ClassByteConvert.FromByte(bytes)

                        m_LastSelectedWelreZoVersion = CInt(bytesReceived(0))

                    End If

                Catch ex As Exception

                End Try
            End If

            ' These are recorded even when detection failed, so this method does not repeat a pass
            ' until the node or the host changes again.
            mLastUsedOPCWCF = m_OPCWCF

            m_LastUsedNetworkNodeSelected = m_NetworkNodeNameSelected
            m_LastUsedRemoteSCADAHostNameSelected = m_RemoteSCADAHostNameSelected
            ' The last used values are updated above before this call, so the
            ' CheckIfDifferentWelreZo call at the top of ShowServers sees no change and does
            ' not call back here again.
            ShowServers()
        End If
    End Sub
    ''' <summary>
    ''' Refresh repeats detection and listing using the current host name text, and the list is
    ''' cleared at the start of each pass.
    ''' </summary>
    Private Sub ButtonRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonRefresh.Click
        ShowServers()
        Return
    End Sub

    ''' <summary>
    ''' Stores the proxy and the selection, detects the version, then calls CheckIfDifferentWelreZo,
    ''' which lists the servers when the node or the host is non-empty.
    ''' </summary>
    Friend Sub New(ByRef OPCWCF As IOPCWCF, ByVal NetworkNodeSelected As String, ByVal RemoteSCADAHostNameSelected As String)
        InitializeComponent()

        m_NetworkNodeNameSelected = NetworkNodeSelected
        m_RemoteSCADAHostNameSelected = RemoteSCADAHostNameSelected

        Me.m_OPCWCF = OPCWCF

        ' Same transport credentials that ShowServers uses for its calls.
        Dim User_Pass As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try

            Dim NeedToCheckWelreZoVersion As Boolean = False
            ' m_LastSelectedWelreZoVersion starts at 0 on a new form, so this test is false
            ' here and the version comes from the GetVersion request below.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf = True Then


                Try


                    Dim ms2 As New IO.MemoryStream
                    Dim VersionSendToServer As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(ms2, VersionSendToServer)
                    Dim ms2bytes As Byte() = ms2.ToArray

                    Dim msFENREVEL As New IO.MemoryStream
                    Dim v As New FENREVELPacket()

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        v.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        v.LDCMode = LDC_Handling_Modes.Remote_Request
                        v.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        v.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    v.CommandNumber = command.GetFENREVELVersion
                    v.DataAsBytes = ms2bytes

                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msFENREVEL, v)
                    Dim vbytes() As Byte = msFENREVEL.ToArray

                    Dim bytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vbytes, User_Pass.User, User_Pass.PasswordEncrypted,
                                                                     m_RemoteSCADAHostNameSelected <> "")
                    Dim msResult As New IO.MemoryStream(bytes)
                    Dim RXVersion As Response_GetVersion_6

                    RXVersion = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(msResult)

                    If RXVersion.FENREVELVersion < 1 Then
                        NeedToCheckWelreZoVersion = True
                    Else
                        m_LastSelectedWelreZoVersion = RXVersion.FENREVELVersion
                    End If


                Catch ex As Exception
                    NeedToCheckWelreZoVersion = True
                End Try


            Else
                NeedToCheckWelreZoVersion = True
            End If

            If NeedToCheckWelreZoVersion Then
                Dim bytesSend(2) As Object
                Dim paramsSend(0) As Object
                paramsSend(0) = 6


                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim bytesSend(5)
                    bytesSend(0) = 2
                    bytesSend(1) = 1
                    bytesSend(2) = m_RemoteSCADAHostNameSelected
                    bytesSend(3) = ""
                    bytesSend(4) = "GetVersion"
                    bytesSend(5) = paramsSend
                Else

                    bytesSend(0) = 1
                    bytesSend(1) = "GetVersion"
                    bytesSend(2) = paramsSend

                End If

                Dim bytes() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(bytesSend))
                Dim bytesReceived() As Object = ClassByteConvert.FromByte(bytes)

                m_LastSelectedWelreZoVersion = CInt(bytesReceived(0))

            End If

        Catch ex As Exception
            ' Any failure leaves the version unknown, so the next detection tries protobuf first.
            m_LastSelectedWelreZoVersion = 0
        End Try

        ' Add any initialization after the InitializeComponent() call.
        CheckIfDifferentWelreZo()
    End Sub

    ''' <summary>
    ''' Copies the chosen server into TextBoxOPCItem. Clearing the list makes SelectedItem Nothing,
    ''' and ToString then throws; the empty handler ignores that and keeps the previous text.
    ''' </summary>
    Private Sub ListBoxOPCUAServers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBoxOPCUAServers.SelectionChanged
        Try
            TextBoxOPCItem.Text = ListBoxOPCUAServers.SelectedItem.ToString
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For a window shown with ShowDialog, setting DialogResult ends the dialog and returns True to
    ''' the caller.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False to a caller that opened the window with ShowDialog.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class
