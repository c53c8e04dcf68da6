' Builds and sends a SetProperties request for the item selected in the property form, and handles
' the form's license, version and Modbus-statistics buttons. SetProperties gathers the controls'
' current values from m_controls into parallel name and value arrays. It sends them either as
' nested protobuf messages wrapped in a FENREVELPacket, when the engine version is 300 or higher
' and m_OPCWCF.UseProtobuf is set, or as a nested Object array through SecureWelreZo. Both paths
' read shared state: m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, which switches between
' local and remote-host packet layouts, and m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, whose
' thresholds 303, 311, 312 and 314 select message types, credential handling and packing.
' ResetModbusStats follows the same two-path pattern and reloads the form through GetProperties on
' success.
Imports System.Net.Sockets
Imports System.Text
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports FENREVEL_DriverLibrary
Imports Xceed.Wpf.Toolkit
Imports System.Windows
Imports System.Windows.Input
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm

    Inherits System.Windows.Controls.Control

    'Property Form Variables


    Private Function SetProperties(ByVal Item As String, Optional ByVal DriverAdd As Boolean = False) As Boolean
        ' When SetTags is set, the loop skips exactly one control, the first one enumerated, for
        ' the Tags configuration type. nItems counts the filled slots and is also the write index
        ' into itemNames and AddressedValues.
        Dim SetTags As Boolean = False
        Dim nItems As Int16 = 0
        ' Returns False without sending anything when GetWelreZoService reports failure for the
        ' selected node.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim serverName As String = m_SelectedNetworkNode
            If m_RemoteSCADAHostNameSelected <> "" Then
                serverName &= "." & m_RemoteSCADAHostNameSelected
            End If
            Return False
        End If
        Dim objAryParam(2) As Object
        ' Legacy parameter layout. With a remote host there are six slots: 2, 1, the host, an
        ' empty string, the method name and the subcommand. Locally there are three: 1, the method
        ' name and the subcommand. The subcommand slot, 5 or 2, is filled near the end once the
        ' payload exists.
        If m_RemoteSCADAHostNameSelected <> "" Then
            ReDim objAryParam(5)
            objAryParam(0) = 2
            objAryParam(1) = 1
            objAryParam(2) = m_RemoteSCADAHostNameSelected
            objAryParam(3) = ""
            objAryParam(4) = "SecureConfigValues"
        Else
            ReDim objAryParam(2)
            objAryParam(0) = 1
            objAryParam(1) = "SecureConfigValues"
        End If

        ' objClassUser depends on both the node and the remote host and feeds the request
        ' credentials. objclassNetworkUser is used only as the credential pair passed to
        ' SecureFENREVELProtobuf.
        Dim objClassUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

        Dim objclassNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)


        ' Subcommand slots: 0 is a constant 1, slots 1 and 2 hold the user credentials, 3 holds
        ' the configuration type name, and 4 holds the serialized SetProperties array, which is
        ' filled later.
        Dim objSubcommand(4) As Object
        objSubcommand(0) = 1
        objSubcommand(1) = objClassUser.User
        objSubcommand(2) = objClassUser.PasswordEncrypted
        Dim configTypeName As String
        ' Maps the configuration type to the name sent to the engine. License and
        ' ContainerHostLicense return False here, so this method never sends them. Unlisted types
        ' use the enum name, e.g. ConfigType.Drivers becomes "Drivers".
        Select Case ConfigurationType
            Case ConfigType.DataLogging
                configTypeName = "Data Logging"
            Case ConfigType.AlarmLogging
                configTypeName = "Alarm Logging"
            Case ConfigType.AlarmNotification
                configTypeName = "Alarm Notification"
            Case ConfigType.AlarmAndEvents
                configTypeName = "Alarm And Event OPC Servers"
            Case ConfigType.LiveDataCloud
                configTypeName = "Live Data Cloud Servers"
            Case ConfigType.SystemErrors
                configTypeName = "System Errors"
            Case ConfigType.Recipe
                configTypeName = "Recipes"
            Case ConfigType.DataRoute
                configTypeName = "Data Route"
            Case ConfigType.UDPBraodcast
                configTypeName = "UDP Broadcast"
            Case ConfigType.UDPReceive
                configTypeName = "UDP Receive"
            Case ConfigType.Security
                configTypeName = "Security"
            Case ConfigType.Users
                configTypeName = "Users"
            Case ConfigType.Options
                configTypeName = "Options"
            Case ConfigType.License
                Return False
            Case ConfigType.ContainerHostLicense
                Return False
            Case Else
                configTypeName = ConfigurationType.ToString
        End Select
        objSubcommand(3) = configTypeName


        ' Legacy SetProperties array: slot 0 is the command number and slot 1 the method name.
        ' Slot 2 is objProperties, which holds the item name, the names, the values and, for some
        ' types, the DriverAdd flag.
        Dim objSetProperties(2) As Object
        objSetProperties(0) = 1 '1 = SetProperties
        objSetProperties(1) = "SetProperties"

        Dim objProperties(2) As Object
        ' The arrays start with Count - 1 elements, one fewer than the controls, which fits Tags
        ' because its first control is skipped. Other types resize to Count elements below. With 5
        ' controls, Tags uses indices 0..3 and the rest use 0..4.
        Dim itemNames(m_controls.Count - 2) As String, AddressedValues(m_controls.Count - 2) As Object
        ' LiveDataCloud, Drivers and AlarmAndEvents get a fourth objProperties slot carrying
        ' DriverAdd. Every non-Tags type resizes the arrays to one slot per control.
        Select Case ConfigurationType
            Case ConfigType.Tags
                SetTags = True
            Case ConfigType.LiveDataCloud

                ReDim objProperties(3)
                ReDim itemNames(m_controls.Count - 1)
                ReDim AddressedValues(m_controls.Count - 1)
                objProperties(3) = DriverAdd
            Case ConfigType.Drivers, ConfigType.AlarmAndEvents
                ReDim objProperties(3)
                ReDim itemNames(m_controls.Count - 1)
                ReDim AddressedValues(m_controls.Count - 1)
                objProperties(3) = DriverAdd
            Case Else

                ReDim itemNames(m_controls.Count - 1)
                ReDim AddressedValues(m_controls.Count - 1)


        End Select
        Dim LastVersionNumber As Int32 = 0
        ' Each collected control contributes one name and one value at position nItems. Any
        ' exception aborts the whole call and reports the step number and key, so the Step_Number
        ' assignments serve to locate the failing step in that message.
        For Each control In m_controls


            If SetTags = False Then
                Dim Step_Number As Int32 = 0
                Dim controlName As String = "?"
                Try
                    Step_Number = 1
                    controlName = control.Key
                    Step_Number = 2
                    Dim objProperty As New ClassProperty
                    objProperty = control.Value.Prop
                    Step_Number = 3
                    Dim propertyType As Type = objProperty.PropType
                    Step_Number = 4
                    ' For properties whose type is Enumerable, GetProp replaces the Prop read
                    ' above, so the value sent comes from GetProp.
                    If propertyType Is GetType(Enumerable) Then
                        Step_Number = 5
                        objProperty = control.Value.GetProp
                    End If

                    Step_Number = 6
                    ' On engine version 311 or later, the Users Password field is encrypted with
                    ' ClassSecEncrypt and then passed through ComputeABAsString together with the
                    ' item name before being stored. LastVersionNumber 3 later becomes the
                    ' Config_Sub_Values version. An empty password leaves its value slot as
                    ' Nothing, while its name is still recorded.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso ConfigurationType = ConfigType.Users AndAlso controlName = "Password" Then
                        LastVersionNumber = 3
                        If objProperty.PropValue <> "" Then
                            Dim Password As String = CType(objProperty.PropValue, String)
                            Dim encryptor As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                            Password = encryptor.EncryptData(Password)
                            AddressedValues(nItems) = ABFunctions.ComputeABAsString(Item, Password)
                        End If

                    Else
                        AddressedValues(nItems) = objProperty.PropValue 'Tags and other properties
                    End If
                    Step_Number = 7
                    itemNames(nItems) = control.Key
                    nItems += 1
                Catch exc As Exception
                    MessageBox.Show("Error: Step: " & Step_Number.ToString & " Key: " & controlName & " Exception: " & exc.Message, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End Try
            Else
                ' Tags only: the first control enumerated is skipped and SetTags is cleared, so
                ' every later control is collected.
                SetTags = False
            End If
        Next
        ' Except for UDP Broadcast, UDP Receive, Options and AlarmAndEvents, the first value slot
        ' is overwritten with the item name, replacing whatever the first collected control
        ' supplied.
        If ConfigurationType <> ConfigType.UDPBraodcast And ConfigurationType <> ConfigType.UDPReceive And ConfigurationType <> ConfigType.Options And ConfigurationType <> ConfigType.AlarmAndEvents Then
            AddressedValues(0) = Item
        End If
        objProperties(0) = Item
        objProperties(1) = itemNames
        objProperties(2) = AddressedValues
        objSetProperties(2) = objProperties
        ' The legacy payload is serialized with ClassByteConvert.ToByte into the subcommand. It is
        ' built on both paths, but objAryParam is read only by the legacy call below.
        objSubcommand(4) = ClassByteConvert.ToByte(objSetProperties)
        If m_RemoteSCADAHostNameSelected <> "" Then
            objAryParam(5) = objSubcommand
        Else
            objAryParam(2) = objSubcommand
        End If

        Try

            ' The protobuf path requires engine version 300 or later and a connection using
            ' protobuf. The properties are packed in three layers and wrapped in a FENREVELPacket;
            ' otherwise the legacy object-array call runs.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then

                Dim configvalue As Config_Values_with_Encryption
                Dim configvalueOld As Config_Values
                ' Version 303 and later use Config_Values_with_Encryption. Between 303 and 310 it
                ' carries the user name and encrypted password directly. From 311, a remote host
                ' gets an empty user name and the ComputeABAsString result. A local connection
                ' leaves both credential fields unset, because the whole payload is wrapped with
                ' ConfigPack further down.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    configvalue = New Config_Values_with_Encryption
                    configvalue.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        configvalue.UserName = objClassUser.User
                        configvalue.EncryptedPassword = objClassUser.PasswordEncrypted
                    Else
                        'Base version but not local
                        'encrypt userweencrypted password with baseinstance id
                        'pack it
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            configvalue.UserName = ""
                            configvalue.EncryptedPassword = ABFunctions.ComputeABAsString(objClassUser.User, objClassUser.PasswordEncrypted)
                        End If
                    End If
                    configvalue.ConvertPropertiesVersion = 1
                    configvalue.FromConfigApp = True
                    configvalue.ConfigType = configTypeName

                Else
                    ' Versions 300 to 302 use the older Config_Values message with plain
                    ' credential fields.
                    configvalueOld = New Config_Values
                    configvalueOld.Version = 1
                    configvalueOld.UserName = objClassUser.User
                    configvalueOld.EncryptedPassword = objClassUser.PasswordEncrypted
                    configvalueOld.ConvertPropertiesVersion = 1

                    configvalueOld.FromConfigApp = True
                    configvalueOld.ConfigType = configTypeName
                End If

                Dim objSetProps As Config_Sub_Values = New Config_Sub_Values
                ' The sub-message version is 3 only when the Users password branch ran; otherwise
                ' it is 1.
                If LastVersionNumber > 0 Then
                    objSetProps.Version = LastVersionNumber
                Else
                    objSetProps.Version = 1
                End If
                objSetProps.MethodName = "SetProperties"
                Dim configsetproperties As New Config_SetProperties
                configsetproperties.Name = Item
                configsetproperties.Adding = DriverAdd

                configsetproperties.ItemNames = itemNames   'Tags to Set
                ' From version 314, Reports requests carry the text of instance.guid from the
                ' application directory as String1. A failed read leaves String1 empty, and the
                ' request still goes out.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 AndAlso configTypeName = "Reports" Then
                    Dim instanceGuid As String = ""
                    Try
                        Dim guidBytes As Byte() = File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
                        instanceGuid = Encoding.UTF8.GetString(guidBytes)
                    Catch readEx As Exception
                    End Try
                    configsetproperties.String1 = instanceGuid
                End If
                Dim oasvalues As FENREVEL_Value()
                ' One FENREVEL_Value per slot, including slots never filled, which wrap Nothing.
                ReDim oasvalues(AddressedValues.Length - 1)
                For i = 0 To AddressedValues.Length - 1
                    oasvalues(i) = New FENREVEL_Value(AddressedValues(i))
                Next

                configsetproperties.FENREVELValues = oasvalues
                ' Three nested serializations: Config_SetProperties inside Config_Sub_Values,
                ' inside the config values object, inside FENREVELPacket.
                Dim valuestream As New MemoryStream
                ' Each layer is serialized to its own MemoryStream, and the resulting array is
                ' stored on the next outer message. The inner layers must therefore be serialized
                ' before the outer ones.
                ProtoBuf.Serializer.Serialize(valuestream, configsetproperties)
                Dim valuebytes As Byte() = valuestream.ToArray
                objSetProps.PackedValueFromRequest = valuebytes

                Dim valuestreamPackage As New MemoryStream
                ProtoBuf.Serializer.Serialize(valuestreamPackage, objSetProps)
                Dim valueBytePackage As Byte() = valuestreamPackage.ToArray


                ' The encrypted message type receives the bytes through SetPackedValueFromRequest;
                ' the older type takes them as a plain property.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    configvalue.SetPackedValueFromRequest(valueBytePackage)
                Else
                    configvalueOld.PackedValueFromRequest = valueBytePackage
                End If

                Dim value As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ProtoBuf.Serializer.Serialize(value, configvalue)
                Else
                    ProtoBuf.Serializer.Serialize(value, configvalueOld)
                End If
                valueBytes = value.ToArray


                Dim stream As New MemoryStream()
                Dim packetRequestWrapper = New FENREVELPacket
                ' A remote host switches the packet to the V2 layout with Remote_Request mode and
                ' the host name. Local requests use V1.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    packetRequestWrapper.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    packetRequestWrapper.LDCMode = LDC_Handling_Modes.Remote_Request
                    packetRequestWrapper.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    packetRequestWrapper.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If

                ' The command number depends on version and host. Local 311+ uses
                ' ConfigValuesWithLocalInstance and wraps the payload with ConfigPack, keyed by
                ' the ComputeABAsString result and BaseInstanceID. Otherwise 303+ uses
                ' ConfigValuesWithEncrpt and older engines use ConfigValues. Remote 311+ therefore
                ' sends ConfigValuesWithEncrpt without ConfigPack.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    packetRequestWrapper.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    valueBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(objClassUser.User, objClassUser.PasswordEncrypted), m_OPCWCF.BaseInstanceID, valueBytes)
                Else
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        packetRequestWrapper.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                    Else
                        packetRequestWrapper.CommandNumber = FENREVELCommands.ConfigValues

                    End If
                    'command number boiler plate
                End If
                packetRequestWrapper.DataAsBytes = valueBytes 'compressed values
                ProtoBuf.Serializer.Serialize(stream, packetRequestWrapper)

                Dim streambyte As Byte() = stream.ToArray


                ' Sends the packet with the network credentials; the last argument tells the call
                ' whether a remote host is addressed.
                Dim ResponsePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(streambyte, objclassNetworkUser.User, objclassNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                ' From 311 the response is unpacked with ConfigUnPack. Its second key is the
                ' ComputeABAsString result for a remote host and BaseInstanceID locally. A failure
                ' there is shown as a network error and returns False.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim BaseinstanceGuid As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        BaseinstanceGuid = ABFunctions.ComputeABAsString(objClassUser.User, objClassUser.PasswordEncrypted)
                    Else
                        BaseinstanceGuid = m_OPCWCF.BaseInstanceID
                    End If
                    Try
                        ResponsePacket = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(objClassUser.User, objClassUser.PasswordEncrypted), BaseinstanceGuid, ResponsePacket)
                    Catch exc As Exception
                        MessageBox.Show("Network Error", "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                        Return False
                    End Try
                End If
                Dim mstream As New MemoryStream(ResponsePacket)
                ' The result type follows the same 303 split as the request. When Success is
                ' False, ErrorString is shown and the method returns False.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Dim values = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(mstream)
                    If Not values.Success Then
                        MessageBox.Show("Error " & values.ErrorString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                        Return False
                    End If
                Else
                    Dim values = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(mstream)
                    If Not values.Success Then
                        MessageBox.Show("Error " & values.ErrorString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                        Return False
                    End If
                End If

            Else
                'old way
                Dim Results As Object()
                ' Legacy path: the object array is serialized, sent through SecureWelreZo and the
                ' reply decoded. Nothing means no reply. Otherwise slot 0 must read Success, and
                ' slot 1 carries the error text when it does not.
                Results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(objAryParam)))
                If Results Is Nothing Then
                    MessageBox.Show("Cannot set properties to the " & OEM_Engine_Service & " at " & m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString, "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return False
                End If
                If Results(0).ToString <> "Success" Then
                    MessageBox.Show("Error " & Results(1).ToString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Any exception in either send path, including serialization or deserialization
            ' failures, is reported as a connection failure and returns False.
            MessageBox.Show("Cannot set properties from the " & OEM_Engine_Service & " at " & m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString, "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End Try
        ' Marks unsaved changes after a successful set for every type except Options; from version
        ' 312, Security and Users are excluded as well. And binds tighter than Or, so the
        ' parenthesis reads (not Security and not Users) or version below 312. For example, Users
        ' on 311 sets the flag and Users on 312 does not.
        If ConfigurationType <> ConfigType.Options AndAlso (ConfigurationType <> ConfigType.Security And ConfigurationType <> ConfigType.Users Or m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312) Then
            PromptForSaveChanges = True
        End If

        ' A successful LiveDataCloud set reloads through SecureGetLiveDataCloud, and adding an
        ' AlarmAndEvents entry reloads the names through SecureGetAlarmAndEventNames.
        If ConfigurationType = ConfigType.LiveDataCloud Then
            SecureGetLiveDataCloud()
        End If
        If DriverAdd = True AndAlso ConfigurationType = ConfigType.AlarmAndEvents Then
            SecureGetAlarmAndEventNames()
        End If
        Return True

    End Function
    'Button: Copy License Code
    Private Sub LicCodeCopy()
        Try
            ' Copies the LicenseCode control's value. A missing key or a clipboard failure shows
            ' an error message instead of throwing.
            System.Windows.Clipboard.SetText(CType(m_controls("LicenseCode").Prop.PropValue, String))
        Catch ex As Exception
            MessageBox.Show("Unable to copy License Code to Clipboard", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each license button below delegates to one helper. LicManualAct calls SendDemoRequest,
    ''' LicActivateDemo calls ElectronicRegistration with True, and LicElectronicAct passes False.
    ''' </summary>
    Private Sub LicKeySave()
        SaveKey()
    End Sub

    Private Sub LicActivateDemo()
        ElectronicRegistration(True)
    End Sub

    Private Sub LicElectronicAct()
        ElectronicRegistration(False)
    End Sub

    Private Sub LicManualAct()
        SendDemoRequest()
    End Sub

    Private Sub LicUpdateLic()
        UpdateMaintenance()
    End Sub

    Private Sub LicMoveLic()
        MoveLicense()
    End Sub

    Private Sub UpdateVersion()
        UpdateFENREVELVersion()
    End Sub

    Private Sub ResetModbusStats()
        ' Engines older than 252 are refused with a message, and nothing is sent.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 252 Then
            MessageBox.Show("FENREVEL Engine version does not support Reset Modbus Stats, update FENREVEL Engine to support this feature.", "Version Too Old", MessageBoxButton.OK, MessageBoxImage.Error)

            Exit Sub
        End If
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Dim objClassUser As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

            Dim objclassNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            Try


                ' The protobuf path sends a Ver_User_Pass message with command number 311, using
                ' the same credential rules as SetProperties. No ConfigPack or ConfigUnPack step
                ' is applied here, and the reply is read directly as a string array.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim configvalue = New Ver_User_Pass
                    configvalue.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        configvalue.UserName = objClassUser.User
                        configvalue.EncryptedPassword = objClassUser.PasswordEncrypted
                    Else
                        'Base version but not local
                        'encrypt userweencrypted password with baseinstance id
                        'pack it
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            configvalue.UserName = ""
                            configvalue.EncryptedPassword = ABFunctions.ComputeABAsString(objClassUser.User, objClassUser.PasswordEncrypted)
                        End If
                    End If

                    Dim value As New MemoryStream
                    ProtoBuf.Serializer.Serialize(value, configvalue)

                    Dim valueBytes As Byte() = value.ToArray


                    Dim stream As New MemoryStream()
                    Dim packetRequestWrapper = New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        packetRequestWrapper.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packetRequestWrapper.LDCMode = LDC_Handling_Modes.Remote_Request
                        packetRequestWrapper.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packetRequestWrapper.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packetRequestWrapper.CommandNumber = 311
                    packetRequestWrapper.DataAsBytes = valueBytes 'compressed values
                    ProtoBuf.Serializer.Serialize(stream, packetRequestWrapper)

                    Dim streambyte As Byte() = stream.ToArray


                    Dim ResponsePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(streambyte, objclassNetworkUser.User, objclassNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    ' Slot 0 must read Success, in which case GetProperties with an empty string
                    ' refreshes the form. Otherwise slot 1 holds the error text.
                    Dim results As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ResponsePacket))
                    If results(0) = "Success" Then
                        GetProperties("")
                    Else
                        MessageBox.Show("Could not reset Modbus Stats" & vbCrLf & results(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                Else
                    ' Legacy form: same slot layout as SetProperties, calling
                    ' SecureGetWelreZoObject with the subcommand "ResetModbusStats".
                    Dim objAryParam(2) As Object
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ReDim objAryParam(5)
                        objAryParam(0) = 2
                        objAryParam(1) = 1
                        objAryParam(2) = m_RemoteSCADAHostNameSelected
                        objAryParam(3) = ""
                        objAryParam(4) = "SecureGetWelreZoObject"
                        Dim objsubcommand(3) As Object
                        objsubcommand(0) = 1
                        objsubcommand(1) = objClassUser.User
                        objsubcommand(2) = objClassUser.PasswordEncrypted
                        objsubcommand(3) = "ResetModbusStats"
                        objAryParam(5) = objsubcommand
                    Else
                        ReDim objAryParam(2)
                        objAryParam(0) = 1
                        objAryParam(1) = "SecureGetWelreZoObject"
                        Dim objsubcommand(3) As Object
                        objsubcommand(0) = 1
                        objsubcommand(1) = objClassUser.User
                        objsubcommand(2) = objClassUser.PasswordEncrypted
                        objsubcommand(3) = "ResetModbusStats"
                        objAryParam(2) = objsubcommand
                    End If

                    ' A Nothing reply counts as failure. Otherwise slot 0 decides between
                    ' refreshing the form and showing slot 1 as the error.
                    Dim ReturnValues As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(objAryParam)))
                    If ReturnValues Is Nothing Then
                        MessageBox.Show("Could not reset Modbus Stats", "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                        Exit Sub


                    End If

                    If ReturnValues(0) = "Success" Then
                        GetProperties("")
                    Else
                        MessageBox.Show("Could not reset Modbus Stats" + vbCrLf + ReturnValues(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            Catch ex As Exception
                ' Any exception on either path marks the connection offline through SetAsOffline,
                ' without showing a message.
                SetAsOffline()

            End Try
        End If
    End Sub
End Class
