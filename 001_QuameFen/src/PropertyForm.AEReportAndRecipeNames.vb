' Fetches one category of names (alarm and event servers, reports or recipes) from the service for
' the selected network node or remote SCADA host, and shows them in the list view. The three
' methods run the same sequence and differ only in the ConfigType string and the message box
' captions. Each one clears LV, makes sure GetWelreZoService succeeds before m_OPCWCF is used, and
' picks a wire format from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf.
' It then sends the request, decodes the reply into the shared m_GroupNames array and passes the
' names to SetItemsToList. Failures are reported in message boxes rather than thrown, and in every
' failure case the list is left empty.
Imports System.IO
Imports System.ServiceModel
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Ink
Imports System.Windows
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class PropertyForm

    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Requests the "Alarm And Event OPC Servers" names. Only LV is cleared here; m_ListOfGroups
    ''' keeps its contents, whereas the report and recipe methods clear it too.
    ''' </summary>
    Public Sub SecureGetAlarmAndEventNames()
        ' LV is cleared before anything else, so an aborted or failed fetch leaves an empty list
        ' instead of names from an earlier node or category.
        LV.Items.Clear()
        ' m_OPCWCF is used only after this call returns True. On False the user gets a modal error
        ' and no request is built or sent.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            'We didn't start the communication service
            'Send back error message and quit
            Dim f As Window = New FormServiceConnectError()
            ' Owner is set before ShowDialog so that CenterOwner can centre the dialog on the main
            ' window. ShowDialog blocks until the dialog is closed.
            f.Owner = parentMainWindow
            f.WindowStartupLocation = WindowStartupLocation.CenterOwner
            f.ShowDialog()
            Exit Sub
        End If
        Try
            ' There are two credential sets. UserAndPassword depends on both the node and the
            ' remote host and travels inside the config payload or the AB string.
            ' NetworkUserAndPassword is passed only to the SecureFENREVELProtobuf transport call,
            ' and the object-array path never uses it.
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim bSuccess As Boolean = False
            ' Protobuf is used only when the version is at least 300 and UseProtobuf is True;
            ' every other case takes the object-array branch below. Because And is used,
            ' UseProtobuf is read even when the version is below 300. For example, version 299
            ' with UseProtobuf True still goes to the object-array path.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                'We are going to use protobuf to talk over the wire
                Dim ConfigValues As Config_Values_with_Encryption = Nothing
                Dim BackConfigValues As Config_Values = Nothing
                ' Exactly one of ConfigValues and BackConfigValues is created. Version 303 and up
                ' builds the encrypted type and 300 to 302 builds plain Config_Values. Every later
                ' test against 303 must use the same threshold, or a Nothing object would be
                ' serialized or dereferenced.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValues = New Config_Values_with_Encryption
                    ConfigValues.Version = 1 'Oct 9, we need to try to use the same values in the product now
                    ' For version 311 and up with no remote host, UserName and EncryptedPassword
                    ' are left unset. In that case the credentials reach the service only through
                    ' the ConfigPack wrapping applied when the command number is chosen.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigValues.UserName = UserAndPassword.User
                        ConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            'We are using LDC so we can still used just the password
                            'It really should be combined with the UserName but since will have "old" staff on the RemoteSCADA computer we will
                            'keep it that way
                            ConfigValues.UserName = ""
                            ' The AB string is computed from both the user name and the encrypted
                            ' password, so the user still counts even though UserName is sent
                            ' empty.
                            ConfigValues.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If
                    ConfigValues.ConvertPropertiesVersion = 2
                    ConfigValues.FromConfigApp = True
                    ' ConfigType is what selects the category. The sub-request method name is
                    ' identical in all three methods, so this string is the only difference in the
                    ' request payload.
                    ConfigValues.ConfigType = "Alarm And Event OPC Servers"
                Else
                    BackConfigValues = New Config_Values
                    BackConfigValues.Version = 1
                    BackConfigValues.UserName = UserAndPassword.User
                    BackConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    BackConfigValues.ConvertPropertiesVersion = 2
                    BackConfigValues.FromConfigApp = True
                    BackConfigValues.ConfigType = "Alarm And Event OPC Servers"
                End If
                ' The inner method call is serialized separately and embedded as raw bytes. The
                ' receiver therefore decodes two layers: the outer config values, then this
                ' sub-value.
                Dim SubValue As New Config_Sub_Values
                SubValue.Version = 1
                SubValue.MethodName = "GetListViewNames" 'This is over in Plugins name
                Dim SubValueStream As New MemoryStream
                ProtoBuf.Serializer.Serialize(SubValueStream, SubValue)
                Dim SubValueStreamBytes As Byte() = SubValueStream.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ' The encrypted type takes the bytes through SetPackedValueFromRequest, while
                    ' the older type exposes a plain property.
                    ConfigValues.SetPackedValueFromRequest(SubValueStreamBytes)
                Else
                    BackConfigValues.PackedValueFromRequest = SubValueStreamBytes
                End If
                Dim MemStream As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ' The object serialized is the one built under the same 303 test above.
                    ProtoBuf.Serializer.Serialize(MemStream, ConfigValues)
                Else
                    ProtoBuf.Serializer.Serialize(MemStream, BackConfigValues)
                End If
                Dim StreamBytes As Byte() = MemStream.ToArray
                Dim FENREVELPacketStream As New MemoryStream
                Dim FENREVELPacketValue As New FENREVELPacket
                ' A non-empty remote host name gives a V2 packet with LDCMode Remote_Request and
                ' LDCHost set to that name. A local request gives V1 and leaves the LDC fields at
                ' their defaults.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacketValue.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacketValue.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Command choice, for example: version 311 local gives
                ' ConfigValuesWithLocalInstance and the payload is replaced by ConfigPack output
                ' keyed by the AB string and BaseInstanceID. Version 311 remote and 303 to 310
                ' either way give ConfigValuesWithEncrpt. Versions 300 to 302 give ConfigValues.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    'NOTE: This is now a local saved file so we use the AB and CurrentUserFolderKey
                    StreamBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID, StreamBytes)
                Else
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                    Else
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValues
                    End If
                End If
                ' DataAsBytes holds either the plain serialized config or its ConfigPack form.
                ' Serializing the packet adds a third protobuf layer: sub-values inside config
                ' values inside the packet.
                FENREVELPacketValue.DataAsBytes = StreamBytes
                ProtoBuf.Serializer.Serialize(FENREVELPacketStream, FENREVELPacketValue)
                ' These packet bytes go to SecureFENREVELProtobuf together with the network
                ' credentials and a flag that is True exactly when a remote host is selected. The
                ' return value is the raw response.
                Dim FENREVELPacketStreamBytes As Byte() = FENREVELPacketStream.ToArray
                'The last 2 values are the Network Username and Password
                Dim ResultBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(FENREVELPacketStreamBytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                ' The flag is set only when unpacking throws, and it stops the response from being
                ' deserialized.
                Dim ConfigUnPackError As Boolean = False
                ' From 311 on every response is unpacked, remote ones included, even though only
                ' local requests were packed. The first key is always the AB string. The second
                ' key is the AB string again for a remote host and BaseInstanceID locally, which
                ' mirrors the local ConfigPack call.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim ConfigKey As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ConfigKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                    Else
                        ConfigKey = m_OPCWCF.BaseInstanceID
                    End If
                    ' An unpack failure is caught here rather than by the outer handler. The user
                    ' sees "Network Error" as an information box, bSuccess stays False, and the
                    ' list stays empty.
                    Try
                        ResultBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), ConfigKey, ResultBytes)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Get Alarm and Event Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        ConfigUnPackError = True
                    End Try
                End If
                If ConfigUnPackError = False Then
                    Dim ResultStream As New MemoryStream(ResultBytes)
                    ' The response type is chosen by the same 303 threshold as the request type,
                    ' so the reply is read with the matching contract.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim ConfigValuesResult As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ResultStream)
                        ' When Success is False, the service's ErrorString is shown and
                        ' m_GroupNames is not touched.
                        If ConfigValuesResult.Success = True Then
                            ' The packed response is itself a protobuf-serialized string array,
                            ' which needs this second deserialization step.
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.GetPackedValueFromResponse))
                            ' m_GroupNames is replaced outright and its old contents are dropped.
                            ' Three names give ReDim(2), which is indices 0 to 2. Zero names give
                            ' ReDim(-1), a zero-length array, so nothing is listed.
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Alarm and Event Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        'Less than version 303
                        Dim ConfigValuesResult As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ResultStream)
                        If ConfigValuesResult.Success = True Then
                            ' This is the same decoding for versions 300 to 302, where the packed
                            ' bytes are a plain property instead of a method.
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.PackedValueFromResponse))
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Alarm and Event Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                ' Legacy path: the request is a nested object array turned into bytes by
                ' ClassByteConvert instead of protobuf contracts.
                Dim ResultArray As Object()
                Dim BaseObjectValue As Object() = New Object(2) {}
                ' The remote layout has six elements: 2, 1, the host name, an empty string, the
                ' plugin message name and the payload. The local layout has three: 1, the message
                ' name and the payload. The payload carries version 1, the user, the encrypted
                ' password, the category and an inner byte-encoded method call.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim BaseObjectValue(5)
                    BaseObjectValue(0) = 2
                    BaseObjectValue(1) = 1
                    BaseObjectValue(2) = m_RemoteSCADAHostNameSelected
                    BaseObjectValue(3) = ""
                    BaseObjectValue(4) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(5) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Alarm And Event OPC Servers", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                Else
                    ReDim BaseObjectValue(2)
                    BaseObjectValue(0) = 1
                    BaseObjectValue(1) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(2) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Alarm And Event OPC Servers", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                End If
                ' The request goes out and the reply comes back through ClassByteConvert in one
                ' expression. Only the payload's user credentials are sent; the network
                ' credentials are not passed here.
                ResultArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(BaseObjectValue)))
                ' Element 0 of the reply is a status text. When it is "Success", element 1 holds
                ' the names and is assigned as is; otherwise element 1 holds the error text that
                ' is shown.
                If ResultArray(0).ToString = "Success" Then
                    m_GroupNames = ResultArray(1)
                    bSuccess = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ResultArray(1).ToString, "Get Alarm and Event Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
            ' Every branch reaches this display step, but the list is filled only when some branch
            ' set bSuccess.
            If bSuccess = True Then
                ' Each element is converted with ToString, so names from either path, String or
                ' Object, reach SetItemsToList as plain text.
                SetItemsToList(Array.ConvertAll(m_GroupNames, Function(o As Object) o.ToString()))
            End If
        Catch ex As Exception
            ' Any exception not caught earlier ends here and its message is shown. This covers
            ' credential lookup, serialization, the service call and decoding, and the list stays
            ' cleared.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ex.Message, "Get Alarm and Event Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the "Reports" names, following the same steps and version rules as
    ''' SecureGetAlarmAndEventNames.
    ''' </summary>
    Public Sub SecureGetReportNames()
        LV.Items.Clear()
        ' m_ListOfGroups is emptied along with LV, so no state from a previous category remains
        ' when the fetch fails.
        m_ListOfGroups.Clear()
        ' No request is attempted unless the communication service is available for the selected
        ' node.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            'We didn't start the communication service
            'Send back error message and quit
            Dim f As Window = New FormServiceConnectError()
            f.Owner = parentMainWindow
            f.WindowStartupLocation = WindowStartupLocation.CenterOwner
            f.ShowDialog()
            Exit Sub
        End If
        Try
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim bSuccess As Boolean = False
            ' The same gate applies: version 300 or more together with UseProtobuf selects
            ' protobuf, and anything else uses the object-array message.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                'We are going to use protobuf to talk over the wire
                Dim ConfigValues As Config_Values_with_Encryption = Nothing
                Dim BackConfigValues As Config_Values = Nothing
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValues = New Config_Values_with_Encryption
                    ConfigValues.Version = 1 'Oct 9, we need to try to use the same values in the product now
                    ' Below 311 the plain user and encrypted password are sent. At 311 and up they
                    ' are either folded into the AB string for a remote host or left unset
                    ' locally.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigValues.UserName = UserAndPassword.User
                        ConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            'We are using LDC so we can still used just the password
                            'It really should be combined with the UserName but since will have "old" staff on the RemoteSCADA computer we will
                            'keep it that way
                            ConfigValues.UserName = ""
                            ConfigValues.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If
                    ConfigValues.ConvertPropertiesVersion = 2
                    ConfigValues.FromConfigApp = True
                    ' "Reports" is the only request value that differs from the alarm-and-event
                    ' method.
                    ConfigValues.ConfigType = "Reports"
                Else
                    BackConfigValues = New Config_Values
                    BackConfigValues.Version = 1
                    BackConfigValues.UserName = UserAndPassword.User
                    BackConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    BackConfigValues.ConvertPropertiesVersion = 2
                    BackConfigValues.FromConfigApp = True
                    BackConfigValues.ConfigType = "Reports"
                End If
                Dim SubValue As New Config_Sub_Values
                SubValue.Version = 1
                SubValue.MethodName = "GetListViewNames" 'This is over in Plugins name
                Dim SubValueStream As New MemoryStream
                ProtoBuf.Serializer.Serialize(SubValueStream, SubValue)
                Dim SubValueStreamBytes As Byte() = SubValueStream.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValues.SetPackedValueFromRequest(SubValueStreamBytes)
                Else
                    BackConfigValues.PackedValueFromRequest = SubValueStreamBytes
                End If
                Dim MemStream As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ProtoBuf.Serializer.Serialize(MemStream, ConfigValues)
                Else
                    ProtoBuf.Serializer.Serialize(MemStream, BackConfigValues)
                End If
                Dim StreamBytes As Byte() = MemStream.ToArray
                Dim FENREVELPacketStream As New MemoryStream
                Dim FENREVELPacketValue As New FENREVELPacket
                ' The packet version and LDC routing fields depend only on whether a remote host
                ' name is selected, not on the version number.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacketValue.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacketValue.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Only local requests at 311 and up are packed, and the packing must match the
                ' keys used to unpack the reply further down.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    'NOTE: This is now a local saved file so we use the AB and CurrentUserFolderKey
                    StreamBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID, StreamBytes)
                Else
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                    Else
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValues
                    End If
                End If
                FENREVELPacketValue.DataAsBytes = StreamBytes
                ProtoBuf.Serializer.Serialize(FENREVELPacketStream, FENREVELPacketValue)
                Dim FENREVELPacketStreamBytes As Byte() = FENREVELPacketStream.ToArray
                'The last 2 values are the Network Username and Password
                Dim ResultBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(FENREVELPacketStreamBytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim ConfigUnPackError As Boolean = False
                ' Unpack keys: the AB string, then either the AB string again (remote) or
                ' BaseInstanceID (local).
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim ConfigKey As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ConfigKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                    Else
                        ConfigKey = m_OPCWCF.BaseInstanceID
                    End If
                    Try
                        ResultBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), ConfigKey, ResultBytes)
                    Catch ex As Exception
                        ' The "Network Error" caption is tied to this unpack step, and it sets the
                        ' flag that skips decoding.
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Get Report Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        ConfigUnPackError = True
                    End Try
                End If
                If ConfigUnPackError = False Then
                    Dim ResultStream As New MemoryStream(ResultBytes)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim ConfigValuesResult As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ResultStream)
                        ' A failed result shows the service's ErrorString and leaves m_GroupNames
                        ' as it was.
                        If ConfigValuesResult.Success = True Then
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.GetPackedValueFromResponse))
                            ' The shared m_GroupNames array is resized to exactly the number of
                            ' report names returned.
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Report Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        'Less than version 303
                        Dim ConfigValuesResult As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ResultStream)
                        If ConfigValuesResult.Success = True Then
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.PackedValueFromResponse))
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Report Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                Dim ResultArray As Object()
                Dim BaseObjectValue As Object() = New Object(2) {}
                ' Same six-element remote and three-element local layouts as before, with
                ' "Reports" as the category element.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim BaseObjectValue(5)
                    BaseObjectValue(0) = 2
                    BaseObjectValue(1) = 1
                    BaseObjectValue(2) = m_RemoteSCADAHostNameSelected
                    BaseObjectValue(3) = ""
                    BaseObjectValue(4) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(5) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Reports", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                Else
                    ReDim BaseObjectValue(2)
                    BaseObjectValue(0) = 1
                    BaseObjectValue(1) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(2) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Reports", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                End If
                ResultArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(BaseObjectValue)))
                ' A status other than "Success" is reported with the text from element 1.
                If ResultArray(0).ToString = "Success" Then
                    m_GroupNames = ResultArray(1)
                    bSuccess = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ResultArray(1).ToString, "Get Report Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
            ' The report names appear only after one of the branches has confirmed success.
            If bSuccess = True Then
                SetItemsToList(Array.ConvertAll(m_GroupNames, Function(o As Object) o.ToString()))
            End If
        Catch ex As Exception
            ' Unexpected exceptions are shown with the "Get Report Names" caption and the list
            ' stays empty.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ex.Message, "Get Report Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Requests the "Recipes" names through the same sequence as the other two methods, with
    ''' recipe-specific captions.
    ''' </summary>
    Public Sub SecureGetRecipeNames()
        LV.Items.Clear()
        ' As in the report method, m_ListOfGroups is cleared together with the list view.
        m_ListOfGroups.Clear()
        ' The communication service must start before m_OPCWCF is used; otherwise the error dialog
        ' is shown and the method returns.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            'We didn't start the communication service
            'Send back error message and quit
            Dim f As Window = New FormServiceConnectError()
            f.Owner = parentMainWindow
            f.WindowStartupLocation = WindowStartupLocation.CenterOwner
            f.ShowDialog()
            Exit Sub
        End If
        Try
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim bSuccess As Boolean = False
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                'We are going to use protobuf to talk over the wire
                Dim ConfigValues As Config_Values_with_Encryption = Nothing
                Dim BackConfigValues As Config_Values = Nothing
                ' The 303 threshold decides which config type exists, and every later 303 test
                ' relies on that choice.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValues = New Config_Values_with_Encryption
                    ConfigValues.Version = 1 'Oct 9, we need to try to use the same values in the product now
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigValues.UserName = UserAndPassword.User
                        ConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        ' For 311 and up, a remote host gets an empty UserName with the AB string
                        ' as its password field. Locally, both fields stay unset.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            'We are using LDC so we can still used just the password
                            'It really should be combined with the UserName but since will have "old" staff on the RemoteSCADA computer we will
                            'keep it that way
                            ConfigValues.UserName = ""
                            ConfigValues.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If
                    ConfigValues.ConvertPropertiesVersion = 2
                    ConfigValues.FromConfigApp = True
                    ' "Recipes" is the category value that the service uses to choose which names
                    ' to return.
                    ConfigValues.ConfigType = "Recipes"
                Else
                    BackConfigValues = New Config_Values
                    BackConfigValues.Version = 1
                    BackConfigValues.UserName = UserAndPassword.User
                    BackConfigValues.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    BackConfigValues.ConvertPropertiesVersion = 2
                    BackConfigValues.FromConfigApp = True
                    BackConfigValues.ConfigType = "Recipes"
                End If
                Dim SubValue As New Config_Sub_Values
                SubValue.Version = 1
                SubValue.MethodName = "GetListViewNames" 'This is over in Plugins name
                Dim SubValueStream As New MemoryStream
                ProtoBuf.Serializer.Serialize(SubValueStream, SubValue)
                Dim SubValueStreamBytes As Byte() = SubValueStream.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigValues.SetPackedValueFromRequest(SubValueStreamBytes)
                Else
                    BackConfigValues.PackedValueFromRequest = SubValueStreamBytes
                End If
                Dim MemStream As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ProtoBuf.Serializer.Serialize(MemStream, ConfigValues)
                Else
                    ProtoBuf.Serializer.Serialize(MemStream, BackConfigValues)
                End If
                Dim StreamBytes As Byte() = MemStream.ToArray
                Dim FENREVELPacketStream As New MemoryStream
                Dim FENREVELPacketValue As New FENREVELPacket
                ' Remote requests carry the host name in LDCHost so that the service can route
                ' them to that host.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacketValue.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacketValue.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacketValue.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Example: version 320 with no remote host gives ConfigValuesWithLocalInstance and
                ' a ConfigPack-wrapped payload; version 305 gives ConfigValuesWithEncrpt.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    'NOTE: This is now a local saved file so we use the AB and CurrentUserFolderKey
                    StreamBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID, StreamBytes)
                Else
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                    Else
                        FENREVELPacketValue.CommandNumber = FENREVELCommands.ConfigValues
                    End If
                End If
                FENREVELPacketValue.DataAsBytes = StreamBytes
                ProtoBuf.Serializer.Serialize(FENREVELPacketStream, FENREVELPacketValue)
                Dim FENREVELPacketStreamBytes As Byte() = FENREVELPacketStream.ToArray
                'The last 2 values are the Network Username and Password
                Dim ResultBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(FENREVELPacketStreamBytes, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim ConfigUnPackError As Boolean = False
                ' Every reply at 311 and up is unpacked before decoding, for both local and remote
                ' requests.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim ConfigKey As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ConfigKey = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                    Else
                        ConfigKey = m_OPCWCF.BaseInstanceID
                    End If
                    Try
                        ' The reply is unpacked with the AB string and ConfigKey. A throw here is
                        ' caught, not propagated, so the user sees only the network message.
                        ResultBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), ConfigKey, ResultBytes)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Get Recipe Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        ConfigUnPackError = True
                    End Try
                End If
                If ConfigUnPackError = False Then
                    Dim ResultStream As New MemoryStream(ResultBytes)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim ConfigValuesResult As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ResultStream)
                        If ConfigValuesResult.Success = True Then
                            ' A successful reply holds a second, serialized string array that must
                            ' be decoded before the names can be copied.
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.GetPackedValueFromResponse))
                            ' Example: five recipe names give ReDim(4), and the loop copies
                            ' indices 0 to 4 in order.
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Recipe Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        'Less than version 303
                        Dim ConfigValuesResult As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ResultStream)
                        If ConfigValuesResult.Success = True Then
                            ' For versions 300 to 302 the names are read from the older result
                            ' type's property instead.
                            Dim SendValueArray As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ConfigValuesResult.PackedValueFromResponse))
                            ReDim m_GroupNames(SendValueArray.Length - 1) 'First becomes index
                            For i As Integer = 0 To SendValueArray.Length - 1
                                m_GroupNames(i) = SendValueArray(i)
                            Next
                            bSuccess = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ConfigValuesResult.ErrorString, "Get Recipe Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                Dim ResultArray As Object()
                Dim BaseObjectValue As Object() = New Object(2) {}
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim BaseObjectValue(5)
                    ' The leading 2 and 1 mark the remote layout; the local layout starts with 1
                    ' and has no host element.
                    BaseObjectValue(0) = 2
                    BaseObjectValue(1) = 1
                    BaseObjectValue(2) = m_RemoteSCADAHostNameSelected
                    BaseObjectValue(3) = ""
                    BaseObjectValue(4) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(5) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Recipes", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                Else
                    ReDim BaseObjectValue(2)
                    BaseObjectValue(0) = 1
                    BaseObjectValue(1) = "SecureConfigValues" 'Send the message to the plugin
                    BaseObjectValue(2) = New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "Recipes", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})} 'where the 1 is first the version number
                End If
                ' One service call carries the whole legacy request, and the byte reply is
                ' converted straight back into an object array.
                ResultArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(BaseObjectValue)))
                If ResultArray(0).ToString = "Success" Then
                    ' On success the names are taken from the reply's second element without
                    ' copying each item.
                    m_GroupNames = ResultArray(1)
                    bSuccess = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ResultArray(1).ToString, "Get Recipe Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If
            If bSuccess = True Then
                ' Names are converted to strings and handed to SetItemsToList, the same display
                ' call the other two methods use.
                SetItemsToList(Array.ConvertAll(m_GroupNames, Function(o As Object) o.ToString()))
            End If
        Catch ex As Exception
            ' A failure anywhere else in the fetch is reported with the "Get Recipe Names"
            ' caption, and no names are shown.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ex.Message, "Get Recipe Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
