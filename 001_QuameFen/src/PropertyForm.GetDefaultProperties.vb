' Fetches the default property definitions for the current configuration category from the remote
' service and turns the reply into a list of ClassProperty objects. The request goes out either as
' a layered protobuf packet or as an older object-array request. The value in
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, checked against the thresholds 265, 300, 303 and
' 311, and whether a remote SCADA host name is selected, decide the envelope type, command number,
' credential fields and reply format. When no custom name is given, results are kept in
' m_DefaultProps, and later calls rebuild the list from there without a network request. For the
' Security category the shared enable and disable name lists are also cleared and refilled under
' their locks before the properties are returned.
Imports System.Windows
Imports FENREVEL_DriverLibrary
Imports BeldaTo
Imports xcMessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region " Get the Default Properties "
    ''' <summary>
    ''' Custom, when not empty, replaces the category name sent to the service, and the
    ''' m_DefaultProps cache is then neither read nor written. Returns a newly built list, or
    ''' Nothing when the service check fails, the request throws, unpacking fails or the server
    ''' reports failure.
    ''' </summary>
    Private Function GetDefaultProperties(Optional ByVal Custom As String = "") As List(Of ClassProperty)

        Dim DefaultPropertiesName As String

        ' Maps the configuration category to the name the server expects as ConfigType, so License
        ' and ContainerHostLicense both ask for the same "License" set, and DataLogging asks for
        ' "Data Logging".
        If Custom = "" Then
            Select Case ConfigurationType
                Case ConfigType.Tags
                    DefaultPropertiesName = "Tags"
                Case ConfigType.Drivers
                    DefaultPropertiesName = "Drivers"
                Case ConfigType.DataLogging
                    DefaultPropertiesName = "Data Logging"
                Case ConfigType.AlarmLogging
                    DefaultPropertiesName = "Alarm Logging"
                Case ConfigType.AlarmAndEvents
                    DefaultPropertiesName = "Alarm And Event OPC Servers"
                Case ConfigType.AlarmNotification
                    DefaultPropertiesName = "Alarm Notification"
                Case ConfigType.License
                    DefaultPropertiesName = "License"
                Case ConfigType.ContainerHostLicense
                    DefaultPropertiesName = "License"
                Case ConfigType.LiveDataCloud
                    DefaultPropertiesName = "Live Data Cloud Servers"
                Case ConfigType.Options
                    DefaultPropertiesName = "Options"
                Case ConfigType.Recipe
                    DefaultPropertiesName = "Recipes"
                Case ConfigType.DataRoute
                    DefaultPropertiesName = "Data Route"
                Case ConfigType.Reports
                    DefaultPropertiesName = "Reports"
                Case ConfigType.Security
                    DefaultPropertiesName = "Security"
                Case ConfigType.SystemErrors
                    DefaultPropertiesName = "System Errors"
                Case ConfigType.SystemStatus
                    DefaultPropertiesName = "System Status"
                Case ConfigType.UDPBraodcast
                    DefaultPropertiesName = "UDP Broadcast"
                Case ConfigType.UDPReceive
                    DefaultPropertiesName = "UDP Receive"
                Case ConfigType.Users
                    DefaultPropertiesName = "Users"
                Case Else

            End Select
        Else
            ' A custom name goes to the server unchanged and keeps this call away from the shared
            ' cache.
            DefaultPropertiesName = Custom
        End If

        ' These parallel arrays are filled only on the object-array path, where entry i of each
        ' array describes the same property.
        Dim ClassPropertyNames As String()
        Dim ClassPropertyDescriptions As String()
        Dim ClassPropertyHelps As String()
        Dim ClassPropertyTypes As Type()
        Dim ClassPropertyValues As Object()
        Dim ClassPropertyInputTypes As ClassProperty.ePropInputType()
        Dim ClassPropertyBindings As String()
        Dim ClassPropertyUnits As String()

        ' IsProto records which reply format was used, so the conversion step after the security
        ' refresh knows whether to read Props or ret.
        Dim IsProto As Boolean = False
        Dim Props() As FENREVEL_Property

        ' When GetWelreZoService returns False nothing is requested, and control reaches the
        ' Return Nothing at the end of the method.
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then

            Dim strComputerName As String = m_SelectedNetworkNode

            If Not m_RemoteSCADAHostNameSelected = "" Then
                strComputerName += "." + m_RemoteSCADAHostNameSelected
            End If

        Else

            ' Cache hit: a new ClassProperty is built from each cached entry, so the returned list
            ' and its items are objects distinct from those held in m_DefaultProps.
            If Custom = "" AndAlso m_DefaultProps.Count > 0 Then
                Dim PropsRet As New List(Of ClassProperty)
                Dim NewProp As ClassProperty
                For Each Prop As ClassProperty In m_DefaultProps
                    NewProp = New ClassProperty(Prop.PropName, Prop.PropDescription, Prop.PropHelp, Prop.PropType, Prop.PropValue,
                                                        Prop.PropInputType, Prop.PropBinding, Prop.PropUnits)
                    PropsRet.Add(NewProp)
                    ' For Tags, the values of the data type, OPC UA id type and Logix data type
                    ' properties are written into the Enum_ fields, which are kept in step with
                    ' the cached list on each cache hit.
                    If ConfigurationType = ConfigType.Tags Then

                        Select Case Prop.PropName
                            Case "Value_DataType"
                                Enum_DataTypes = Prop.PropValue
                            Case "Value_OPCUAIdType"
                                Enum_OPCUAIdTypes = Prop.PropValue
                            Case "Value_ABLogixDataType"
                                Enum_ABLogixDataTypes = Prop.PropValue
                        End Select


                    End If
                Next
                ' Returns without any network request. An empty cache or a custom name falls
                ' through to the request below.
                Return PropsRet
            End If

            Dim PropsListRet As New List(Of ClassProperty)
            Dim ret() As Object

            Try

                ' Both credential lookups sit inside the Try, so an exception here ends in the
                ' same connect-failure message and a Nothing result as a transport error.
                Dim up As ClassUserAndPassword
                up = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim nup As ClassUserAndPassword
                nup = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                ' The protobuf path needs both a version of at least 300 and UseProtobuf on
                ' m_OPCWCF. Otherwise the object-array request in the Else branch is used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    IsProto = True
                    Dim ConfigVals As Config_Values
                    Dim ConfigValsEnc As Config_Values_with_Encryption

                    ' From version 303 the encrypted envelope is used. Below 311 it carries the
                    ' plain user and encrypted password. From 311 with a remote host the user is
                    ' blank and the password field holds the ComputeABAsString result. From 311
                    ' with no remote host neither field is set here, because the credentials go
                    ' into ConfigPack further down. Example: 305 takes the first branch, and 320
                    ' with a host takes the second.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then

                        ConfigValsEnc = New Config_Values_with_Encryption
                        ConfigValsEnc.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            ConfigValsEnc.UserName = up.User
                            ConfigValsEnc.EncryptedPassword = up.PasswordEncrypted
                        Else
                            If Not m_RemoteSCADAHostNameSelected = "" Then
                                ConfigValsEnc.UserName = ""
                                ConfigValsEnc.EncryptedPassword = ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted)
                            End If
                        End If
                        ConfigValsEnc.ConvertPropertiesVersion = 2
                        ConfigValsEnc.FromConfigApp = True
                        ' ConfigType carries the category name chosen above, for example "Data
                        ' Logging", and the server answers for that category.
                        ConfigValsEnc.ConfigType = DefaultPropertiesName
                    Else
                        ConfigVals = New Config_Values
                        ConfigVals.Version = 1
                        ConfigVals.UserName = up.User
                        ConfigVals.EncryptedPassword = up.PasswordEncrypted
                        ConfigVals.ConvertPropertiesVersion = 2
                        ConfigVals.FromConfigApp = True
                        ConfigVals.ConfigType = DefaultPropertiesName
                    End If

                    ' The innermost layer names the server-side method "GetDefaultProperties" at
                    ' sub-version 5. The security request below reuses the same structure with
                    ' another method name.
                    Dim ConfigSubVals As New Config_Sub_Values
                    ConfigSubVals.Version = 5
                    ConfigSubVals.MethodName = "GetDefaultProperties"

                    ' The layers are built inside out. First the sub values are serialized and
                    ' packed into the config envelope. Then the envelope is serialized into the
                    ' packet's DataAsBytes, and finally the packet is passed to
                    ' SecureFENREVELProtobuf. Each layer holds the previous one as bytes, so this
                    ' order can't change.
                    Dim mstConfig As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of Config_Sub_Values)(mstConfig, ConfigSubVals)
                    Dim ConfigValuesFromBytes As Byte() = mstConfig.ToArray

                    ' The envelope type decides how the inner bytes are attached: the encrypted
                    ' envelope through SetPackedValueFromRequest, the older one by assigning
                    ' PackedValueFromRequest directly.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        ConfigValsEnc.SetPackedValueFromRequest(Of Byte())(ConfigValuesFromBytes)
                    Else
                        ConfigVals.PackedValueFromRequest = ConfigValuesFromBytes
                    End If

                    Dim mstConfigVals As New IO.MemoryStream

                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        ProtoBuf.Serializer.Serialize(Of Config_Values_with_Encryption)(mstConfigVals, ConfigValsEnc)
                    Else
                        ProtoBuf.Serializer.Serialize(Of Config_Values)(mstConfigVals, ConfigVals)
                    End If
                    Dim ConfigValsBytes As Byte() = mstConfigVals.ToArray

                    Dim mstPack As New IO.MemoryStream
                    Dim pack As New FENREVELPacket
                    ' A selected remote host switches the packet to the V2 version and fills the
                    ' LDC fields with the host name, so the packet names the host it is meant for.
                    ' Otherwise the V1 version is used with no host fields.
                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        pack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        pack.LDCMode = FENREVELPacket.eLDCMode.LDCModeRegularPacketSendHostName
                        pack.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        pack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    ' Command choice: 311 or higher with no remote host uses
                    ' ConfigValuesWithLocalInstance and wraps the envelope bytes with ConfigPack,
                    ' keyed by ComputeABAsString and BaseInstanceID. 311 or higher with a host,
                    ' and 303 to 310, use ConfigValuesWithEncrpt. 300 to 302 use ConfigValues. The
                    ' wrapping must happen before DataAsBytes is set so the packet carries the
                    ' wrapped bytes.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                        pack.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                        ConfigValsBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted), m_OPCWCF.BaseInstanceID, ConfigValsBytes)
                    ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        pack.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                    Else
                        pack.CommandNumber = FENREVELCommands.ConfigValues
                    End If
                    pack.DataAsBytes = ConfigValsBytes

                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstPack, pack)

                    Dim packBytes As Byte() = mstPack.ToArray

                    ' Network credentials from GetNetworkUserAndPassword are passed here, while
                    ' the envelope itself carries the ones from GetUserAndPassword. The last
                    ' argument is True only when a remote host is selected, and the returned bytes
                    ' are treated as the server reply.
                    Dim packBytesEncrypted As Byte() = m_OPCWCF.SecureFENREVELProtobuf(packBytes, nup.User, nup.PasswordEncrypted, Not m_RemoteSCADAHostNameSelected = "")

                    Dim mstResult As IO.MemoryStream

                    ' From version 311 the reply must be unwrapped with ConfigUnPack before it can
                    ' be deserialized. The second key is BaseInstanceID locally and the
                    ' ComputeABAsString result for a remote host, matching the values used when
                    ' building the request.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim tAccesskey As String = ""
                        If Not m_RemoteSCADAHostNameSelected = "" Then
                            tAccesskey = ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted)
                        Else
                            tAccesskey = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            packBytesEncrypted = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted), tAccesskey, packBytesEncrypted)
                        Catch ex As Exception

                            ' A reply that cannot be unwrapped ends the call with Nothing, and the
                            ' cache stays unchanged.
                            xcMessageBox.Show("Network Error",
                            "No Properties Retrieved",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
                            Return Nothing
                        End Try
                    End If

                    mstResult = New IO.MemoryStream(packBytesEncrypted)

                    Dim objPropsBytes As Byte()

                    ' The result type must match the envelope sent: 303 and higher use the
                    ' encrypted result and GetPackedValueFromResponse, lower versions the plain
                    ' result and PackedValueFromResponse. In both cases the packed bytes hold a
                    ' FENREVEL_Property array.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim result As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(mstResult)

                        If result.Success Then
                            objPropsBytes = result.GetPackedValueFromResponse
                            Props = ProtoBuf.Serializer.Deserialize(Of FENREVEL_Property())(New IO.MemoryStream(objPropsBytes))
                        Else
                            ' The server's own ErrorString is shown, and Nothing is returned
                            ' before anything is added to the cache.
                            xcMessageBox.Show(result.ErrorString, "No Properties Retrieved",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                            Return Nothing
                        End If
                    Else
                        Dim result As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(mstResult)

                        If result.Success Then
                            objPropsBytes = result.PackedValueFromResponse
                            Props = ProtoBuf.Serializer.Deserialize(Of FENREVEL_Property())(New IO.MemoryStream(objPropsBytes))
                        Else
                            xcMessageBox.Show(result.ErrorString, "No Properties Retrieved",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                            Return Nothing
                        End If
                    End If

                Else

                    ' Object-array request: the remote form is {2, 1, host, "",
                    ' "SecureConfigValues", ConfigParms} and the local form is {1,
                    ' "SecureConfigValues", ConfigParms}. ConfigParms holds 1, the user, the
                    ' encrypted password, the category name and a byte-converted {4,
                    ' "GetDefaultProperties"} sub-request.
                    Dim parms(2) As Object

                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        Dim ConfigParms As Object() = {1, up.User, up.PasswordEncrypted, DefaultPropertiesName, ClassByteConvert.ToByte({4, "GetDefaultProperties"})}
                        ' From version 265 ConfigParms grows from five to six elements, because
                        ' ReDim Preserve(5) gives indices 0 to 5. The same threshold later decides
                        ' whether property types come back as names or as Type objects.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                            ReDim Preserve ConfigParms(5)
                            ConfigParms(5) = 2       'ProtoBuf turned off
                        End If
                        parms = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", ConfigParms}
                    Else
                        Dim ConfigParms As Object() = {1, up.User, up.PasswordEncrypted, DefaultPropertiesName, ClassByteConvert.ToByte({4, "GetDefaultProperties"})}
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                            ReDim Preserve ConfigParms(5)
                            ConfigParms(5) = 2       'ProtoBuf turned off
                        End If
                        parms = {1, "SecureConfigValues", ConfigParms}
                    End If

                    ' Parameters are turned to bytes with ClassByteConvert.ToByte, sent through
                    ' SecureWelreZo, and the reply bytes are turned back into an object array with
                    ' FromByte.
                    ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parms)))
                End If

                ' ret is assigned only on the object-array path, so the IsProto check keeps a
                ' protobuf call from being treated as a failure here.
                If ret Is Nothing AndAlso Not IsProto Then
                    xcMessageBox.Show("Cannot get default properties from the " + OEM_Engine_Service +
                       " at " + m_SelectedNetworkNode + " Port Number " + m_TCPPortNumber.ToString, "Connect to " + OEM_Engine_Service,
                       MessageBoxButton.OK, MessageBoxImage.Information)
                    Return Nothing
                End If

            Catch ex As Exception

                ' An exception anywhere in building, sending or decoding either request form ends
                ' here, naming the service, node and port, and the method returns Nothing.
                xcMessageBox.Show("Cannot get default properties from the " + OEM_Engine_Service +
                   " at " + m_SelectedNetworkNode + " Port Number " + m_TCPPortNumber.ToString, "Connect to " + OEM_Engine_Service,
                   MessageBoxButton.OK, MessageBoxImage.Information)
                Return Nothing

            End Try

            'has to be done each time before the threads for the property list creation are started
            If ConfigurationType = ConfigType.Security Then
                ' Each list is cleared under its own SyncRoot lock, the same lock the refill below
                ' takes, so readers never see a half-cleared list.
                SyncLock m_SecEnableList.SyncRoot
                    m_SecEnableList.Clear()
                End SyncLock
                SyncLock m_SecDisableList.SyncRoot
                    m_SecDisableList.Clear()
                End SyncLock

                ' This Try is separate from the properties request. Any failure in the security
                ' lookup only shows a message, and the properties are still converted and
                ' returned.
                Try
                    Dim up As ClassUserAndPassword
                    up = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim nup As ClassUserAndPassword
                    nup = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    ' Builds the same layered packet as the properties request, but with
                    ' ConfigType "SecEnableNames" and the sub-method "GetListViewNames" at
                    ' sub-version 1. Command choice, wrapping and unwrapping follow the same
                    ' version and host rules.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        'create an encrypted FENREVEL Protobuf packet
                        Dim ConfigVals As Config_Values
                        Dim ConfigValsEnc As Config_Values_with_Encryption

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then

                            ConfigValsEnc = New Config_Values_with_Encryption
                            ConfigValsEnc.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                ConfigValsEnc.UserName = up.User
                                ConfigValsEnc.EncryptedPassword = up.PasswordEncrypted
                            Else
                                If Not m_RemoteSCADAHostNameSelected = "" Then
                                    ConfigValsEnc.UserName = ""
                                    ConfigValsEnc.EncryptedPassword = ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted)
                                End If
                            End If
                            ConfigValsEnc.ConvertPropertiesVersion = 2
                            ConfigValsEnc.FromConfigApp = True
                            ConfigValsEnc.ConfigType = "SecEnableNames"
                        Else
                            ConfigVals = New Config_Values
                            ConfigVals.Version = 1
                            ConfigVals.UserName = up.User
                            ConfigVals.EncryptedPassword = up.PasswordEncrypted
                            ConfigVals.ConvertPropertiesVersion = 2
                            ConfigVals.FromConfigApp = True
                            ConfigVals.ConfigType = "SecEnableNames"
                        End If

                        Dim ConfigSubVals As New Config_Sub_Values
                        ConfigSubVals.Version = 1
                        ConfigSubVals.MethodName = "GetListViewNames"

                        Dim mstConfig As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Config_Sub_Values)(mstConfig, ConfigSubVals)
                        Dim ConfigValuesFromBytes As Byte() = mstConfig.ToArray

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            ConfigValsEnc.SetPackedValueFromRequest(Of Byte())(ConfigValuesFromBytes)
                        Else
                            ConfigVals.PackedValueFromRequest = ConfigValuesFromBytes
                        End If
                        Dim mstConfigVals As New IO.MemoryStream

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            ProtoBuf.Serializer.Serialize(Of Config_Values_with_Encryption)(mstConfigVals, ConfigValsEnc)
                        Else
                            ProtoBuf.Serializer.Serialize(Of Config_Values)(mstConfigVals, ConfigVals)
                        End If

                        Dim ConfigValsBytes As Byte() = mstConfigVals.ToArray

                        Dim mstPack As New IO.MemoryStream
                        Dim pack As New FENREVELPacket

                        If Not m_RemoteSCADAHostNameSelected = "" Then
                            pack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            pack.LDCMode = FENREVELPacket.eLDCMode.LDCModeRegularPacketSendHostName
                            pack.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            pack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            pack.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                            ConfigValsBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted), m_OPCWCF.BaseInstanceID, ConfigValsBytes)
                        ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            pack.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                        Else
                            pack.CommandNumber = FENREVELCommands.ConfigValues
                        End If

                        pack.DataAsBytes = ConfigValsBytes

                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(mstPack, pack)

                        Dim packBytes As Byte() = mstPack.ToArray

                        Dim packBytesEncrypted As Byte() = m_OPCWCF.SecureFENREVELProtobuf(packBytes, nup.User, nup.PasswordEncrypted, Not m_RemoteSCADAHostNameSelected = "")

                        ' returnCode is set to True only when unwrapping fails, and then the reply
                        ' is not read, so both lists stay empty after the clearing above.
                        Dim returnCode As Boolean = False
                        Dim mstResult As IO.MemoryStream

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then

                            Dim ConfigUnPackPass As String = ""
                            If Not m_RemoteSCADAHostNameSelected = "" Then
                                ConfigUnPackPass = ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted)
                            Else
                                ConfigUnPackPass = m_OPCWCF.BaseInstanceID
                            End If
                            Try
                                packBytesEncrypted = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(up.User, up.PasswordEncrypted), ConfigUnPackPass, packBytesEncrypted)
                            Catch ex As Exception

                                xcMessageBox.Show("Network Error",
                                "Get Users",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                                returnCode = True
                            End Try

                        End If

                        If returnCode = False Then
                            mstResult = New IO.MemoryStream(packBytesEncrypted)

                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                                Dim result As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(mstResult)

                                If result.Success Then
                                    Dim objEnableNamesBytes As Byte() = result.GetPackedValueFromResponse


                                    ' The reply packs two string arrays, the enable names and the
                                    ' disable names, which go into the two shared lists.
                                    Dim objEnableNames As Config_GetListViewNames_SecEnableNames_Result = ProtoBuf.Serializer.Deserialize(Of Config_GetListViewNames_SecEnableNames_Result)(New IO.MemoryStream(objEnableNamesBytes))

                                    Dim EnableList As String()
                                    Dim DisableList As String()

                                    EnableList = objEnableNames.EnableNames
                                    DisableList = objEnableNames.DisableNames

                                    Dim names As String

                                    ' Each name is added with itself as key and value only when
                                    ' Contains reports it absent, so a name repeated in the reply
                                    ' is stored once.
                                    SyncLock m_SecEnableList.SyncRoot
                                        For Each names In EnableList
                                            If Not m_SecEnableList.Contains(names) Then
                                                m_SecEnableList.Add(names, names)
                                            End If
                                        Next
                                    End SyncLock

                                    SyncLock m_SecDisableList.SyncRoot
                                        For Each names In DisableList
                                            If Not m_SecDisableList.Contains(names) Then
                                                m_SecDisableList.Add(names, names)
                                            End If
                                        Next
                                    End SyncLock

                                Else
                                    ' A failed result only shows the server's error. The lists
                                    ' were cleared earlier and stay empty.
                                    xcMessageBox.Show("Error: " + result.ErrorString, "Get Users",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                            Else
                                Dim result As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(mstResult)

                                If result.Success Then
                                    Dim objEnableNamesBytes As Byte() = result.PackedValueFromResponse

                                    Dim objEnableNames As Config_GetListViewNames_SecEnableNames_Result = ProtoBuf.Serializer.Deserialize(Of Config_GetListViewNames_SecEnableNames_Result)(New IO.MemoryStream(objEnableNamesBytes))

                                    Dim EnableList As String()
                                    Dim DisableList As String()

                                    EnableList = objEnableNames.EnableNames
                                    DisableList = objEnableNames.DisableNames

                                    Dim names As String

                                    SyncLock m_SecEnableList.SyncRoot
                                        For Each names In EnableList
                                            If Not m_SecEnableList.Contains(names) Then
                                                m_SecEnableList.Add(names, names)
                                            End If
                                        Next
                                    End SyncLock

                                    SyncLock m_SecDisableList.SyncRoot
                                        For Each names In DisableList
                                            If Not m_SecDisableList.Contains(names) Then
                                                m_SecDisableList.Add(names, names)
                                            End If
                                        Next
                                    End SyncLock

                                Else
                                    xcMessageBox.Show("Error: " + result.ErrorString, "Get Users",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                            End If
                        End If

                    Else

                        ' Object-array form of the security request, with a {1,
                        ' "GetListViewNames"} sub-request and no sixth element regardless of
                        ' version.
                        Dim parms(2) As Object

                        If Not m_RemoteSCADAHostNameSelected = "" Then
                            parms = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues",
                                     New Object() {1, up.User, up.PasswordEncrypted, "SecEnableNames",
                                      ClassByteConvert.ToByte({1, "GetListViewNames"})}}
                        Else
                            parms = {1, "SecureConfigValues",
                                     New Object() {1, up.User, up.PasswordEncrypted, "SecEnableNames",
                                      ClassByteConvert.ToByte({1, "GetListViewNames"})}}
                        End If

                        Dim retLists() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parms)))
                        ' The reply is read as "Success" at index 0, the enable names at 1 and the
                        ' disable names at 2. Any other first element leaves both lists empty
                        ' without a message.
                        If retLists(0).ToString = "Success" Then
                            Dim enableList As String() = CType(retLists(1), String())
                            Dim disableList As String() = CType(retLists(2), String())
                            Dim name As String
                            SyncLock m_SecEnableList.SyncRoot
                                For Each name In enableList
                                    If Not m_SecEnableList.Contains(name) Then
                                        m_SecEnableList.Add(name, name)
                                    End If
                                Next
                            End SyncLock
                            SyncLock m_SecDisableList.SyncRoot
                                For Each name In disableList
                                    If Not m_SecDisableList.Contains(name) Then
                                        m_SecDisableList.Add(name, name)
                                    End If
                                Next
                            End SyncLock
                        End If
                    End If


                Catch ex As Exception
                    ' A security lookup failure is reported under its own title and does not stop
                    ' the property list from being returned.
                    xcMessageBox.Show("Error: " + ex.Message, "Get Security Enable Names",
                        MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            ' Protobuf conversion: "blank" maps to no type, "System.Linq.Enumerable" is resolved
            ' directly, and any other name goes through Type.GetType, which returns Nothing for a
            ' name it cannot resolve. In that case a message is shown but the property is still
            ' added with a Nothing type.
            If IsProto Then
                For intI As Integer = 0 To Props.GetLength(0) - 1
                    Dim PropType As Type
                    Select Case Props(intI).PropertyType

                        Case "blank"
                            PropType = Nothing
                        Case "System.Linq.Enumerable"
                            PropType = GetType(System.Linq.Enumerable)
                        Case Else
                            PropType = Type.GetType(Props(intI).PropertyType)
                            If PropType Is Nothing Then
                                xcMessageBox.Show("Property Type " & Props(intI).PropertyType & " could not be converted to System.Type", "Property conversion error", MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                    End Select
                    ' The wire carries the input type as a number, which is cast to the
                    ' ePropInputType enum.
                    Dim InputType As ClassProperty.ePropInputType = CType(Props(intI).InputType, ClassProperty.ePropInputType)
                    Dim Prop As New ClassProperty(Props(intI).Name, Props(intI).Description, Props(intI).Help, PropType, Props(intI).FENREVELValue.GetValue, InputType, Props(intI).Binding, Props(intI).Units)
                    ' Only default category lists are cached, so the first network fetch fills
                    ' m_DefaultProps and later default calls take the cache path above.
                    If Custom = "" Then
                        m_DefaultProps.Add(Prop)
                    End If
                    PropsListRet.Add(Prop)
                Next
            Else
                ' A successful object-array reply has "Success" at index 0 and at index 1 eight
                ' parallel arrays: names, descriptions, helps, types, values, input types,
                ' bindings and units, at indices 0 to 7.
                If ret(0).ToString = "Success" Then

                    Dim retParms As Object() = CType(ret(1), Object())
                    ClassPropertyNames = CType(retParms(0), String())
                    ClassPropertyDescriptions = CType(retParms(1), String())
                    ClassPropertyHelps = CType(retParms(2), String())
                    ' From version 265 types arrive as names and are resolved the same way as on
                    ' the protobuf path, with "blank" left as Nothing by the ReDim. Example:
                    ' {"System.String","blank"} gives a two-element array holding the String type
                    ' and Nothing. Below 265 the array arrives as Type objects already.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                        Dim ClassPropertyTypeNames As String()
                        ClassPropertyTypeNames = CType(retParms(3), String())
                        ' ReDim to count minus one gives an array with exactly one slot per type
                        ' name, and an empty name list gives an empty array.
                        ReDim ClassPropertyTypes(ClassPropertyTypeNames.GetLength(0) - 1)
                        If ClassPropertyTypeNames.GetLength(0) > 0 Then
                            For intI As Integer = 0 To ClassPropertyTypeNames.GetLength(0) - 1
                                Select Case ClassPropertyTypeNames(intI)

                                    Case "blank"

                                    Case "System.Linq.Enumerable"
                                        ClassPropertyTypes(intI) = GetType(System.Linq.Enumerable)
                                    Case Else
                                        ClassPropertyTypes(intI) = Type.GetType(ClassPropertyTypeNames(intI))
                                        If ClassPropertyTypes(intI) Is Nothing Then
                                            xcMessageBox.Show("Property Type " & ClassPropertyTypeNames(intI) & " could not be converted to System.Type", "Property conversion error", MessageBoxButton.OK, MessageBoxImage.Information)
                                        End If
                                End Select
                            Next
                        End If
                    Else
                        ClassPropertyTypes = CType(retParms(3), Type())
                    End If
                    ClassPropertyValues = CType(retParms(4), Object())
                    ClassPropertyInputTypes = CType(retParms(5), ClassProperty.ePropInputType())
                    ClassPropertyBindings = CType(retParms(6), String())
                    ClassPropertyUnits = CType(retParms(7), String())
                    ' The loop runs over the number of names, and every other array is indexed by
                    ' the same position.
                    For intI As Integer = 0 To ClassPropertyNames.GetLength(0) - 1
                        Dim Prop As New ClassProperty(ClassPropertyNames(intI), ClassPropertyDescriptions(intI), ClassPropertyHelps(intI), ClassPropertyTypes(intI), ClassPropertyValues(intI),
                                                    ClassPropertyInputTypes(intI), ClassPropertyBindings(intI), ClassPropertyUnits(intI))
                        If Custom = "" Then
                            m_DefaultProps.Add(Prop)
                        End If
                        PropsListRet.Add(Prop)
                    Next
                Else
                    ' On failure ret(1) holds the server's message, and Nothing is returned with
                    ' the cache unchanged.
                    xcMessageBox.Show(ret(1).ToString, "No Properties Retrieved",
                        MessageBoxButton.OK, MessageBoxImage.Error)
                    Return Nothing
                End If
            End If

            ' Reached on both reply formats after conversion, even when the security lookup above
            ' failed.
            Return PropsListRet

        End If
        ' This line is reached only when GetWelreZoService returned False.
        Return Nothing
    End Function

#End Region

End Class
