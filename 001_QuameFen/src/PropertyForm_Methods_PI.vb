' Fetches lists of configured names from the selected network node's service and shows them in the
' form's list view, and provides entry points for UDP broadcast and UDP receive that hand off to
' GetProperties. Every entry point first clears LV and m_ListOfGroups and checks the service
' connection through GetWelreZoService. The name-list methods choose a wire format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. At 300 and above, with protobuf enabled, they
' send protobuf packets: 303 switches to the encrypted envelope, and 311 adds
' ConfigPack/ConfigUnPack wrapping. Below that, they fall back to object arrays packed by
' ClassByteConvert. Replies land in m_GroupNames and reach the list only through SetItemsToList.
Imports System.ServiceModel
Imports ProtoBuf
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Windows.Threading
Imports Xceed.Wpf.Toolkit
Partial Public Class PropertyForm

    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' Asks the service for the names under the "Data Route" config type by sending the sub-method
    ''' "GetListViewNames", then fills the list view. The list is cleared before any network work,
    ''' so every failure path leaves it empty rather than stale.
    ''' </summary>
    Public Sub SecureGetDataRouteNames()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        ' If the node's service can't be reached, a modal error dialog centred on parentMainWindow
        ' is shown and the method returns before any credentials are read.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.Owner = parentMainWindow
            FormServiceConnectError.WindowStartupLocation = WindowStartupLocation.CenterOwner
            FormServiceConnectError.ShowDialog()
            Return
        End If
        Try
            ' Two credential sets are used. The client user and password, looked up for the node
            ' and any remote host, travel inside the request payload. The network user and
            ' password below authenticate only the transport call.
            Dim UserPasswordClient As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim UserPasswordNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim Success As Boolean = False
            ' Worked cases: version 305 with no remote host takes the protobuf path with the
            ' encrypted envelope and no ConfigPack step. Version 311 with no remote host adds
            ' ConfigPack on send and ConfigUnPack on reply. Version 250, or any version when
            ' UseProtobuf is false, takes the object-array path.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                Dim Config_Values As Config_Values
                Dim ConfigValuesWithEncryption As Config_Values_with_Encryption
                ' From 303 the request uses Config_Values_with_Encryption; below it, the plain
                ' Config_Values. Later steps test the same 303 threshold, so only the variable
                ' built here is ever touched.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValuesWithEncryption = New Config_Values_with_Encryption
                    ConfigValuesWithEncryption.Version = 1
                    ' Between 303 and 310 the client credentials go into the envelope as they are.
                    ' From 311 with a remote host, the user name is blanked and the password field
                    ' carries ComputeABAsString of user and password. From 311 with no remote
                    ' host, both fields are left unset, because the credentials instead key the
                    ' ConfigPack step further down.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigValuesWithEncryption.UserName = UserPasswordClient.User
                        ConfigValuesWithEncryption.EncryptedPassword = UserPasswordClient.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ConfigValuesWithEncryption.UserName = ""
                            ConfigValuesWithEncryption.EncryptedPassword = ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted)
                        End If
                    End If
                    ConfigValuesWithEncryption.ConvertPropertiesVersion = 2
                    ConfigValuesWithEncryption.FromConfigApp = True
                    ConfigValuesWithEncryption.ConfigType = "Data Route"
                Else
                    Config_Values = New Config_Values
                    Config_Values.Version = 1
                    Config_Values.UserName = UserPasswordClient.User
                    Config_Values.EncryptedPassword = UserPasswordClient.PasswordEncrypted
                    Config_Values.ConvertPropertiesVersion = 2
                    Config_Values.FromConfigApp = True
                    Config_Values.ConfigType = "Data Route"
                End If

                ' The inner request names the remote method to run. It is serialized on its own
                ' and stored as packed bytes inside the outer envelope, so the service decodes two
                ' protobuf layers.
                Dim Config_Sub_Values As New Config_Sub_Values
                Config_Sub_Values.Version = 1
                Config_Sub_Values.MethodName = "GetListViewNames"
                Dim ms2 As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(ms2, Config_Sub_Values)
                Dim p_Bytes00 As Byte() = ms2.ToArray
                ' The 303+ envelope takes the bytes through SetPackedValueFromRequest, while the
                ' older type exposes a plain property.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValuesWithEncryption.SetPackedValueFromRequest(p_Bytes00)
                Else
                    Config_Values.PackedValueFromRequest = p_Bytes00
                End If

                Dim ms As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(ms, ConfigValuesWithEncryption)
                Else
                    Serializer.Serialize(Of Config_Values)(ms, Config_Values)
                End If
                Dim p_Bytes0 As Byte() = ms.ToArray

                Dim ms1 As New MemoryStream
                Dim theFenrevelPacket As New FENREVELPacket
                ' With a remote host selected, the packet is marked as a V2 remote request
                ' addressed to that host. Otherwise it targets the main plugin as V1.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    theFenrevelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    theFenrevelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    theFenrevelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    theFenrevelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' The command must match how DataAsBytes is encoded. From 311 without a remote
                ' host, the serialized envelope is wrapped by ConfigPack, keyed by the
                ' user/password hash and BaseInstanceID, and sent as
                ' ConfigValuesWithLocalInstance. From 303, or at 311 with a remote host, it is
                ' sent unwrapped as ConfigValuesWithEncrpt. Below 303 it goes as ConfigValues.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    p_Bytes0 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted),
                                          m_OPCWCF.BaseInstanceID, p_Bytes0)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValues
                End If
                theFenrevelPacket.DataAsBytes = p_Bytes0

                Serializer.Serialize(Of FENREVELPacket)(ms1, theFenrevelPacket)
                Dim p_Bytes As Byte() = ms1.ToArray

                ' The whole packet goes out under the network credentials. The last argument tells
                ' the transport whether a remote host is involved, and the returned bytes are the
                ' service's reply.
                Dim p_Bytes1 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(p_Bytes, UserPasswordNetwork.User,
                                        UserPasswordNetwork.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                Dim BadParse As Boolean = False
                ' At 311 and above the reply must be unwrapped with a second key that mirrors the
                ' send side. With a remote host that key is the same user/password hash. Locally
                ' it is BaseInstanceID, matching the key ConfigPack used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim Password As String = ""

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Password = ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted)
                    Else
                        Password = m_OPCWCF.BaseInstanceID
                    End If
                    ' A failed unwrap is reported as a network error and sets BadParse.
                    ' Deserialization is then skipped and Success stays false, so the list stays
                    ' empty.
                    Try
                        p_Bytes1 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted),
                                                Password, p_Bytes1)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Data Route Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        BadParse = True
                    End Try
                End If

                If BadParse = False Then
                    Dim ms3 As New IO.MemoryStream(p_Bytes1)
                    ' The reply type follows the same 303 threshold as the request. The names come
                    ' from a second protobuf layer: a String array serialized inside the result's
                    ' packed response bytes.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim Config_Values_Result_with_Encryption As Config_Values_Result_with_Encryption =
                                Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms3)
                        If Config_Values_Result_with_Encryption.Success Then
                            Dim Names() As String = Serializer.Deserialize(Of String())(
                                                New IO.MemoryStream(Config_Values_Result_with_Encryption.GetPackedValueFromResponse))

                            ' An empty reply still works: ReDim 0 To -1 yields a zero-length array
                            ' and the copy loop doesn't run. Success is still set, so the list is
                            ' shown empty without an error.
                            ReDim m_GroupNames(0 To Names.Length - 1)
                            For p As Integer = 0 To Names.Length - 1
                                m_GroupNames(p) = Names(p)
                            Next

                            Success = True
                        Else
                            ' A result without Success shows the service's ErrorString.
                            ' m_GroupNames keeps whatever it held before, but nothing is displayed
                            ' because Success stays false.
                            MessageBox.Show("Error: " & Config_Values_Result_with_Encryption.ErrorString, "Get Data Route Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        End If
                    Else
                        Dim Config_Values_Result As Config_Values_Result =
                                Serializer.Deserialize(Of Config_Values_Result)(ms3)
                        If Config_Values_Result.Success Then
                            Dim Names() As String = Serializer.Deserialize(Of String())(
                                                New IO.MemoryStream(Config_Values_Result.PackedValueFromResponse))

                            ReDim m_GroupNames(0 To Names.Length - 1)
                            For p As Integer = 0 To Names.Length - 1
                                m_GroupNames(p) = Names(p)
                            Next

                            Success = True
                        Else
                            MessageBox.Show("Error: " & Config_Values_Result.ErrorString, "Get Data Route Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                ' The object-array path serializes nested Object arrays with ClassByteConvert and
                ' calls SecureWelreZo instead of the protobuf transport.
                Dim ResultsTransfer As Object()
                Dim params As Object() = New Object(0 To 2) {}
                ' With a remote host the outer array has six slots: 2, 1, the host name, an empty
                ' string, the method name "SecureConfigValues", and the inner arguments. The inner
                ' array holds 1, the client user, the encrypted password, the config type, and the
                ' byte-packed sub-request {1, "GetListViewNames"}.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    params = New Object(0 To 5) {}
                    params(0) = 2
                    params(1) = 1
                    params(2) = m_RemoteSCADAHostNameSelected
                    params(3) = ""
                    params(4) = "SecureConfigValues"
                    Dim p_Params1(0 To 4) As Object
                    p_Params1(0) = 1
                    p_Params1(1) = UserPasswordClient.User
                    p_Params1(2) = UserPasswordClient.PasswordEncrypted
                    p_Params1(3) = "Data Route"
                    p_Params1(4) = ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})
                    params(5) = p_Params1
                Else
                    ' Without a remote host the outer array has three slots: 1,
                    ' "SecureConfigValues", and the same five-element inner array.
                    params = New Object(0 To 2) {}
                    params(0) = 1
                    params(1) = "SecureConfigValues"
                    Dim p_Params1(0 To 4) As Object
                    p_Params1(0) = 1
                    p_Params1(1) = UserPasswordClient.User
                    p_Params1(2) = UserPasswordClient.PasswordEncrypted
                    p_Params1(3) = "Data Route"
                    p_Params1(4) = ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})
                    params(2) = p_Params1
                End If

                ResultsTransfer = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(params)))

                ' The reply is an Object array. Element 0 reads "Success" on success, and element
                ' 1 then holds the names array. Otherwise element 1 holds the error text.
                If ResultsTransfer(0).ToString = "Success" Then
                    m_GroupNames = ResultsTransfer(1)
                    Success = True
                Else
                    MessageBox.Show("Error: " & ResultsTransfer(1).ToString, "Get Data Route Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                End If

            End If

            ' Every name is passed through ToString before reaching the list. This lets the
            ' object-array path, where m_GroupNames comes straight from an Object reply, feed
            ' SetItemsToList a String array.
            If Success = True Then
                SetItemsToList((From o In m_GroupNames Select s = o.ToString).ToArray)
            End If
        Catch ex As Exception
            ' Any exception along either path, such as a failed connection or a malformed reply,
            ' ends up here as an error box. The list view stays as it was cleared at the start.
            MessageBox.Show("Error: " & ex.Message, "Get Data Route Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same steps as the data route request, but asks for the "Live Data Cloud Servers"
    ''' config type and titles its message boxes "Get Live Data Cloud Names". It shares
    ''' m_GroupNames, so the two requests overwrite each other's result.
    ''' </summary>
    Public Sub SecureGetLiveDataCloud()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.Owner = parentMainWindow
            FormServiceConnectError.WindowStartupLocation = WindowStartupLocation.CenterOwner
            FormServiceConnectError.ShowDialog()
            Return
        End If
        Try
            Dim ResultsTransfer As Object()
            Dim UserPasswordClient As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim UserPasswordNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim Success As Boolean = False
            ' The version thresholds 300, 303 and 311 act here exactly as in the data route
            ' request, including the rules for the credential fields and the choice of command.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                Dim Config_Values As Config_Values
                Dim ConfigValuesWithEncryption As Config_Values_with_Encryption
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValuesWithEncryption = New Config_Values_with_Encryption
                    ConfigValuesWithEncryption.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigValuesWithEncryption.UserName = UserPasswordClient.User
                        ConfigValuesWithEncryption.EncryptedPassword = UserPasswordClient.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ConfigValuesWithEncryption.UserName = ""
                            ConfigValuesWithEncryption.EncryptedPassword = ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted)
                        End If
                    End If
                    ConfigValuesWithEncryption.ConvertPropertiesVersion = 2
                    ConfigValuesWithEncryption.FromConfigApp = True
                    ConfigValuesWithEncryption.ConfigType = "Live Data Cloud Servers"
                Else
                    Config_Values = New Config_Values
                    Config_Values.Version = 1
                    Config_Values.UserName = UserPasswordClient.User
                    Config_Values.EncryptedPassword = UserPasswordClient.PasswordEncrypted
                    Config_Values.ConvertPropertiesVersion = 2
                    Config_Values.FromConfigApp = True
                    Config_Values.ConfigType = "Live Data Cloud Servers"
                End If

                Dim Config_Sub_Values As New Config_Sub_Values
                Config_Sub_Values.Version = 1
                Config_Sub_Values.MethodName = "GetListViewNames"
                Dim ms2 As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(ms2, Config_Sub_Values)
                Dim p_Bytes00 As Byte() = ms2.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValuesWithEncryption.SetPackedValueFromRequest(p_Bytes00)
                Else
                    Config_Values.PackedValueFromRequest = p_Bytes00
                End If

                Dim ms As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(ms, ConfigValuesWithEncryption)
                Else
                    Serializer.Serialize(Of Config_Values)(ms, Config_Values)
                End If
                Dim p_Bytes0 As Byte() = ms.ToArray

                Dim ms1 As New MemoryStream
                Dim theFenrevelPacket As New FENREVELPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    theFenrevelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    theFenrevelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    theFenrevelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    theFenrevelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    p_Bytes0 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted),
                                          m_OPCWCF.BaseInstanceID, p_Bytes0)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    theFenrevelPacket.CommandNumber = FENREVELCommands.ConfigValues
                End If
                theFenrevelPacket.DataAsBytes = p_Bytes0

                Serializer.Serialize(Of FENREVELPacket)(ms1, theFenrevelPacket)
                Dim p_Bytes As Byte() = ms1.ToArray

                Dim p_Bytes1 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(p_Bytes, UserPasswordNetwork.User,
                                        UserPasswordNetwork.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim BadParse As Boolean = False
                ' The unwrap key pair must match the send side: the hash twice for a remote host,
                ' or the hash plus BaseInstanceID for the local instance.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim Password As String = ""

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Password = ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted)
                    Else
                        Password = m_OPCWCF.BaseInstanceID
                    End If
                    Try
                        p_Bytes1 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserPasswordClient.User, UserPasswordClient.PasswordEncrypted),
                                                Password, p_Bytes1)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Live Data Cloud Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        BadParse = True
                    End Try
                End If
                If BadParse = False Then
                    Dim ms3 As New IO.MemoryStream(p_Bytes1)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim Config_Values_Result_with_Encryption As Config_Values_Result_with_Encryption =
                                Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms3)
                        If Config_Values_Result_with_Encryption.Success Then
                            Dim Names() As String = Serializer.Deserialize(Of String())(
                                                New IO.MemoryStream(Config_Values_Result_with_Encryption.GetPackedValueFromResponse))

                            ReDim m_GroupNames(0 To Names.Length - 1)
                            For p As Integer = 0 To Names.Length - 1
                                m_GroupNames(p) = Names(p)
                            Next

                            Success = True
                        Else
                            MessageBox.Show("Error: " & Config_Values_Result_with_Encryption.ErrorString, "Get Live Data Cloud Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        End If
                    Else
                        Dim Config_Values_Result As Config_Values_Result =
                                Serializer.Deserialize(Of Config_Values_Result)(ms3)
                        If Config_Values_Result.Success Then
                            Dim Names() As String = Serializer.Deserialize(Of String())(
                                                New IO.MemoryStream(Config_Values_Result.PackedValueFromResponse))

                            ReDim m_GroupNames(0 To Names.Length - 1)
                            For p As Integer = 0 To Names.Length - 1
                                m_GroupNames(p) = Names(p)
                            Next

                            Success = True
                        Else
                            MessageBox.Show("Error: " & Config_Values_Result.ErrorString, "Get Live Data Cloud Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                ' In this legacy request, only the config type string differs from the data route
                ' version. The slot layout of the outer and inner arrays is identical.
                Dim params As Object() = New Object(0 To 2) {}
                If m_RemoteSCADAHostNameSelected <> "" Then
                    params = New Object(0 To 5) {}
                    params(0) = 2
                    params(1) = 1
                    params(2) = m_RemoteSCADAHostNameSelected
                    params(3) = ""
                    params(4) = "SecureConfigValues"
                    Dim p_Params1(0 To 4) As Object
                    p_Params1(0) = 1
                    p_Params1(1) = UserPasswordClient.User
                    p_Params1(2) = UserPasswordClient.PasswordEncrypted
                    p_Params1(3) = "Live Data Cloud Servers"
                    p_Params1(4) = ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})
                    params(5) = p_Params1
                Else
                    params = New Object(0 To 2) {}
                    params(0) = 1
                    params(1) = "SecureConfigValues"
                    Dim p_Params1(0 To 4) As Object
                    p_Params1(0) = 1
                    p_Params1(1) = UserPasswordClient.User
                    p_Params1(2) = UserPasswordClient.PasswordEncrypted
                    p_Params1(3) = "Live Data Cloud Servers"
                    p_Params1(4) = ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})
                    params(2) = p_Params1
                End If

                ResultsTransfer = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(params)))

                If ResultsTransfer(0).ToString = "Success" Then
                    m_GroupNames = ResultsTransfer(1)

                    Success = True
                Else
                    MessageBox.Show("Error: " & ResultsTransfer(1).ToString, "Get Live Data Cloud Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                End If
            End If
            If Success = True Then
                SetItemsToList((From o In m_GroupNames Select s = o.ToString).ToArray)
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Get Live Data Cloud Names", MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the list, checks the service connection, then leaves all fetching to GetProperties. A
    ''' mode string is passed only when the caller asks for client IPs and ports alone.
    ''' </summary>
    Public Sub SecureGetUDPBroadcast(ByVal GetOnlyClientIPsAndPorts As Boolean)
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.Owner = parentMainWindow
            FormServiceConnectError.WindowStartupLocation = WindowStartupLocation.CenterOwner
            FormServiceConnectError.ShowDialog()
            Return
        End If
        ' True passes "GetOnlyClientIPsAndPorts" and false passes an empty string. Any other
        ' filtering depends on how GetProperties reads that string.
        If GetOnlyClientIPsAndPorts = True Then
            GetProperties("GetOnlyClientIPsAndPorts")
        Else
            GetProperties("")
        End If

    End Sub
    ''' <summary>
    ''' Uses the same connection check and hand-off as the UDP broadcast entry point. The
    ''' GetOnlyPorts flag selects between the same two mode strings.
    ''' </summary>
    Public Sub SecureGetUDPReceive(ByVal GetOnlyPorts As Boolean)
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim FormServiceConnectError As New FormServiceConnectError
            FormServiceConnectError.Owner = parentMainWindow
            FormServiceConnectError.WindowStartupLocation = WindowStartupLocation.CenterOwner
            FormServiceConnectError.ShowDialog()
            Return
        End If
        ' Even for the ports-only mode, the string passed is "GetOnlyClientIPsAndPorts", the same
        ' value the broadcast entry point sends.
        If GetOnlyPorts = True Then
            GetProperties("GetOnlyClientIPsAndPorts")
        Else
            GetProperties("")
        End If
    End Sub
End Class
