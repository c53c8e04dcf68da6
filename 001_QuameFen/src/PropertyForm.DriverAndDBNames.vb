' Fills the list view LV with names read from the connected service: driver names through
' SecureGetDriverInterfaceNamesAndTypes, and data logging group names through SecureGetDBNames,
' which also keeps them in m_GroupNames. Both methods take the same path. They clear LV and
' m_ListOfGroups, make sure the service is reachable with GetWelreZoService, and read the property
' and network credentials. They then pick a request format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf(), and pass the names to
' SetItemsToList only when the reply reports success. SelectGroupItem can afterwards mark the LV
' item whose Tag matches a name.
Imports System.Collections.Generic
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.IO.Ports
Imports QRCoder
Imports System.Drawing.Imaging
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    'Drivers ----------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Holds the group names from the last successful SecureGetDBNames. It is not reset when a
    ''' fetch starts, so after a failure it still holds the previous names.
    ''' </summary>
    Private m_GroupNames As Object()

    ''' <summary>
    ''' Builds a "GetListViewNames" request for the "Drivers" configuration and shows the returned
    ''' names in LV. Protobuf is used for version 300 and up, encrypted envelopes from 303, and
    ''' ConfigPack/ConfigUnPack from 311. Below 300, or when UseProtobuf() is False, object arrays
    ''' are sent through SecureWelreZo instead.
    ''' </summary>
    Public Sub SecureGetDriverInterfaceNamesAndTypes()
        'We have to remove all items that can be dropped
        LV.Items.Clear()
        ' The group list is reset together with LV, so neither keeps entries from an earlier node
        ' or call.
        m_ListOfGroups.Clear()
        'Before we do anything, we need to try to connect to the WelreZo Interface
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            ' The connection error dialog is modal and centred on parentMainWindow. After it
            ' closes the method exits, and LV stays empty because it was already cleared.
            Dim oMSg As New FormServiceConnectError
            oMSg.Owner = Me.parentMainWindow
            oMSg.WindowStartupLocation = WindowStartupLocation.CenterOwner
            oMSg.ShowDialog()
            Exit Sub
        End If

        ' Result is filled only in the non-protobuf branch further down.
        Dim Result() As Object
        Try
            Dim UserProperty As ClassUserAndPassword = GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim UserNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            ' Starts as an empty array, so a successful reply with no DriverNames still passes a
            ' valid, empty list to SetItemsToList.
            Dim DriverNames() As String = {}
            Dim DriverNamesSuccess As Boolean = False

            ' And is not short-circuiting, so UseProtobuf() is called even when the version is
            ' below 300. The protobuf path needs both conditions to be true.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then

                Dim ConfigFileValues As Config_Values = Nothing
                Dim ConfigFileValuesWithEncrytion As Config_Values_with_Encryption = Nothing

                ' From 303 the encrypted envelope type is used. Version 303 to 310 carries the
                ' plain user and encrypted password, as the older envelope does.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigFileValuesWithEncrytion = New Config_Values_with_Encryption
                    ConfigFileValuesWithEncrytion.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigFileValuesWithEncrytion.UserName = UserProperty.User
                        ConfigFileValuesWithEncrytion.EncryptedPassword = UserProperty.PasswordEncrypted
                    ElseIf Me.m_RemoteSCADAHostNameSelected <> "" Then
                        ConfigFileValuesWithEncrytion.UserName = ""
                        ConfigFileValuesWithEncrytion.EncryptedPassword = ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted)
                    End If
                    ' These fields are filled the same way in both envelope types. ConfigType
                    ' selects which configuration the server reads.
                    ConfigFileValuesWithEncrytion.ConvertPropertiesVersion = 2
                    ConfigFileValuesWithEncrytion.FromConfigApp = True
                    ConfigFileValuesWithEncrytion.ConfigType = "Drivers"
                Else
                    ConfigFileValues = New Config_Values
                    ConfigFileValues.Version = 1
                    ConfigFileValues.UserName = UserProperty.User
                    ConfigFileValues.EncryptedPassword = UserProperty.PasswordEncrypted
                    ConfigFileValues.ConvertPropertiesVersion = 2
                    ConfigFileValues.FromConfigApp = True
                    ConfigFileValues.ConfigType = "Drivers"
                End If

                ' The innermost message names the server method to run. It is serialized to bytes
                ' and nested in the envelope as its packed request value.
                Dim param As New Config_Sub_Values
                param.Version = 1
                param.MethodName = "GetListViewNames"
                Dim paramStream1 As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(paramStream1, param)
                Dim paramByte As Byte() = paramStream1.ToArray()

                ' This uses the same version test as the branch above, so exactly one of the two
                ' envelope objects exists here and the other is Nothing.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigFileValuesWithEncrytion.SetPackedValueFromRequest(paramByte)
                Else
                    ConfigFileValues.PackedValueFromRequest = paramByte
                End If

                ' The envelope is serialized with its own concrete type, because each type has its
                ' own protobuf layout.
                Dim outputStream2 As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(outputStream2, ConfigFileValuesWithEncrytion)
                Else
                    Serializer.Serialize(Of Config_Values)(outputStream2, ConfigFileValues)
                End If
                Dim paramByte2 As Byte() = outputStream2.ToArray()

                Dim outputStream3 As New MemoryStream()
                Dim NetworkRequest As New FENREVELPacket
                ' Choosing a remote host switches the packet to version 2 and marks it as a remote
                ' request addressed to LDCHost. Otherwise version 1 of the main plugin is used.
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    NetworkRequest.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    NetworkRequest.LDCMode = LDC_Handling_Modes.Remote_Request
                    NetworkRequest.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    NetworkRequest.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' The command is chosen by version and by target. For example, 311 on the local
                ' instance uses ConfigValuesWithLocalInstance with a packed payload. 311 to a
                ' remote host, or any version from 303 to 310, uses ConfigValuesWithEncrpt. 300 to
                ' 302 uses ConfigValues.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso Me.m_RemoteSCADAHostNameSelected = "" Then
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    ' For the local instance at 311 and up, the serialized envelope is wrapped by
                    ' ConfigPack, keyed by the AB string of the credentials and the base instance
                    ' ID.
                    paramByte2 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), paramByte2)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValues
                End If
                NetworkRequest.DataAsBytes = paramByte2

                Serializer.Serialize(Of FENREVELPacket)(outputStream3, NetworkRequest)
                Dim paramByte3 As Byte() = outputStream3.ToArray()

                ' The network credentials, not the property credentials, authenticate this call.
                ' The last argument is True only when a remote host is targeted.
                Dim ResultByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(paramByte3, UserNetwork.User, UserNetwork.PasswordEncrypted, (Me.m_RemoteSCADAHostNameSelected <> ""))
                Dim ResultError311 As Boolean = False
                ' At 311 and up every reply is unpacked. The second key matches the one used when
                ' packing: the base instance ID for the local instance, or the AB string again for
                ' a remote host.
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                    Dim ServerNameForPassword As String = ""
                    If (Me.m_RemoteSCADAHostNameSelected <> "") Then
                        ServerNameForPassword = ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted)
                    Else
                        ServerNameForPassword = m_OPCWCF.BaseInstanceID()
                    End If
                    Try
                        ResultByte = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted), ServerNameForPassword, ResultByte)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Driver Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        ResultError311 = True
                    End Try
                End If
                If Not ResultError311 Then
                    Dim inputStream4 As New MemoryStream(ResultByte)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        ' The 303+ result wrapper exposes its payload through
                        ' GetPackedValueFromResponse(), while the older wrapper exposes it as a
                        ' field. That payload holds a second protobuf message with the driver
                        ' names.
                        Dim ResultConfigFileValuesWithEncrytion As Config_Values_Result_with_Encryption = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(inputStream4)
                        If ResultConfigFileValuesWithEncrytion.Success Then

                            Dim DriversResult As Config_GetListViewNames_Drivers_Result = Serializer.Deserialize(Of Config_GetListViewNames_Drivers_Result)(New MemoryStream(ResultConfigFileValuesWithEncrytion.GetPackedValueFromResponse()))

                            ' A missing DriverNames array leaves DriverNames empty but still
                            ' counts as success. The names are copied one by one into an array
                            ' sized to match.
                            If DriversResult.DriverNames IsNot Nothing Then
                                ReDim DriverNames(DriversResult.DriverNames.Length - 1)
                                For i1 As Integer = 0 To DriversResult.DriverNames.Length - 1
                                    DriverNames(i1) = DriversResult.DriverNames(i1)
                                Next
                            End If
                            DriverNamesSuccess = True
                        Else
                            ' A server-side failure shows the server's ErrorString, and no names
                            ' are set.
                            MessageBox.Show("Error: " & ResultConfigFileValuesWithEncrytion.ErrorString, "Get Driver Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim ResultConfigFileValues As Config_Values_Result = Serializer.Deserialize(Of Config_Values_Result)(inputStream4)
                        If ResultConfigFileValues.Success Then

                            Dim DriversResult As Config_GetListViewNames_Drivers_Result = Serializer.Deserialize(Of Config_GetListViewNames_Drivers_Result)(New MemoryStream(ResultConfigFileValues.PackedValueFromResponse))

                            If DriversResult.DriverNames IsNot Nothing Then
                                ReDim DriverNames(DriversResult.DriverNames.Length - 1)
                                For i1 As Integer = 0 To DriversResult.DriverNames.Length - 1
                                    DriverNames(i1) = DriversResult.DriverNames(i1)
                                Next
                            End If
                            DriverNamesSuccess = True
                        Else
                            MessageBox.Show("Error: " & ResultConfigFileValues.ErrorString, "Get Driver Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                ' Legacy request as nested object arrays. The remote form is prefixed with 2, 1,
                ' the host name and an empty string before "SecureConfigValues". The local form is
                ' prefixed with 1. The inner array holds 1, the user, the encrypted password, the
                ' config type and the serialized sub-request {1, "GetListViewNames"}.
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    Result = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", New Object() {1, UserProperty.User, UserProperty.PasswordEncrypted, "Drivers", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}})))
                Else

                    Result = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureConfigValues", New Object() {1, UserProperty.User, UserProperty.PasswordEncrypted, "Drivers", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}})))
                End If
                ' On "Success", element 1 is an object array whose first item is the names array.
                ' Otherwise element 1 holds the error text.
                If Result(0).ToString() = "Success" Then
                    Dim innerResult As Object() = Result(1)


                    ' The names array is assigned directly, so it is not copied.
                    DriverNames = innerResult(0)
                    DriverNamesSuccess = True


                Else
                    MessageBox.Show("Error: " & Result(1).ToString, "Get Driver Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If


            ' On any failure SetItemsToList is skipped, and LV remains cleared from the start of
            ' the method.
            If DriverNamesSuccess Then
                SetItemsToList(DriverNames)
            End If

        Catch Exp As Exception
            ' Catches everything raised above, including deserialization and cast errors, and
            ' reports it under the title "Get Drivers".
            MessageBox.Show("Error: " & Exp.Message, "Get Drivers", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Compares each item's Tag with GroupName and selects the first match, then stops. If LV is
    ''' empty or no Tag matches, nothing happens. Tag is an Object, so the = comparison is
    ''' late-bound.
    ''' </summary>
    Private Sub SelectGroupItem(ByVal GroupName As String)
        If (Me.LV.Items.Count >= 1) Then
            Dim item As System.Windows.Controls.ListViewItem
            For Each item In Me.LV.Items
                If (item.Tag = GroupName) Then
                    item.IsSelected = True
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same request flow as the driver method, but with config type "Data Logging". Here the reply
    ''' payload is a plain string array, which is kept in m_GroupNames before it is shown in LV.
    ''' </summary>
    Public Sub SecureGetDBNames()
        'We have to remove all items that can be dropped
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        'Before we do anything, we need to try to connect to the WelreZo Interface
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim oMSg As New FormServiceConnectError
            oMSg.Owner = Me.parentMainWindow
            oMSg.WindowStartupLocation = WindowStartupLocation.CenterOwner
            oMSg.ShowDialog()
            Exit Sub
        End If


        Try
            Dim UserProperty As ClassUserAndPassword = GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)
            Dim UserNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)
            Dim GroupNamesSuccess As Boolean = False

            ' As in the driver method, And evaluates UseProtobuf() even below version 300.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then

                Dim ConfigFileValues As Config_Values = Nothing
                Dim ConfigFileValuesWithEncrytion As Config_Values_with_Encryption = Nothing

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigFileValuesWithEncrytion = New Config_Values_with_Encryption
                    ConfigFileValuesWithEncrytion.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ConfigFileValuesWithEncrytion.UserName = UserProperty.User
                        ConfigFileValuesWithEncrytion.EncryptedPassword = UserProperty.PasswordEncrypted
                    ElseIf Me.m_RemoteSCADAHostNameSelected <> "" Then
                        ConfigFileValuesWithEncrytion.UserName = ""
                        ConfigFileValuesWithEncrytion.EncryptedPassword = ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted)
                    End If
                    ConfigFileValuesWithEncrytion.ConvertPropertiesVersion = 2
                    ConfigFileValuesWithEncrytion.FromConfigApp = True
                    ' "Data Logging" makes the server return logging group names instead of driver
                    ' names.
                    ConfigFileValuesWithEncrytion.ConfigType = "Data Logging"

                Else
                    ConfigFileValues = New Config_Values
                    ConfigFileValues.Version = 1
                    ConfigFileValues.UserName = UserProperty.User
                    ConfigFileValues.EncryptedPassword = UserProperty.PasswordEncrypted
                    ConfigFileValues.ConvertPropertiesVersion = 2
                    ConfigFileValues.FromConfigApp = True
                    ConfigFileValues.ConfigType = "Data Logging"
                End If

                Dim param As New Config_Sub_Values
                param.Version = 1
                param.MethodName = "GetListViewNames"
                Dim paramStream1 As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(paramStream1, param)
                Dim paramByte As Byte() = paramStream1.ToArray()

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ConfigFileValuesWithEncrytion.SetPackedValueFromRequest(paramByte)
                Else
                    ConfigFileValues.PackedValueFromRequest = paramByte
                End If

                Dim outputStream2 As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(outputStream2, ConfigFileValuesWithEncrytion)
                Else
                    Serializer.Serialize(Of Config_Values)(outputStream2, ConfigFileValues)
                End If
                Dim paramByte2 As Byte() = outputStream2.ToArray()

                Dim outputStream3 As New MemoryStream()
                Dim NetworkRequest As New FENREVELPacket
                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    NetworkRequest.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    NetworkRequest.LDCMode = LDC_Handling_Modes.Remote_Request
                    NetworkRequest.LDCHost = Me.m_RemoteSCADAHostNameSelected
                Else
                    NetworkRequest.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Command selection and packing follow the same version and target rules as in the
                ' driver method.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso Me.m_RemoteSCADAHostNameSelected = "" Then
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    paramByte2 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), paramByte2)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    NetworkRequest.CommandNumber = FENREVELCommands.ConfigValues
                End If
                NetworkRequest.DataAsBytes = paramByte2

                Serializer.Serialize(Of FENREVELPacket)(outputStream3, NetworkRequest)
                Dim paramByte3 As Byte() = outputStream3.ToArray()

                Dim ResultByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(paramByte3, UserNetwork.User, UserNetwork.PasswordEncrypted, (Me.m_RemoteSCADAHostNameSelected <> ""))
                Dim ResultError311 As Boolean = False
                ' At 311 and up the reply is unpacked with the same key pair that was used for the
                ' request, and a failure stops parsing.
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                    Dim ServerNameForPassword As String = ""
                    If (Me.m_RemoteSCADAHostNameSelected <> "") Then
                        ServerNameForPassword = ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted)
                    Else
                        ServerNameForPassword = m_OPCWCF.BaseInstanceID()
                    End If
                    Try
                        ResultByte = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserProperty.User, UserProperty.PasswordEncrypted), ServerNameForPassword, ResultByte)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Data Logging Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        ResultError311 = True
                    End Try
                End If
                If Not ResultError311 Then
                    Dim inputStream4 As New MemoryStream(ResultByte)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim ResultConfigFileValuesWithEncrytion As Config_Values_Result_with_Encryption = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(inputStream4)
                        If ResultConfigFileValuesWithEncrytion.Success Then
                            ' Unlike the driver reply, the packed value is deserialized directly
                            ' as String() with no result wrapper.
                            Dim GroupNames As String() = Serializer.Deserialize(Of String())(New MemoryStream(ResultConfigFileValuesWithEncrytion.GetPackedValueFromResponse()))
                            'First, we need to dimension the m_Groupnames array
                            ReDim m_GroupNames(GroupNames.Length - 1)
                            For i1 As Integer = 0 To GroupNames.Length - 1
                                m_GroupNames(i1) = GroupNames(i1)
                            Next
                            ' m_GroupNames is only overwritten on success. A failed call leaves
                            ' the previous names in place.
                            GroupNamesSuccess = True
                        Else
                            MessageBox.Show("Error: " & ResultConfigFileValuesWithEncrytion.ErrorString, "Get Data Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim ResultConfigFileValues As Config_Values_Result = Serializer.Deserialize(Of Config_Values_Result)(inputStream4)
                        If ResultConfigFileValues.Success Then
                            ' Older protobuf wrapper: the payload is read from the
                            ' PackedValueFromResponse field.
                            Dim GroupNames As String() = Serializer.Deserialize(Of String())(New MemoryStream(ResultConfigFileValues.PackedValueFromResponse))
                            'First, we need to dimension the m_Groupnames array
                            ReDim m_GroupNames(GroupNames.Length - 1)
                            For i1 As Integer = 0 To GroupNames.Length - 1
                                m_GroupNames(i1) = GroupNames(i1)
                            Next
                            GroupNamesSuccess = True
                        Else
                            MessageBox.Show("Error: " & ResultConfigFileValues.ErrorString, "Get Data Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                Dim Result() As Object

                If Me.m_RemoteSCADAHostNameSelected <> "" Then
                    ' Legacy object-array request: the same layout as for drivers, with "Data
                    ' Logging" as the config type.
                    Result = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", New Object() {1, UserProperty.User, UserProperty.PasswordEncrypted, "Data Logging", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}})))
                Else

                    Result = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureConfigValues", New Object() {1, UserProperty.User, UserProperty.PasswordEncrypted, "Data Logging", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}})))
                End If
                If Result(0).ToString() = "Success" Then
                    ' Here element 1 itself is the group names array, one level shallower than in
                    ' the driver reply.
                    m_GroupNames = Result(1)
                    GroupNamesSuccess = True
                Else
                    MessageBox.Show("Error: " & Result(1).ToString, "Get Data Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If

            ' Every element is turned into a string with ToString before it is passed on, because
            ' m_GroupNames is an Object array. A Nothing element would throw and be reported by
            ' the Catch below.
            If GroupNamesSuccess Then
                'We need m_GroupNames to be an array of Objects)
                SetItemsToList(Array.ConvertAll(Of Object, String)(m_GroupNames, Function(o As Object) o.ToString()))
            End If


        Catch Exp As Exception
            ' Any exception is reported under the title "Get DB Names". LV stays cleared in that
            ' case.
            MessageBox.Show("Error: " & Exp.Message, "Get DB Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

End Class
