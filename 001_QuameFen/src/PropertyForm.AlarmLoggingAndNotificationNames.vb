' Fetches the configured names for alarm logging and for alarm notification from the selected
' network node and shows them in the form's list view. Each of the two methods follows one
' sequence: clear the view, check the service connection, build a "GetListViewNames" request for
' its config type, send it, decode the reply into m_GroupNames and pass the names as strings to
' SetItemsToList. m_LastSelectedWelreZoVersionBaseOrRemoteSCADA picks the wire format. From 300
' with UseProtobuf on, a layered protobuf request is sent, with further changes at 303 and 311;
' otherwise a nested Object array goes through SecureWelreZo. A non-empty
' m_RemoteSCADAHostNameSelected addresses the request to that remote host, which changes the
' packet header and how credentials are carried. Both methods write m_GroupNames and
' m_ListOfGroups and use the connection in m_OPCWCF, so the view shows the result of whichever ran
' last.
Imports System.IO
Imports System.Windows
Imports QuameFen.ABFunctions
Imports QuameFen.ModuleNetworkConnect
Imports ProtoBuf


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "View.ListView"

    ''' <summary>
    ''' Loads names for the "Alarm Logging" config type. The view and m_ListOfGroups are emptied
    ''' first, so they stay empty if the connection check, the request or the reply fails. Failures
    ''' inside the Try are shown in message boxes rather than rethrown.
    ''' </summary>
    Public Sub SecureGetAlarmDBNames()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        ' The connection is checked before the Try. A failed check shows a modal dialog centred on
        ' parentMainWindow and returns before any request is built.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim f As New FormServiceConnectError()
            f.Owner = parentMainWindow
            f.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            f.ShowDialog()
            Exit Sub
        End If
        Try
            Dim i As ClassUserAndPassword
            Dim j As ClassUserAndPassword
            ' Two credential pairs are read. The pair from GetUserAndPassword also depends on the
            ' remote host name and goes inside the config payload. The pair from
            ' GetNetworkUserAndPassword is passed to SecureFENREVELProtobuf with the packet.
            i = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            j = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim GotNames As Boolean
            GotNames = False
            ' Below 300, or with UseProtobuf off, the Else branch uses the Object-array protocol.
            ' From 300 a Config_Values is sent, and from 303 Config_Values_with_Encryption
            ' replaces it. From 311 the credentials are carried differently and the reply must be
            ' unpacked.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim Config_V2 As Config_Values_with_Encryption
                ' Only one of Config_V2 and Config is assigned. Every later step repeats the same
                ' >= 303 test, so it always uses the assigned one; changing the threshold in only
                ' some places would leave the used variable as Nothing.
                Dim Config As Config_Values
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Config_V2 = New Config_Values_with_Encryption
                    Config_V2.Version = 1
                    ' From 311, a local request puts no user name or password in the config body,
                    ' because ConfigPack carries them below. A remote request gets an empty user
                    ' name and the ComputeABAsString result in EncryptedPassword.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        Config_V2.UserName = i.User
                        Config_V2.EncryptedPassword = i.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Config_V2.UserName = ""
                            Config_V2.EncryptedPassword = ComputeABAsString(i.User, i.PasswordEncrypted)
                        End If
                    End If
                    Config_V2.ConvertPropertiesVersion = 2
                    Config_V2.FromConfigApp = True
                    Config_V2.ConfigType = "Alarm Logging"
                Else
                    Config = New Config_Values
                    Config.Version = 1
                    Config.UserName = i.User
                    Config.EncryptedPassword = i.PasswordEncrypted
                    Config.ConvertPropertiesVersion = 2
                    Config.FromConfigApp = True
                    Config.ConfigType = "Alarm Logging"
                End If
                ' The inner request names GetListViewNames. Its serialized bytes become the
                ' config's packed request, and the serialized config becomes the packet's data, so
                ' each layer must be serialized before the one that wraps it.
                Dim Config_Sub As New Config_Sub_Values
                Config_Sub.Version = 1
                Config_Sub.MethodName = "GetListViewNames"
                Dim TempValueMS As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(TempValueMS, Config_Sub)
                Dim PackedValueFromRequest() As Byte
                PackedValueFromRequest = TempValueMS.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Config_V2.SetPackedValueFromRequest(PackedValueFromRequest)
                Else
                    Config.PackedValueFromRequest = PackedValueFromRequest
                End If
                Dim ConfigMS As New MemoryStream
                Dim FinalByteArray() As Byte
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(ConfigMS, Config_V2)
                Else
                    Serializer.Serialize(Of Config_Values)(ConfigMS, Config)
                End If
                FinalByteArray = ConfigMS.ToArray

                Dim p_MS As New MemoryStream
                Dim p As New FENREVELPacket
                ' With a remote host the packet is V2, marked Remote_Request and addressed to
                ' m_RemoteSCADAHostNameSelected. Otherwise it is V1 with no host fields set.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    p.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    p.LDCMode = LDC_Handling_Modes.Remote_Request
                    p.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    p.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' At 311 with no remote host, the command is ConfigValuesWithLocalInstance and the
                ' config bytes are wrapped by ConfigPack keyed with BaseInstanceID. At 311 with a
                ' remote host the AndAlso fails, giving ConfigValuesWithEncrpt with unwrapped
                ' bytes. At 305 the command is ConfigValuesWithEncrpt, and at 300 it is
                ' ConfigValues.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    p.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    FinalByteArray = ConfigPack(ComputeABAsString(i.User, i.PasswordEncrypted), m_OPCWCF.BaseInstanceID, FinalByteArray)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    p.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    p.CommandNumber = FENREVELCommands.ConfigValues
                End If
                p.DataAsBytes = FinalByteArray
                Serializer.Serialize(Of FENREVELPacket)(p_MS, p)
                Dim p_ByteArray() As Byte
                p_ByteArray = p_MS.ToArray
                ' The final argument is True only when a remote host is selected. The reply comes
                ' back as raw bytes in Temp.
                Dim Temp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(p_ByteArray, j.User, j.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim NetworkError As Boolean = False
                ' The first unpack key is always the ComputeABAsString result. The second is that
                ' same value for a remote host and BaseInstanceID for a local one, matching the
                ' ConfigPack call used for local requests.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim UnPackKeyString As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        UnPackKeyString = ComputeABAsString(i.User, i.PasswordEncrypted)
                    Else
                        UnPackKeyString = m_OPCWCF.BaseInstanceID()
                    End If
                    ' A failed unpack shows a network error and sets NetworkError, which skips
                    ' parsing. GotNames stays False, so the list stays empty.
                    Try
                        Temp = ConfigUnPack(ComputeABAsString(i.User, i.PasswordEncrypted), UnPackKeyString, Temp)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Get Alarm Logging Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        NetworkError = True
                    End Try
                End If
                If Not NetworkError Then
                    Dim ms As New MemoryStream(Temp)

                    ' The reply type follows the same 303 threshold as the request.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim v2 As Config_Values_Result_with_Encryption
                        v2 = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms)
                        If v2.Success = True Then
                            Dim CopyOfNames() As String
                            ' The names are a protobuf-serialized String array inside the result's
                            ' packed response, so a second deserialization is needed.
                            Dim CopyOfNamesMS As New MemoryStream(v2.GetPackedValueFromResponse)
                            CopyOfNames = Serializer.Deserialize(Of String())(CopyOfNamesMS)
                            ' m_GroupNames is resized to the exact count. With zero names it
                            ' becomes an empty array, the loop does not run and SetItemsToList
                            ' receives an empty list.
                            ReDim m_GroupNames(CopyOfNames.Length - 1)
                            For Index As Integer = 0 To CopyOfNames.Length - 1
                                m_GroupNames(Index) = CopyOfNames(Index)
                            Next
                            GotNames = True
                        Else
                            ' With Success False, the reply's ErrorString is shown and GotNames
                            ' stays False.
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + v2.ErrorString, "Get Alarm Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim v1 As Config_Values_Result
                        v1 = Serializer.Deserialize(Of Config_Values_Result)(ms)
                        If v1.Success = True Then
                            Dim CopyOfNames() As String
                            Dim CopyOfNamesMS As New MemoryStream(v1.PackedValueFromResponse)
                            CopyOfNames = Serializer.Deserialize(Of String())(CopyOfNamesMS)
                            ReDim m_GroupNames(CopyOfNames.Length - 1)
                            For Index As Integer = 0 To CopyOfNames.Length - 1
                                m_GroupNames(Index) = CopyOfNames(Index)
                            Next
                            GotNames = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + v1.ErrorString, "Get Alarm Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else

                ' Old code below:
                Dim obj() As Object
                ' A remote request has six slots: 2, 1, the host name, an empty string, the
                ' command name and the config array. A local request has three: 1, the command
                ' name and the config array.
                Dim p(2) As Object
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim p(5)
                    p(0) = 2
                    p(1) = 1
                    p(2) = m_RemoteSCADAHostNameSelected
                    p(3) = ""
                    p(4) = "SecureConfigValues"
                    ' The config array holds, in order: version 1, the user, the encrypted
                    ' password, the config type, and the byte-converted two-slot sub-request that
                    ' names GetListViewNames.
                    Dim Config(4) As Object
                    Config(0) = 1
                    Config(1) = i.User
                    Config(2) = i.PasswordEncrypted
                    Config(3) = "Alarm Logging"
                    Dim Values(1) As Object
                    Values(0) = 1
                    Values(1) = "GetListViewNames"
                    Config(4) = ClassByteConvert.ToByte(Values)
                    p(5) = Config
                Else
                    ReDim p(2)
                    p(0) = 1
                    p(1) = "SecureConfigValues"
                    Dim Config(4) As Object
                    Config(0) = 1
                    Config(1) = i.User
                    Config(2) = i.PasswordEncrypted
                    Config(3) = "Alarm Logging"
                    Dim Values(1) As Object
                    Values(0) = 1
                    Values(1) = "GetListViewNames"
                    Config(4) = ClassByteConvert.ToByte(Values)
                    p(2) = Config
                End If
                ' The reply is an Object array. Slot 0 holds the status text, and slot 1 holds
                ' either the names or the error message.
                obj = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(p)))

                If obj(0).ToString = "Success" Then
                    ' CType throws if slot 1 is not an Object array, and the outer Catch reports
                    ' that exception.
                    m_GroupNames = CType(obj(1), Object())
                    GotNames = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + obj(1).ToString, "Get Alarm Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            ' Each name is converted with ToString. A Nothing element would throw and be reported
            ' by the outer Catch.
            If GotNames Then
                SetItemsToList(Array.ConvertAll(Of Object, String)(m_GroupNames, Function(o As Object) o.ToString))
            End If

        Catch ex As Exception
            ' The title identifies which list failed to load. The view stays cleared if the
            ' failure happened before SetItemsToList.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + ex.Message, "Get Alarm Logging Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same request sequence as SecureGetAlarmDBNames, but with the "Alarm
    ''' Notification" config type and its own message titles. Any change to the wire format must be
    ''' made in both methods.
    ''' </summary>
    Public Sub SecureGetAlarmNotificationNames()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        ' A failed check shows the dialog and returns before any credentials are read.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim f As New FormServiceConnectError()
            f.Owner = parentMainWindow
            f.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            f.ShowDialog()
            Exit Sub
        End If
        Try
            Dim i As ClassUserAndPassword
            Dim j As ClassUserAndPassword
            ' Both pairs are read before the version split. The Object-array path uses only the
            ' first pair.
            i = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            j = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim GotNames As Boolean
            GotNames = False
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim Config_V2 As Config_Values_with_Encryption
                Dim Config As Config_Values
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Config_V2 = New Config_Values_with_Encryption
                    Config_V2.Version = 1
                    ' At 311 on a local node, UserName and EncryptedPassword are left unset here.
                    ' At 311 with a remote host, UserName is empty and EncryptedPassword holds the
                    ' ComputeABAsString result.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        Config_V2.UserName = i.User
                        Config_V2.EncryptedPassword = i.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Config_V2.UserName = ""
                            Config_V2.EncryptedPassword = ComputeABAsString(i.User, i.PasswordEncrypted)
                        End If
                    End If
                    Config_V2.ConvertPropertiesVersion = 2
                    Config_V2.FromConfigApp = True
                    Config_V2.ConfigType = "Alarm Notification"
                Else
                    Config = New Config_Values
                    Config.Version = 1
                    Config.UserName = i.User
                    Config.EncryptedPassword = i.PasswordEncrypted
                    Config.ConvertPropertiesVersion = 2
                    Config.FromConfigApp = True
                    Config.ConfigType = "Alarm Notification"
                End If
                ' The sub-request bytes are built once and stored in whichever config object
                ' exists, chosen by the same 303 test.
                Dim Config_Sub As New Config_Sub_Values
                Config_Sub.Version = 1
                Config_Sub.MethodName = "GetListViewNames"
                Dim TempValueMS As New MemoryStream
                Serializer.Serialize(Of Config_Sub_Values)(TempValueMS, Config_Sub)
                Dim PackedValueFromRequest() As Byte
                PackedValueFromRequest = TempValueMS.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Config_V2.SetPackedValueFromRequest(PackedValueFromRequest)
                Else
                    Config.PackedValueFromRequest = PackedValueFromRequest
                End If
                Dim ConfigMS As New MemoryStream
                Dim FinalByteArray() As Byte
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    Serializer.Serialize(Of Config_Values_with_Encryption)(ConfigMS, Config_V2)
                Else
                    Serializer.Serialize(Of Config_Values)(ConfigMS, Config)
                End If
                FinalByteArray = ConfigMS.ToArray

                ' A remote host gets V2 with Remote_Request and the host name. A local node gets
                ' V1.
                Dim p_MS As New MemoryStream
                Dim p As New FENREVELPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    p.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    p.LDCMode = LDC_Handling_Modes.Remote_Request
                    p.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    p.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' Only a local request at 311 or later is wrapped by ConfigPack. A remote request
                ' at 311 uses ConfigValuesWithEncrpt and relies on the value placed in
                ' EncryptedPassword.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    p.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
                    FinalByteArray = ConfigPack(ComputeABAsString(i.User, i.PasswordEncrypted), m_OPCWCF.BaseInstanceID, FinalByteArray)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    p.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
                Else
                    p.CommandNumber = FENREVELCommands.ConfigValues
                End If
                p.DataAsBytes = FinalByteArray
                Serializer.Serialize(Of FENREVELPacket)(p_MS, p)
                Dim p_ByteArray() As Byte
                p_ByteArray = p_MS.ToArray
                Dim Temp() As Byte = m_OPCWCF.SecureFENREVELProtobuf(p_ByteArray, j.User, j.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim NetworkError As Boolean = False
                ' At 311 or later, Temp is replaced by the unpacked bytes. Below 311 it is
                ' deserialized as received.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim UnPackKeyString As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        UnPackKeyString = ComputeABAsString(i.User, i.PasswordEncrypted)
                    Else
                        UnPackKeyString = m_OPCWCF.BaseInstanceID()
                    End If
                    ' An unpack failure is shown with an Information icon, unlike the Error icon
                    ' used for other failures.
                    Try
                        Temp = ConfigUnPack(ComputeABAsString(i.User, i.PasswordEncrypted), UnPackKeyString, Temp)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Get Alarm Notification Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        NetworkError = True
                    End Try
                End If
                If Not NetworkError Then
                    Dim ms As New MemoryStream(Temp)

                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim v2 As Config_Values_Result_with_Encryption
                        v2 = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms)
                        If v2.Success = True Then
                            Dim CopyOfNames() As String
                            Dim CopyOfNamesMS As New MemoryStream(v2.GetPackedValueFromResponse)
                            CopyOfNames = Serializer.Deserialize(Of String())(CopyOfNamesMS)
                            ReDim m_GroupNames(CopyOfNames.Length - 1)
                            For Index As Integer = 0 To CopyOfNames.Length - 1
                                m_GroupNames(Index) = CopyOfNames(Index)
                            Next
                            GotNames = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + v2.ErrorString, "Get Alarm Notification Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim v1 As Config_Values_Result
                        v1 = Serializer.Deserialize(Of Config_Values_Result)(ms)
                        ' Below 303 the names are read from the PackedValueFromResponse property
                        ' rather than the GetPackedValueFromResponse method.
                        If v1.Success = True Then
                            Dim CopyOfNames() As String
                            Dim CopyOfNamesMS As New MemoryStream(v1.PackedValueFromResponse)
                            CopyOfNames = Serializer.Deserialize(Of String())(CopyOfNamesMS)
                            ReDim m_GroupNames(CopyOfNames.Length - 1)
                            For Index As Integer = 0 To CopyOfNames.Length - 1
                                m_GroupNames(Index) = CopyOfNames(Index)
                            Next
                            GotNames = True
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + v1.ErrorString, "Get Alarm Notification Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
            Else
                ' Older protocol. The slot order and sizes must match what SecureWelreZo
                ' expects for a local or a remote host.
                Dim obj() As Object
                ' A remote request grows to six slots, with the host at slot 2 and the command at
                ' slot 4. A local request keeps three slots, with the command at slot 1.
                Dim p(2) As Object
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim p(5)
                    p(0) = 2
                    p(1) = 1
                    p(2) = m_RemoteSCADAHostNameSelected
                    p(3) = ""
                    p(4) = "SecureConfigValues"
                    Dim Config(4) As Object
                    Config(0) = 1
                    Config(1) = i.User
                    Config(2) = i.PasswordEncrypted
                    ' This slot is the only one that differs from the logging request.
                    Config(3) = "Alarm Notification"
                    Dim Values(1) As Object
                    Values(0) = 1
                    Values(1) = "GetListViewNames"
                    Config(4) = ClassByteConvert.ToByte(Values)
                    p(5) = Config
                Else
                    ReDim p(2)
                    p(0) = 1
                    p(1) = "SecureConfigValues"
                    Dim Config(4) As Object
                    Config(0) = 1
                    Config(1) = i.User
                    Config(2) = i.PasswordEncrypted
                    Config(3) = "Alarm Notification"
                    Dim Values(1) As Object
                    Values(0) = 1
                    Values(1) = "GetListViewNames"
                    Config(4) = ClassByteConvert.ToByte(Values)
                    p(2) = Config
                End If
                ' The array is converted to bytes, sent through SecureWelreZo, and converted back
                ' to an Object array.
                obj = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(p)))

                ' The status is compared as text. Any other value treats slot 1 as an error
                ' message.
                If obj(0).ToString = "Success" Then
                    m_GroupNames = CType(obj(1), Object())
                    GotNames = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + obj(1).ToString, "Get Alarm Notification Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            If GotNames Then
                ' Each name is converted with ToString before SetItemsToList fills the view.
                SetItemsToList(Array.ConvertAll(Of Object, String)(m_GroupNames, Function(o As Object) o.ToString))
            End If
        Catch ex As Exception
            ' The view stays cleared if the failure happened before SetItemsToList.
            Xceed.Wpf.Toolkit.MessageBox.Show("Error: " + ex.Message, "Get Alarm Notification Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
