' Reads the server's Options properties to find the default configuration path and the
' load-on-startup flag. If either differs from the local file, it asks the user and writes both
' values back. Requests are sent either as layered protobuf messages in a FENREVELPacket through
' SecureFENREVELProtobuf, or as nested object arrays through SecureWelreZo, chosen by
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf. When
' m_RemoteSCADAHostNameSelected is non-empty, every request is addressed to that host. AddTag
' picks the target group from the last selected tag or the tree selection, shows dlgAddTag, checks
' the name against periods, "JSON-" and existing keys in m_TagTreeViewItems, and passes it to
' ServiceAddTag. DOTRACE is False in both Debug and Release builds.
#If DEBUG Then
#Const DOTRACE = False
#End If

#If (Not DEBUG) Then
#Const DOTRACE = False
#End If
Imports System.CodeDom
Imports System.IO
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports MahApps.Metro.Controls.Dialogs
Imports Microsoft.Win32
Imports FENREVEL_DriverLibrary
Imports QuameFen.ModuleNetworkConnect
Imports System.Windows.Forms.TabControl
Imports System.Windows.Controls.Primitives
Imports QuameFen.ModuleTraceLogger
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports QuameFen.OPCUAConfiguration
Imports QuameFen.ModuleGroupedBy
Imports System.Net.NetworkInformation
Imports QRCoder
Imports QRCoderNS = QRCoder
Imports QuameFen.ModuleWindowsServiceManager

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    '*****************AutoBuildTree code*****************************************************************

    '***********************************************************************************
    '***** Begin of check for default configuration file
    Private Sub CheckDefaultConfiguration(ByVal LoadName As String, ByVal ConfigName As String, ByVal localFilePath As String)

        ' Below 128 the whole routine does nothing: no query, no prompt and no message.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Dim uapConfig As ClassUserAndPassword

            ' Two credential pairs are in play. The per-host pair from GetUserAndPassword goes
            ' inside the request payload, either directly or through ComputeABAsString. The
            ' network pair on the next line is only handed to the transport call.
            uapConfig = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            'For security, must use the network user name and password to query for default loading configuration file
            Dim uapNetwork As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' Any exception that the inner handlers do not catch ends up in the catch at the
            ' bottom, which calls SetAsOffline. This includes a protobuf deserialization failure
            ' on the reply. In that case the user sees no error box for this operation.
            Try
                'Get properties from option first to find default configuration path, SecureWelreZo(bytebuffer), where bytebuffer is byte buffer of (object)new() with fields
                '(int)1, (string)username, (string)encrypted password, (string)configtype, (object)SecureSubValues of (int)1, (string)methodname GetProperties, (byte[])serialized parameters)
                Dim configtype As String = "Options"
                Dim properties As List(Of ClassProperty) = New List(Of ClassProperty)()
                ' If the reply holds neither name, these defaults stay in place. A LoadDefault of
                ' False on its own is enough to trigger the prompt further down.
                Dim ConfigPath As String = ""
                Dim LoadDefault As Boolean = False

                ' Both conditions are required for the protobuf path. For example, version 300
                ' with UseProtobuf False still uses the object-array request in the Else branch.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim configValues As New Config_Values()
                    configValues.Version = 1
                    ' Where the credentials go depends on the version. Below 311, the plain user
                    ' and encrypted password fill the fields. At 311 and above with a remote host,
                    ' UserName is empty and EncryptedPassword holds the ComputeABAsString result.
                    ' At 311 and above locally, both fields are left unset, and the credentials
                    ' are passed to ConfigPack instead.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                        configValues.UserName = uapConfig.User
                        configValues.EncryptedPassword = uapConfig.PasswordEncrypted
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            configValues.UserName = ""
                            configValues.EncryptedPassword = ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted)
                        End If
                    End If
                    ' The read request sets ConvertPropertiesVersion to 2, while the SetProperties
                    ' request below sets 1. The reply to this read is decoded as a
                    ' FENREVEL_Property array.
                    configValues.ConvertPropertiesVersion = 2
                    configValues.FromConfigApp = True
                    configValues.ConfigType = configtype
                    Dim configSubValues = New Config_Sub_Values()
                    configSubValues.Version = 1
                    ' GetProperties carries no PackedValueFromRequest, so the innermost layer
                    ' holds only the version and the method name.
                    configSubValues.MethodName = "GetProperties"
                    ' The layers must be built from the inside out. Config_Sub_Values is
                    ' serialized into Config_Values.PackedValueFromRequest, and that is serialized
                    ' into FENREVELPacket.DataAsBytes. Serializing an outer layer before its inner
                    ' bytes are set would send an empty inner request.
                    Dim Stream1 As MemoryStream = New MemoryStream()
                    ProtoBuf.Serializer.Serialize(Of Config_Sub_Values)(Stream1, configSubValues)
                    Dim configSubValuesProtobuf As Byte() = Stream1.ToArray()
                    configValues.PackedValueFromRequest = configSubValuesProtobuf
                    Dim Stream As MemoryStream = New MemoryStream()
                    ProtoBuf.Serializer.Serialize(Of Config_Values)(Stream, configValues)
                    Dim configValuesProtobuf As Byte() = Stream.ToArray()
                    Dim StreamFENREVELPacket As MemoryStream = New MemoryStream()
                    Dim FENREVELPacket As New FENREVELPacket
                    ' A remote host gives a V2 packet with LDC remote-request mode and the host
                    ' name. Without a remote host the packet is V1 and no LDC fields are set.
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 1065 and ConfigPack are used only for version 311 or above with no
                    ' remote host. Every other case sends command 65 with the unwrapped bytes. For
                    ' example, version 320 with a remote host sends command 65 without ConfigPack,
                    ' yet its reply is still unpacked, because the unpack test below checks only
                    ' the version.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "") Then
                        FENREVELPacket.CommandNumber = 1065
                        configValuesProtobuf = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), configValuesProtobuf)
                    Else
                        FENREVELPacket.CommandNumber = 65
                    End If
                    FENREVELPacket.DataAsBytes = configValuesProtobuf
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(StreamFENREVELPacket, FENREVELPacket)
                    Dim configPacketBytes As Byte() = StreamFENREVELPacket.ToArray()
                    ' The final argument is True exactly when a remote host is selected. It is
                    ' computed the same way in the write request below.
                    Dim responseMessageBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(configPacketBytes, uapNetwork.User, uapNetwork.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected = "", False, True))
                    ' The second argument to ConfigUnPack mirrors the request. Locally it is the
                    ' BaseInstanceID that went into ConfigPack. Remotely it is the
                    ' ComputeABAsString value that went into EncryptedPassword.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                        Dim CompPW = ""
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            CompPW = ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted)
                        Else
                            CompPW = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            responseMessageBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted), CompPW, responseMessageBytes)
                        Catch ex As Exception
                            ' On an unpack failure, m_UpdateValueTimer is re-enabled before
                            ' leaving, as it also is when the result reports failure just below.
                            Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Error setting default configuration file.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                            m_UpdateValueTimer.Enabled = True
                            Exit Sub
                        End Try
                    End If
                    ' A reply that is not a valid Config_Values_Result throws here and reaches the
                    ' outer catch, which calls SetAsOffline.
                    Dim configValuesResultResult = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(New MemoryStream(responseMessageBytes))
                    If Not configValuesResultResult.Success Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error " + configValuesResultResult.ErrorString, "Error setting default configuration file.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub
                    End If
                    ' PackedValueFromResponse is itself a protobuf-encoded FENREVEL_Property
                    ' array. Names and unwrapped values are copied into parallel arrays so the
                    ' matching loop has the same shape as in the object-array path.
                    Dim PropertyArray As FENREVEL_Property() = ProtoBuf.Serializer.Deserialize(Of FENREVEL_Property())(New MemoryStream(configValuesResultResult.PackedValueFromResponse))
                    Dim AttrStrings(PropertyArray.Length - 1) As String
                    Dim AttrObjects(PropertyArray.Length - 1) As Object
                    ' An empty property array gives zero-length arrays and both loops are skipped.
                    ' ConfigPath then stays empty and LoadDefault stays False, so the user is
                    ' prompted.
                    For i As Integer = 0 To PropertyArray.Length - 1
                        AttrStrings(i) = PropertyArray(i).Name
                        AttrObjects(i) = PropertyArray(i).FENREVELValue.GetValue
                    Next
                    ' Each entry is compared with both ConfigName and LoadName, and if a name
                    ' appears twice the last match wins. The assignments convert from Object at
                    ' run time, so a value of the wrong type throws. That exception is caught by
                    ' the handler, which leaves the routine with no prompt and no message.
                    For i As Integer = 0 To (AttrStrings.GetLength(0) - 1)
                        Try
                            If (AttrStrings(i) = ConfigName) Then
                                ConfigPath = AttrObjects(i)
                            End If
                            If (AttrStrings(i) = LoadName) Then
                                LoadDefault = AttrObjects(i)
                            End If
                        Catch
                            Exit Sub
                        End Try
                    Next
                Else
                    Dim outObjs As Object()
                    ' The object-array request is wrapped in one of two layouts. Locally it is {1,
                    ' "SecureConfigValues", inner}. For a remote host it is {2, 1, host, "",
                    ' "SecureConfigValues", inner}. In both cases, inner is {1, user, encrypted
                    ' password, configtype, bytes of {1, "GetProperties", ""}}.
                    Dim inputs(2) As Object
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        ' ReDim without Preserve replaces the three-element array with a fresh
                        ' six-element one before it is filled.
                        ReDim inputs(5)
                        inputs(0) = 2
                        inputs(1) = 1
                        inputs(2) = m_RemoteSCADAHostNameSelected
                        inputs(3) = ""
                        inputs(4) = "SecureConfigValues"

                        Dim innerInputs As Object()
                        ReDim innerInputs(4)
                        innerInputs(0) = 1
                        innerInputs(1) = uapConfig.User
                        innerInputs(2) = uapConfig.PasswordEncrypted
                        innerInputs(3) = configtype
                        Dim subInputs(2) As Object
                        subInputs(0) = 1
                        subInputs(1) = "GetProperties"
                        subInputs(2) = ""
                        innerInputs(4) = ClassByteConvert.ToByte(subInputs)

                        ' At 265 and above, the inner array grows to six entries with 2 in the
                        ' last slot. Preserve keeps the five entries already set.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                            ReDim Preserve innerInputs(5)
                            innerInputs(5) = 2
                        End If
                        inputs(5) = innerInputs
                    Else
                        ReDim inputs(2)
                        inputs(0) = 1
                        inputs(1) = "SecureConfigValues"

                        Dim innerInputs As Object()
                        ReDim innerInputs(4)
                        innerInputs(0) = 1
                        innerInputs(1) = uapConfig.User
                        innerInputs(2) = uapConfig.PasswordEncrypted
                        innerInputs(3) = configtype
                        Dim subInputs(2) As Object
                        subInputs(0) = 1
                        subInputs(1) = "GetProperties"
                        subInputs(2) = ""
                        innerInputs(4) = ClassByteConvert.ToByte(subInputs)

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 265 Then
                            ReDim Preserve innerInputs(5)
                            '5.6.5262 uses function(2, GetProperties) else uses function(index, Value)
                            innerInputs(5) = 2
                        End If
                        inputs(2) = innerInputs
                    End If
                    Try
                        ' The whole nested array is turned into bytes by ClassByteConvert.ToByte,
                        ' sent, and the reply bytes are turned back into an object array. A
                        ' transport or conversion exception shows a message and ends the routine.
                        outObjs = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(inputs)))
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error setting default configuration file.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        Exit Sub
                    End Try
                    If (outObjs Is Nothing) Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error setting default configuration file.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        Exit Sub
                    End If
                    ' Element 0 of the reply is a status string, and when it is not "Success",
                    ' element 1 is shown as the error text.
                    If outObjs(0).ToString <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error " + outObjs(1).ToString, "Error setting default configuration file.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        Exit Sub
                    End If
                    If outObjs(0).ToString = "Success" Then
                        ' Element 1 of a successful reply is an array whose positions 0 and 4 hold
                        ' the names and the values. These are matched by index, so the values
                        ' array must be at least as long as the names array, or the handler exits
                        ' silently.
                        Dim outObjsOutArray As Object() = outObjs(1)
                        Dim AttrStrings() As String = outObjsOutArray(0)  ' these are the attribute names
                        Dim AttrObjects() As Object = outObjsOutArray(4)  ' these are the attribute values (as system types)
                        For i As Integer = 0 To (AttrStrings.GetLength(0) - 1)
                            Try
                                If (AttrStrings(i) = ConfigName) Then
                                    ConfigPath = AttrObjects(i)
                                End If
                                If (AttrStrings(i) = LoadName) Then
                                    LoadDefault = AttrObjects(i)
                                End If
                            Catch
                                Exit Sub
                            End Try
                        Next
                    End If
                End If

                ' The prompt appears when the path differs or the load flag is off. For example,
                ' with the server path equal to localFilePath but LoadDefault False, the user is
                ' still asked. Only a matching path with LoadDefault True skips the question.
                If ConfigPath <> localFilePath Or LoadDefault = False Then
                    Dim result As System.Windows.MessageBoxResult
                    result = Xceed.Wpf.Toolkit.MessageBox.Show("Set " + localFilePath + " as default configuration to load on startup?", "Change Default Configuration File", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
                    ' Answering No leaves the server settings unchanged and shows nothing further.
                    If (result.Equals(System.Windows.MessageBoxResult.Yes)) Then
                        ' The write uses the same selection rule and the same credential placement
                        ' as the read above, so both requests go over the same path.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                            Dim configValues As New Config_Values()
                            configValues.Version = 1
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                                configValues.UserName = uapConfig.User
                                configValues.EncryptedPassword = uapConfig.PasswordEncrypted
                            Else
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    configValues.UserName = ""
                                    configValues.EncryptedPassword = ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted)
                                End If
                            End If
                            configValues.ConvertPropertiesVersion = 1
                            configValues.FromConfigApp = True
                            configValues.ConfigType = "Options"
                            Dim configSubValues = New Config_Sub_Values()
                            configSubValues.Version = 1
                            configSubValues.MethodName = "SetProperties"
                            ' SetProperties sends two items, LoadName set to True and ConfigName
                            ' set to localFilePath, with an empty Name. ItemNames and
                            ' FENREVELValues must keep the same order because they are paired by
                            ' index.
                            Dim cfgSetProperties As Config_SetProperties = New Config_SetProperties()
                            cfgSetProperties.Name = ""
                            Dim PropertyNames(1) As String
                            Dim AttrObjects(1) As Object
                            PropertyNames(0) = LoadName
                            AttrObjects(0) = True
                            PropertyNames(1) = ConfigName
                            AttrObjects(1) = localFilePath
                            cfgSetProperties.ItemNames = PropertyNames
                            ' Each value is wrapped in a FENREVEL_Value, so FENREVELValues lines up
                            ' by index with ItemNames.
                            Dim AllValues(AttrObjects.Length - 1) As FENREVEL_Value
                            For i As Integer = 0 To (AttrObjects.Length - 1)
                                Dim AttrValue As FENREVEL_Value = New FENREVEL_Value(AttrObjects(i))
                                AllValues(i) = AttrValue
                            Next
                            cfgSetProperties.FENREVELValues = AllValues

                            ' The write adds one more layer than the read. Config_SetProperties
                            ' bytes go into Config_Sub_Values, which goes into Config_Values,
                            ' which goes into the packet. Each layer is serialized only after its
                            ' inner bytes are assigned.
                            Dim Stream1 As MemoryStream = New MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Config_SetProperties)(Stream1, cfgSetProperties)
                            Dim cfgSetPropertiesPackedValue As Byte() = Stream1.ToArray()
                            configSubValues.PackedValueFromRequest = cfgSetPropertiesPackedValue

                            Dim Stream2 As MemoryStream = New MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Config_Sub_Values)(Stream2, configSubValues)
                            Dim configSubValuesProtobuf As Byte() = Stream2.ToArray()
                            configValues.PackedValueFromRequest = configSubValuesProtobuf

                            Dim Stream As MemoryStream = New MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Config_Values)(Stream, configValues)
                            Dim configValuesProtobuf As Byte() = Stream.ToArray()
                            Dim StreamFENREVELPacket As MemoryStream = New MemoryStream()
                            Dim FENREVELPacket As New FENREVELPacket
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "") Then
                                FENREVELPacket.CommandNumber = 1065
                                configValuesProtobuf = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), configValuesProtobuf)
                            Else
                                FENREVELPacket.CommandNumber = 65
                            End If
                            FENREVELPacket.DataAsBytes = configValuesProtobuf
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(StreamFENREVELPacket, FENREVELPacket)
                            Dim configPacketBytes As Byte() = StreamFENREVELPacket.ToArray()
                            Dim responseMessageBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(configPacketBytes, uapNetwork.User, uapNetwork.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected = "", False, True))
                            ' ExitMethod lets an unpack failure skip decoding the reply. The
                            ' routine then runs on to its normal end instead of leaving early.
                            Dim ExitMethod As Boolean = False
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                                Dim CompPW = ""
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    CompPW = ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted)
                                Else
                                    CompPW = m_OPCWCF.BaseInstanceID
                                End If
                                Try
                                    responseMessageBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(uapConfig.User, uapConfig.PasswordEncrypted), CompPW, responseMessageBytes)
                                Catch ex As Exception
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Error setting default configuration file.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                                    ExitMethod = True
                                End Try
                            End If
                            If Not ExitMethod Then
                                Dim configValuesResultResult = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(New MemoryStream(responseMessageBytes))
                                ' Only failure is reported; a successful write produces no
                                ' confirmation.
                                If Not configValuesResultResult.Success Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Error " + configValuesResultResult.ErrorString, "Error setting default configuration file", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                                End If
                            End If
                        Else
                            ' The outer layout is the same as in the read request. In this write,
                            ' however, the inner array always has five entries and never gets the
                            ' sixth version entry.
                            Dim inputs(2) As Object
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                ReDim inputs(5)
                                inputs(0) = 2
                                inputs(1) = 1
                                inputs(2) = m_RemoteSCADAHostNameSelected
                                inputs(3) = ""
                                inputs(4) = "SecureConfigValues"
                            Else
                                inputs(0) = 1
                                inputs(1) = "SecureConfigValues"
                            End If
                            Dim innerInputs As Object()
                            ReDim innerInputs(4)
                            innerInputs(0) = 1
                            innerInputs(1) = uapConfig.User
                            innerInputs(2) = uapConfig.PasswordEncrypted
                            innerInputs(3) = "Options"
                            Dim subInputs(2) As Object
                            subInputs(0) = 1
                            subInputs(1) = "SetProperties"
                            ' propParms is {"", names, values}, the same name, ItemNames and
                            ' values triple that Config_SetProperties carries in the protobuf
                            ' path.
                            Dim propParms = New Object(2) {}
                            Dim PropertyNames(1) As String
                            Dim AttrObjects(1) As Object
                            propParms(0) = ""
                            PropertyNames(0) = LoadName
                            AttrObjects(0) = True
                            PropertyNames(1) = ConfigName
                            AttrObjects(1) = localFilePath
                            propParms(1) = PropertyNames
                            propParms(2) = AttrObjects
                            subInputs(2) = propParms

                            innerInputs(4) = ClassByteConvert.ToByte(subInputs)
                            ' The inner array always goes into the last slot of whichever outer
                            ' layout was chosen: index 5 for a remote host, index 2 locally.
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                inputs(5) = innerInputs
                            Else
                                inputs(2) = innerInputs
                            End If
                            Dim outObjs As Object() = Nothing
                            Try
                                ' After an exception here, outObjs keeps its initial Nothing, so
                                ' the check below handles the failure and ends the routine.
                                outObjs = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(inputs)))
                            Catch ex As Exception
                                Xceed.Wpf.Toolkit.MessageBox.Show("Could not set default configuration file." & vbCrLf & "Use Configure-Options to set default path", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                            End Try
                            If (outObjs Is Nothing) Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Could not set default configuration file." & vbCrLf & "Use Configure-Options to set default path", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                                Exit Sub
                            End If
                            If outObjs(0).ToString <> "Success" Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Error " + outObjs(1).ToString, "Error setting default configuration file", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any unhandled failure in either the read or the write marks the connection
                ' offline and skips the rest.
                SetAsOffline()
                Exit Sub
            End Try
        End If

    End Sub
    '***** End of check for default configuration file
    '**********************************************************
    'Purpose: Routine to add a tag to the current group
    '**********************************************************
    Private Sub AddTag()
        ' Step1 records how far the routine got, and its value is printed in the error box if an
        ' exception occurs. Some values are set more than once (1 and 15), and 2 and 11 are never
        ' set.
        Dim Step1 As Integer = 0
        Try
            Dim AddTagForm As dlgAddTag = New dlgAddTag()
            Dim SubGroup As Boolean
            Step1 = 1
            Dim TVItem As System.Windows.Controls.ContentControl
            Dim TVItem2 As TreeViewItem

            Dim GroupParentName As String = ""
            Dim HasTreeViewItemAndGroup As Boolean = False
            Dim IsParentGroup As Boolean = False
            SubGroup = False
            ' A remembered tag name in m_TreeViewLastSelectedTag takes precedence over the tree
            ' selection. If that name is not a key in m_TagTreeViewItems, TVItem stays Nothing and
            ' the parent is taken from TV.SelectedItem instead.
            If (m_TreeViewLastSelectedTag <> "") Then
                SubGroup = True
                If m_TagTreeViewItems.ContainsKey(m_TreeViewLastSelectedTag) Then
                    TVItem = m_TagTreeViewItems(m_TreeViewLastSelectedTag)
                End If
            Else
                ' With no remembered tag and no selection, the user must confirm adding at the
                ' root. If confirmed, the branch below is skipped, and HasTreeViewItemAndGroup
                ' stays False, which sends the name down the root path.
                If TV.SelectedItem Is Nothing Then
                    Dim result2 As System.Windows.MessageBoxResult
                    result2 = Xceed.Wpf.Toolkit.MessageBox.Show("No Group selected. Add Tag to Root?", "Add Tag", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
                    If (result2.Equals(System.Windows.MessageBoxResult.Yes) = False) Then
                        Exit Sub
                    End If
                End If
            End If
            If (SubGroup = True OrElse Not TV.SelectedItem Is Nothing) Then
                Step1 = 1
                ' A header ToolTip of "Group" means the selected item is itself a group, so the
                ' new tag goes directly into it.
                If SubGroup = False AndAlso TV.SelectedItem.Header.ToolTip = "Group" Then
                    Step1 = 3
                    GroupParentName = TV.SelectedItem.Tag
                    ' The root prefix is stripped so the group name matches the keys used below.
                    ' For example, with m_RootNameGroup "Root", the Tag "Root.Pumps" becomes
                    ' "Pumps". A Tag without the "Root." prefix is kept whole.
                    GroupParentName = If(GroupParentName.StartsWith(m_RootNameGroup + ".", StringComparison.Ordinal), GroupParentName.Substring(m_RootNameGroup.Length + 1), GroupParentName)
                    AddTagForm.Title = "Add Tag to " + GroupParentName
                    ' HasTreeViewItemAndGroup True with IsParentGroup False marks the case where
                    ' the selected item is the target group.
                    HasTreeViewItemAndGroup = True

                    'updated 5.713; cannot have p.L-1
                ElseIf SubGroup = False AndAlso TV.SelectedItem.Header.ToolTip = m_RootNameGroup Then
                    ' The selected item is the root node itself, so the tag is added at the root
                    ' with no confirmation prompt.
                    Step1 = 4
                    AddTagForm.Title = "Add Tag to Root Node"
                    HasTreeViewItemAndGroup = False
                    'updated 5.715; cannot have p.L-1
                Else
                    ' A tag is selected, or a remembered tag exists, so the target group is that
                    ' item's parent. The remembered item is preferred over the tree selection.
                    Step1 = 5
                    If Not (TVItem Is Nothing) Then
                        TVItem2 = TVItem.Parent
                    ElseIf Not TV.SelectedItem Is Nothing Then
                        TVItem2 = TV.SelectedItem.Parent
                    End If
                    ' With no parent item, the user must confirm adding at the root; answering No
                    ' cancels.
                    If TVItem2 Is Nothing Then
                        '//////////////////////////////////
                        'Nothing selected in tag treeview, so add to root
                        '//////////////////////////////////
                        Step1 = 6
                        Dim result2 As System.Windows.MessageBoxResult
                        result2 = Xceed.Wpf.Toolkit.MessageBox.Show("No Group selected. Add Tag to Root?", "Add Tag", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
                        If (result2.Equals(System.Windows.MessageBoxResult.Yes) = False) Then
                            Exit Sub
                        End If
                    Else
                        Step1 = 7
                        ' The parent is a group, so the new tag becomes a sibling of the selected
                        ' item. The same root-prefix stripping is applied.
                        If TVItem2.Header.ToolTip = "Group" Then
                            '/////////////////////////////////////////////////
                            'Some tag or group within a parent group was selected in the tag treeview, so add it to the parent group
                            '/////////////////////////////////////////////////
                            Step1 = 8
                            Dim GPN As String = TVItem2.Tag
                            GPN = If(GPN.StartsWith(m_RootNameGroup + ".", StringComparison.Ordinal), GPN.Substring(m_RootNameGroup.Length + 1), GPN)
                            GroupParentName = GPN
                            AddTagForm.Title = "Add Tag to " + GPN
                            HasTreeViewItemAndGroup = True
                            ' IsParentGroup marks the sibling case. Both group branches below
                            ' still perform the same duplicate check and the same ServiceAddTag
                            ' call.
                            IsParentGroup = True

                        ElseIf TVItem2.Header.ToolTip = m_RootNameGroup Then
                            'root level node selected in treeview, so add it to the root of the tag browser tree
                            'updated 5.715; cannot have p.L-1
                            Step1 = 9
                            ' The parent is the root node, so the tag goes to the root without a
                            ' prompt.
                            AddTagForm.Title = "Add Tag to Root Node"
                            HasTreeViewItemAndGroup = False
                        Else
                            '/////////////////////////////////////////////////
                            'Unknown; nothing clicked on in list, must be root, so add to root
                            '/////////////////////////////////////////////////
                            Step1 = 10
                            ' The parent is neither a group nor the root, so the user must confirm
                            ' adding at the root.
                            Dim result2 As System.Windows.MessageBoxResult
                            result2 = Xceed.Wpf.Toolkit.MessageBox.Show("No Group selected. Add Tag to Root?", "Add Tag", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
                            If (result2.Equals(System.Windows.MessageBoxResult.Yes) = False) Then
                                Exit Sub
                            End If
                        End If
                    End If

                End If
            End If
            Step1 = 12
            '//////////////////////////////////////////////////////////////////////
            AddTagForm.label.Content = "Tag Name"
            Step1 = 13
            ' ShowDialog returns a nullable Boolean. Cancelling or closing the dialog gives False,
            ' and nothing is added.
            If (AddTagForm.ShowDialog.Value = True) Then
                Step1 = 14
                '//////////////////////////////////
                'With the tag and group names, check if the tag name already exists in the current node. 
                'Otherwise add the tag to the current node in the treeview.
                '//////////////////////////////////
                Dim newTagName As String = AddTagForm.tbTag.Text
                ' Only trailing spaces are removed. For example, "Temp  " becomes "Temp", while
                ' leading spaces stay, and an empty name is not rejected here.
                newTagName = newTagName.TrimEnd(" "c)
                ' A period would clash with the group-dot-tag form of the m_TagTreeViewItems keys,
                ' so names containing one are refused.
                If newTagName.Contains(".") Then
                    Step1 = 15
                    Xceed.Wpf.Toolkit.MessageBox.Show("Tag name cannot contain a period.  First add group, then add the tag to the group.", "Cannot add Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    Exit Sub
                End If
                ' The test matches "JSON-" anywhere in the name and is case-sensitive, so "json-"
                ' is allowed.
                If newTagName.Contains("JSON-") Then
                    Step1 = 15
                    Xceed.Wpf.Toolkit.MessageBox.Show("Tag name cannot contain the phrase JSON-.", "Cannot add Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    Exit Sub
                End If
                ' For a group target, the duplicate key is the stripped group name, a period and
                ' the tag name. For example, group "Pumps" and name "Temp" give "Pumps.Temp".
                If (HasTreeViewItemAndGroup = True) Then
                    Step1 = 16
                    If IsParentGroup = True Then
                        'updated 5.715
                        Step1 = 17
                        If Not m_TagTreeViewItems.ContainsKey(GroupParentName + "." + newTagName) Then
                            Step1 = 18
                            ' ServiceAddTag returns False on failure, and the routine then ends
                            ' without further action.
                            If ServiceAddTag(GroupParentName, newTagName, False) = False Then Exit Sub
                        Else
                            Step1 = 19
                            Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                            Exit Sub
                        End If

                    Else
                        'updated 5.715
                        Step1 = 20
                        Step1 = 21
                        If Not m_TagTreeViewItems.ContainsKey(GroupParentName + "." + newTagName) Then
                            Step1 = 22
                            If ServiceAddTag(GroupParentName, newTagName, False) = False Then Exit Sub
                        Else
                            Step1 = 23
                            Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If
                Else
                    'updated 5.715
                    Step1 = 24
                    ' At the root, the duplicate check uses the bare tag name as the key.
                    If m_TagTreeViewItems.ContainsKey(newTagName) Then
                        Step1 = 25
                        Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        Exit Sub
                    End If
                    Step1 = 26
                    ' An empty group name tells ServiceAddTag to add at the root. Its result is
                    ' not checked because nothing follows.
                    ServiceAddTag("", newTagName, False)

                End If
            End If
        Catch ex As Exception
            ' The message shows the last Step1 value and the exception text, so the branch that
            ' failed can be located.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Step: " + Step1.ToString + vbCrLf + ex.Message, "Error Adding Tag", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try

    End Sub

End Class
