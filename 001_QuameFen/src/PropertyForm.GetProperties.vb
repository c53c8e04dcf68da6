' Fetches the current property values for one item from the engine service and writes them into
' the form's property controls. GetProperties first maps ConfigurationType to the area name the
' server expects. It then takes one of two routes. One is a nested protobuf request whose
' envelope, credentials and command depend on the server version. The other is an object-array
' SecureWelreZo call. Both routes end in a loop that copies each returned value into the matching
' entry of m_controls. For Tags, the reply's UDI change count is compared with m_LastUDI_Update,
' and the property grid is rebuilt when the count has moved. GetProperties also stores the driver
' names and types in the two fields below for other code in the class.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports FENREVEL_DriverLibrary
Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits Control


    ''' <summary>
    ''' Filled by GetProperties. On the protobuf route this happens only for Tags replies. On the
    ''' object-array route it happens whenever the reply has more than two elements.
    ''' </summary>
    Private m_DriverInterfaceNames As String()
    Private m_DriverInterfaceTypes As String()

    ''' <summary>
    ''' Get the properites at the selected Node
    ''' </summary>
    Private Function GetProperties(Item As String) As List(Of ClassProperty)
        ' Returns Nothing on every failure, usually after showing a message box, so callers must
        ' test for Nothing before using the result.
        Dim Params() As Object
        Dim ReturnClass_SecurityValuesResult() As Object
        Dim AllProps() As FENREVEL_Property
        Dim Get_All_Data_For_A_TagReturn As Get_All_Data_For_A_Tag_Result
        Dim ConfigName As String
        Dim v3Request As Config_Values
        Dim v3encpass As Config_Values_with_Encryption
        Dim AddedPropertyList As New List(Of ClassProperty)
        ' Records which route ran. The code after the Try reads the protobuf objects or the object
        ' array according to this flag, so it must match the branch actually taken.
        Dim DoProtobuf As Boolean = False
        Dim ClientIPsAndPorts As Boolean = False
        ' Passing this sentinel requests the properties of the empty item name. It also limits the
        ' update loops to the ClientIPsAndPorts and PortNumbers controls, and every other returned
        ' property is skipped.
        If Item = "GetOnlyClientIPsAndPorts" Then
            ClientIPsAndPorts = True
            Item = ""
        End If
        ' When GetWelreZoService returns False, the method returns Nothing without showing any
        ' message of its own.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim Network_Endpoint As String = m_SelectedNetworkNode
            If m_RemoteSCADAHostNameSelected <> "" Then
                Network_Endpoint &= "." + m_RemoteSCADAHostNameSelected
            End If
            Return Nothing
        End If
        ' Both License and ContainerHostLicense send "License". A ConfigurationType not listed
        ' here leaves ConfigName as Nothing, and that value is sent to the server as is.
        Select Case ConfigurationType
            Case ConfigType.Tags
                ConfigName = "Tags"

            Case ConfigType.Drivers
                ConfigName = "Drivers"
            Case ConfigType.DataLogging
                ConfigName = "Data Logging"
            Case ConfigType.AlarmLogging
                ConfigName = "Alarm Logging"
            Case ConfigType.AlarmAndEvents
                ConfigName = "Alarm And Event OPC Servers"
            Case ConfigType.AlarmNotification
                ConfigName = "Alarm Notification"
            Case ConfigType.License
                ConfigName = "License"
            Case ConfigType.ContainerHostLicense
                ConfigName = "License"
            Case ConfigType.LiveDataCloud
                ConfigName = "Live Data Cloud Servers"
            Case ConfigType.Options
                ConfigName = "Options"
            Case ConfigType.Recipe
                ConfigName = "Recipes"
            Case ConfigType.DataRoute
                ConfigName = "Data Route"
            Case ConfigType.Reports
                ConfigName = "Reports"
            Case ConfigType.Security
                ConfigName = "Security"
            Case ConfigType.SystemErrors
                ConfigName = "System Errors"
            Case ConfigType.SystemStatus
                ConfigName = "System Status"
            Case ConfigType.UDPBraodcast
                ConfigName = "UDP Broadcast"
            Case ConfigType.UDPReceive
                ConfigName = "UDP Receive"
            Case ConfigType.Users
                ConfigName = "Users"
        End Select
        Try
            ' Two credential sets are used. UserAndPassword, looked up by node and remote host,
            ' authenticates the config request and keys ConfigPack and ConfigUnPack.
            ' UserAndPasswordForNetworkNode only secures the channel call in
            ' SecureFENREVELProtobuf.
            Dim UserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim UserAndPasswordForNetworkNode As ClassUserAndPassword
            UserAndPasswordForNetworkNode = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' The protobuf path needs both a server version of at least 300 and a channel that
            ' reports protobuf support. Otherwise the object-array SecureWelreZo call further
            ' down is used.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                DoProtobuf = True
                ' Version thresholds on this route are 300, 303 and 311. From 300 to 302 a plain
                ' Config_Values is used. From 303 the request is Config_Values_with_Encryption.
                ' From 311 the credentials and the outer wrapping change. For example, version 305
                ' uses the encrypted envelope with the engine user and password, the
                ' ConfigValuesWithEncrpt command, and no ConfigUnPack.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then ' allows sending config between different oem.exe version
                    'use encrypted password version
                    v3encpass = New Config_Values_with_Encryption
                    v3encpass.Version = 1
                    ' At 311 or above with no remote host, UserName and EncryptedPassword are left
                    ' unset here, because the credential goes in through ConfigPack further down.
                    ' With a remote host, UserName is empty and the password field carries the
                    ' ComputeABAsString value.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        'v311 change to always use the Engine Active username and password
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            'this is getting the RemoteSCADA Host properties. The username and password are the Engine username and password
                            v3encpass.UserName = ""
                            v3encpass.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    Else
                        v3encpass.UserName = UserAndPassword.User 'the OEM_Engine.exe username and password
                        v3encpass.EncryptedPassword = UserAndPassword.PasswordEncrypted

                    End If
                    v3encpass.ConvertPropertiesVersion = 2
                    v3encpass.FromConfigApp = True
                    v3encpass.ConfigType = ConfigName
                Else
                    v3Request = New Config_Values
                    v3Request.Version = 1
                    v3Request.UserName = UserAndPassword.User 'the OEM_Engine.exe username and password
                    v3Request.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    v3Request.ConvertPropertiesVersion = 2
                    v3Request.FromConfigApp = True
                    v3Request.ConfigType = ConfigName
                End If
                ' The request is built as nested protobuf layers. Item is serialized as a string
                ' into Config_Sub_Values. That object is serialized into the outer request, and
                ' the outer request is serialized into the packet's DataAsBytes. The reply is
                ' unwound in the reverse order.
                Dim v3SubRequest As New Config_Sub_Values
                v3SubRequest.Version = 1
                v3SubRequest.MethodName = "GetProperties"
                Dim v3ms As New MemoryStream()
                Serializer.Serialize(Of String)(v3ms, Item)
                Dim ItemToGetPropertiesFor As Byte() = v3ms.ToArray
                v3SubRequest.PackedValueFromRequest = ItemToGetPropertiesFor

                Dim v3subDataBytes As Byte()
                v3ms = New MemoryStream()
                Serializer.Serialize(Of Config_Sub_Values)(v3ms, v3SubRequest)
                v3subDataBytes = v3ms.ToArray
                ' This test and the one before serializing must use the same 303 threshold as the
                ' branch above. Only the object chosen there was created, and the other is still
                ' Nothing.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    v3encpass.SetPackedValueFromRequest(v3subDataBytes)
                Else
                    v3Request.PackedValueFromRequest = v3subDataBytes
                End If
                Dim v3dataBytes As Byte()
                Dim ms As New MemoryStream()
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(ms, v3encpass)
                Else
                    Serializer.Serialize(Of Config_Values)(ms, v3Request)
                End If
                v3dataBytes = ms.ToArray()

                Dim SendThisMs As New MemoryStream
                Dim SendThisPacket As New FENREVELPacket
                ' A non-empty remote host name switches the packet to version 2 with LDCMode 1 and
                ' names the host in LDCHost. The same test sets the last argument of
                ' SecureFENREVELProtobuf.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' Remote-host requests use packet version 2 in Remote_Request mode, with the
                    ' host name carried in LDCHost.
                    SendThisPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    SendThisPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    SendThisPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    SendThisPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Local requests at 311 or above are wrapped by ConfigPack, keyed by the
                ' ComputeABAsString value and BaseInstanceID. A remote request at 311 or above
                ' falls through to the ConfigValuesWithEncrpt branch because its version is also
                ' at least 303.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    'this always need to use OEM_Engine password even if GETPropertiies from a Remote SCADA
                    SendThisPacket.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance 'from OEM_Engine.exe to OEM_Engine.exe  384 = from the config app to the engine/server in v312.  1384 is to allow 302 engine to 302 engine
                    v3dataBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID, v3dataBytes)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    SendThisPacket.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt 'from config app to engine/server
                Else
                    SendThisPacket.CommandNumber = FENREVELCommands.ConfigValues
                End If
                SendThisPacket.DataAsBytes = v3dataBytes
                Serializer.Serialize(Of FENREVELPacket)(SendThisMs, SendThisPacket)
                ' The serialized packet is sent with the network-node credentials, and the last
                ' argument flags a remote-host request. The returned bytes are the reply, which is
                ' still packed when the version is 311 or above.
                Dim v3outgoingEncrypted As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendThisMs.ToArray, UserAndPasswordForNetworkNode.User, UserAndPasswordForNetworkNode.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim GotError As Boolean = False
                ' For 311 or above, the reply is unpacked with the ComputeABAsString value plus a
                ' second key. That key is BaseInstanceID for a local request and the
                ' ComputeABAsString value for a remote one. If unpacking throws, a Network Error
                ' message is shown and Nothing is returned.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim v311key As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        'this don't matter because we are not using the OEM_Engine.exe password so we don't need to decrypt it later.
                        v311key = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                    Else
                        v311key = m_OPCWCF.BaseInstanceID
                    End If
                    Try
                        v3outgoingEncrypted = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), v311key, v3outgoingEncrypted)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Error getting properties from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                        Return Nothing
                    End Try
                End If
                If GotError = False Then
                    ms = New MemoryStream(v3outgoingEncrypted)
                    Dim v3ReturnClass_SecurityValuesResult As Config_Values_Result

                    ' The reply type mirrors the request type, using the same 303 threshold. A
                    ' false Success shows the server's ErrorString and returns Nothing. Otherwise
                    ' ms is replaced by a stream over the inner payload.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim v3ReturnClass_SecurityValuesResult_with_Encryption As Config_Values_Result_with_Encryption
                        v3ReturnClass_SecurityValuesResult_with_Encryption = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms)
                        If v3ReturnClass_SecurityValuesResult_with_Encryption.Success = False Then
                            Xceed.Wpf.Toolkit.MessageBox.Show(v3ReturnClass_SecurityValuesResult_with_Encryption.ErrorString, "Error getting properties from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                            Return Nothing
                        End If
                        ms = New MemoryStream(v3ReturnClass_SecurityValuesResult_with_Encryption.GetPackedValueFromResponse)
                    Else
                        v3ReturnClass_SecurityValuesResult = Serializer.Deserialize(Of Config_Values_Result)(ms)
                        If v3ReturnClass_SecurityValuesResult.Success = False Then
                            Xceed.Wpf.Toolkit.MessageBox.Show(v3ReturnClass_SecurityValuesResult.ErrorString, "Error getting properties from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                            Return Nothing
                        End If
                        ms = New MemoryStream(v3ReturnClass_SecurityValuesResult.PackedValueFromResponse)
                    End If
                    ' Tags replies come wrapped in Get_All_Data_For_A_Tag_Result, which also
                    ' supplies the UDI change count and the driver names and types. Other areas
                    ' return a bare FENREVEL_Property array.
                    If ConfigName = "Tags" Then
                        Get_All_Data_For_A_TagReturn = Serializer.Deserialize(Of Get_All_Data_For_A_Tag_Result)(ms)
                        AllProps = Get_All_Data_For_A_TagReturn.FENREVELProperties
                    Else
                        AllProps = Serializer.Deserialize(Of FENREVEL_Property())(ms)
                    End If
                End If
            Else
                ' Used below version 300, or whenever the channel reports no protobuf support.
                ' ConfigValues holds the version 1, the engine user, the encrypted password,
                ' ConfigName and a byte-packed array of 1, the method name and Item.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    'Note that it always uses the OEM_Engine Password because it always converts from ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted) to BaseInstanceID
                    Dim ConfigValues() As Object = {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, ConfigName, ClassByteConvert.ToByte(New Object() {1, "GetProperties", Item})}
                    ' ReDim Preserve grows the array from five to six elements and keeps the first
                    ' five, so the flag can go in index 5. For example, version 270 sends six
                    ' elements ending in 2, while version 250 sends the original five.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                        ReDim Preserve ConfigValues(5)
                        ConfigValues(5) = 2 ' specifies that Config name is a string instead of the old Int64.
                    End If
                    ' A remote host wraps the request in a routing array that names the host. A
                    ' local request sends only the method name and ConfigValues after a leading 1.
                    Params = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", ConfigValues}
                Else
                    'Note that it always uses the OEM_Engine Password because it always converts from ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted) to BaseInstanceID
                    Dim ConfigValues() As Object = {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, ConfigName, ClassByteConvert.ToByte(New Object() {1, "GetProperties", Item})}
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                        ReDim Preserve ConfigValues(5)
                        ConfigValues(5) = 2 ' specifies that Config name is a string instead of the old Int64.
                    End If
                    Params = {1, "SecureConfigValues", ConfigValues}
                End If
                ' The reply is an object array. Element 0 must read Success, and otherwise element
                ' 1 holds the error text. Nothing here means no usable reply came back.
                ReturnClass_SecurityValuesResult = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Params)))
                If ReturnClass_SecurityValuesResult Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Cannot get properties from the " + OEM_Engine_Service + " at " + m_SelectedNetworkNode + " Port Number " + m_TCPPortNumber.ToString(), "Connect to " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return Nothing
                End If
                If ReturnClass_SecurityValuesResult(0).ToString <> "Success" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show(ReturnClass_SecurityValuesResult(1).ToString, "Error getting properties from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ' Any exception from either route lands here and is reported as a connection failure,
            ' including serialization or cast errors that are not network problems.
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot get properties from the " + OEM_Engine_Service + " at " + m_SelectedNetworkNode + " Port Number " + m_TCPPortNumber.ToString(), "Connect to " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Return Nothing
        End Try
        ' Stays True while controls are being written and is cleared before returning. Early
        ' returns inside the Try exit before this point, so the flag is not changed on failure.
        m_LoadingProperites = True
        ' The UDI change count comes from the protobuf Tags result or from element 4 of the object
        ' array. The first reply, when m_LastUDI_Update is -1, only records the count. Later a
        ' different count rebuilds m_Props and the grid before values are written. For example, if
        ' the last count was 5 and the reply says 6, the grid is rebuilt, and a second reply of 6
        ' changes nothing.
        If ConfigName = "Tags" Then
            Dim UDIChangeCount As Integer
            If DoProtobuf = True Then
                UDIChangeCount = Get_All_Data_For_A_TagReturn.UDITagConfigChangeCount
            Else
                UDIChangeCount = CInt(ReturnClass_SecurityValuesResult(4))
            End If
            If m_LastUDI_Update = -1 Then
                m_LastUDI_Update = UDIChangeCount
            End If
            If UDIChangeCount <> m_LastUDI_Update Then
                m_LastUDI_Update = UDIChangeCount
                If m_Props IsNot Nothing Then m_Props.Clear()
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()
            End If
        End If
        If DoProtobuf = True Then
            If ConfigName = "Tags" Then
                m_DriverInterfaceNames = Get_All_Data_For_A_TagReturn.DriverNames
                m_DriverInterfaceTypes = Get_All_Data_For_A_TagReturn.DriverTypes
            End If
            ' Each returned property is matched to a control by name. The control's ClassProperty
            ' is copied out, given the new value, assigned back and refreshed, so the control sees
            ' the change through its Prop setter. A failure on one property is caught inside the
            ' loop, so the remaining properties are still applied.
            For i As Integer = 0 To AllProps.GetLength(0) - 1
                Try
                    If ClientIPsAndPorts = True Then
                        If AllProps(i).Name = "ClientIPsAndPorts" Or AllProps(i).Name = "PortNumbers" Then
                            Dim tmpProp As ClassProperty = m_controls(AllProps(i).Name).Prop
                            tmpProp.PropValue = AllProps(i).FENREVELValue.GetValue
                            m_controls(AllProps(i).Name).Prop = tmpProp
                            m_controls(AllProps(i).Name).Refresh()
                        End If
                    Else
                        Dim tmpProp As ClassProperty = m_controls(AllProps(i).Name).Prop
                        tmpProp.PropValue = AllProps(i).FENREVELValue.GetValue
                        m_controls(AllProps(i).Name).Prop = tmpProp
                        m_controls(AllProps(i).Name).Refresh()
                    End If
                Catch ex As Exception
                    ' The name is copied into a local on each pass so that the queued lambda
                    ' reports this iteration's property. BeginInvoke queues the message box rather
                    ' than showing it in the middle of the loop.
                    Dim PropName As String = i.ToString
                    If i < AllProps.GetLength(0) Then
                        PropName = AllProps(i).Name
                    End If
                    Dispatcher.BeginInvoke(New Action(Sub() ErrorUpdatingProperty(ex.Message, PropName)))
                End Try
            Next
        Else
            ' In the object-array reply, element 1 is a property table whose entry 0 lists the
            ' names and entry 4 the values, paired by index. When the reply has more than two
            ' elements, element 3 carries the driver names at 0 and the driver types at 1.
            Dim properties() As Object = ReturnClass_SecurityValuesResult(1)
            Dim PropertyNames() As String = properties(0)
            Dim Values As Object() = properties(4)

            If ReturnClass_SecurityValuesResult.Length > 2 Then
                Dim DriverInterfaces() As Object = ReturnClass_SecurityValuesResult(3)
                m_DriverInterfaceNames = DriverInterfaces(0)
                m_DriverInterfaceTypes = DriverInterfaces(1)
            End If

            ' Does the same work as the protobuf loop, taking each value from Values at the same
            ' index as its name.
            For i As Integer = 0 To PropertyNames.GetLength(0) - 1
                Try
                    If ClientIPsAndPorts = True Then
                        If PropertyNames(i) = "ClientIPsAndPorts" Or PropertyNames(i) = "PortNumbers" Then
                            Dim tmpProp As ClassProperty = m_controls(PropertyNames(i)).Prop
                            tmpProp.PropValue = Values(i)
                            m_controls(PropertyNames(i)).Prop = tmpProp
                            m_controls(PropertyNames(i)).Refresh()
                        End If
                    Else
                        Dim tmpProp As ClassProperty = m_controls(PropertyNames(i)).Prop
                        tmpProp.PropValue = Values(i)
                        m_controls(PropertyNames(i)).Prop = tmpProp
                        m_controls(PropertyNames(i)).Refresh()
                    End If
                Catch ex As Exception
                    Dim PropName As String = i.ToString
                    If i < PropertyNames.GetLength(0) Then
                        PropName = PropertyNames(i)
                    End If
                    Dispatcher.BeginInvoke(New Action(Sub() ErrorUpdatingProperty(ex.Message, PropName)))
                End Try
            Next
        End If
        m_LoadingProperites = False
        m_LoadingProperites = False
        ' Nothing marks failure. On success the list created at the start is returned, and this
        ' method adds nothing to it.
        Return AddedPropertyList
    End Function

    ''' <summary>
    ''' Runs from the dispatcher queue, once for each property that failed in the update loops, and
    ''' shows one error box per property.
    ''' </summary>
    Private Sub ErrorUpdatingProperty(msg As String, PropName As String)
        Xceed.Wpf.Toolkit.MessageBox.Show(msg, "Error updating Property at " + PropName, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub ErrorGetPropsMsg(msg As String, Title As String)
        Xceed.Wpf.Toolkit.MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub
End Class
