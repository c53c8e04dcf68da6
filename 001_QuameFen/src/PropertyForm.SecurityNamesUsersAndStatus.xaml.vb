' Reads either the security group names or the user names from the service on the selected network
' node, shows them in the form's list, and offers a connection-checked entry point for reading
' system status. Both list methods follow one path. They check the connection with
' GetWelreZoService, gather two credential sets, and build a request whose layout depends on
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf. They then send it,
' decode the reply into m_GroupNames and pass its strings to SetItemsToList. They differ only in
' the config type sent and the message box captions, and m_RemoteSCADAHostNameSelected decides
' whether a request is routed to a remote host.
Option Explicit On
Option Infer Off
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports Xceed.Wpf.Toolkit
Imports Newtonsoft.Json
Imports ScrollViewer = System.Windows.Controls.ScrollViewer
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Security"


    ''' <summary>
    ''' Produces the list of security names through a nested request: a sub-request naming
    ''' GetListViewNames is serialized, packed inside a config message of type "Security", and that
    ''' message is wrapped in a FENREVELPacket before being sent.
    ''' </summary>
    Public Sub SecureGetSecurityNames()
        ' Clearing happens before the connection check, so the list is left empty whenever the
        ' connection, the request or the decoding fails.
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        ' When no connection can be made, a modal error dialog owned by parentMainWindow is shown
        ' and the method returns without touching m_GroupNames.
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim FSCE As New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner}
            FSCE.ShowDialog()
            Exit Sub
        End If
        Try
            'Get user name and password for operation
            Dim OASUP As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim FENREVELNetworkUP As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' This flag stays False on every error path, so the list is only refilled after a
            ' successful read.
            Dim namesRead As Boolean = False

            ' The protobuf path needs both a version of at least 300 and UseProtobuf; for example,
            ' version 299, or any version with UseProtobuf off, uses the object-array path further
            ' down.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim v As Config_Values
                Dim vv As Config_Values_with_Encryption
                ' Only one of v and vv is created, and every later branch tests the same 303
                ' threshold, so the object that is filled, serialized and packed is always the one
                ' created here.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    vv = New Config_Values_with_Encryption
                    vv.Version = 1
                    ' Below 311 the plain user and encrypted password go into the message. At 311
                    ' or above with a remote host, UserName is empty and EncryptedPassword carries
                    ' the ComputeABAsString result. At 311 or above without a remote host, both
                    ' stay unset and the credentials take part in ConfigPack instead.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        vv.UserName = OASUP.User
                        vv.EncryptedPassword = OASUP.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            vv.UserName = ""
                            vv.EncryptedPassword = ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted)
                        End If
                    End If
                    vv.ConvertPropertiesVersion = 2
                    vv.FromConfigApp = True
                    vv.ConfigType = "Security"
                Else
                    v = New Config_Values
                    v.Version = 1
                    v.UserName = OASUP.User
                    v.EncryptedPassword = OASUP.PasswordEncrypted
                    v.ConvertPropertiesVersion = 2
                    v.FromConfigApp = True
                    v.ConfigType = "Security"
                End If

                ' The inner sub-request only names the method to run; its serialized bytes become
                ' the packed request value of the outer config message.
                Dim vs As New Config_Sub_Values
                vs.Version = 1
                vs.MethodName = "GetListViewNames"
                Dim ms0 As New MemoryStream
                ProtoBuf.Serializer.Serialize(ms0, vs)
                Dim buf As Byte() = ms0.ToArray
                ' The encrypted message type takes its bytes through SetPackedValueFromRequest,
                ' while the older type exposes a plain property.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    vv.SetPackedValueFromRequest(buf)
                Else
                    v.PackedValueFromRequest = buf
                End If

                Dim ms As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ProtoBuf.Serializer.Serialize(ms, vv)
                Else
                    ProtoBuf.Serializer.Serialize(ms, v)
                End If

                Dim data As Byte() = ms.ToArray

                Dim ms2 As New MemoryStream
                Dim P1 As New FENREVELPacket
                ' With a remote host the packet is marked for remote-host handling and carries the
                ' host name; otherwise it uses the main plugin version.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    P1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    P1.LDCMode = LDC_Handling_Modes.Remote_Request
                    P1.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    P1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' The command number and wrapping follow version and routing. Version 311 without
                ' a remote host gives 1384 with the data passed through ConfigPack. Version 311
                ' with a remote host falls through to 384 with the data left as is. Version 305
                ' gives 384, and version 301 gives 65.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    P1.CommandNumber = 1384
                    data = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), data)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    P1.CommandNumber = 384
                Else
                    P1.CommandNumber = 65
                End If
                P1.DataAsBytes = data

                ProtoBuf.Serializer.Serialize(ms2, P1)
                Dim data2 As Byte() = ms2.ToArray

                ' The last argument is True exactly when a remote host is selected.
                Dim resBuf As Byte() = m_OPCWCF.SecureFENREVELProtobuf(data2, FENREVELNetworkUP.User, FENREVELNetworkUP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                Dim unpackFailed As Boolean = False
                ' At 311 or above every reply is unpacked, including remote ones even though their
                ' request was not packed. The second key argument is the computed credential
                ' string for a remote host, or BaseInstanceID for a local one, matching the
                ' ConfigPack call above.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim tmpID As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        tmpID = ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted)
                    Else
                        tmpID = m_OPCWCF.BaseInstanceID()
                    End If
                    ' An unpack failure is reported as "Network Error" and sets unpackFailed,
                    ' which skips decoding; the outer Catch is not reached for this case.
                    Try
                        resBuf = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted), tmpID, resBuf)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Security Names", MessageBoxButton.OK, MessageBoxImage.Information)
                        unpackFailed = True
                    End Try
                End If
                If Not unpackFailed Then
                    Dim ms3 As New MemoryStream(resBuf)
                    ' The reply type is chosen by the same 303 threshold as the request type.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim V1 As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms3)
                        If V1.Success Then
                            ' The reply's packed value is itself a serialized string array, which
                            ' is copied into m_GroupNames at its exact length; with zero names,
                            ' ReDim to -1 gives an empty array and the list stays empty.
                            Dim SV As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(V1.GetPackedValueFromResponse))
                            ReDim m_GroupNames(SV.Length - 1)
                            For i As Integer = 0 To SV.Length - 1
                                m_GroupNames(i) = SV(i)
                            Next
                            namesRead = True
                        Else
                            MessageBox.Show("Error: " & V1.ErrorString, "Get Security Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim V1 As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ms3)
                        If V1.Success Then
                            Dim SV As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(V1.PackedValueFromResponse))
                            ReDim m_GroupNames(SV.Length - 1)
                            For i As Integer = 0 To SV.Length - 1
                                m_GroupNames(i) = SV(i)
                            Next
                            namesRead = True
                        Else
                            MessageBox.Show("Error: " & V1.ErrorString, "Get Security Names", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If

                    End If
                End If
            Else
                ' The non-protobuf message is an object array. The remote form prefixes 2, 1, the
                ' host name and an empty string before the method name, and the local form starts
                ' with 1. The inner array holds 1, the credentials, the config type and the
                ' serialized GetListViewNames sub-call.
                Dim ValuesForClient(2) As Object
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ValuesForClient = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", New Object() {1, OASUP.User, OASUP.PasswordEncrypted, "Security", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}}
                Else
                    ValuesForClient = New Object() {1, "SecureConfigValues", New Object() {1, OASUP.User, OASUP.PasswordEncrypted, "Security", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}}
                End If

                Dim ReceivedValue() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ValuesForClient)))
                ' Element 0 of the reply is compared with "Success"; element 1 then holds either
                ' the names or the error text.
                If ReceivedValue(0).ToString = "Success" Then
                    m_GroupNames = ReceivedValue(1)
                    namesRead = True
                Else
                    MessageBox.Show("Error: " & ReceivedValue(1).ToString, "Get Security Names", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            If namesRead Then
                ' Every name is turned into a string with ToString, so a Nothing entry would raise
                ' an exception that the outer Catch reports.
                SetItemsToList(Array.ConvertAll(Of Object, String)(m_GroupNames, Function(o) o.ToString()))
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Get Security Names", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same request and reply path as SecureGetSecurityNames but asks for config type
    ''' "Users". It also writes m_GroupNames, so whichever of the two methods ran last decides its
    ''' contents, and any change to the request layout needs making in both methods.
    ''' </summary>
    Public Sub SecureGetUsers()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        ' The connection check comes after clearing, so a failed connection still leaves an empty
        ' list.
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim FSCE As New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner}
            FSCE.ShowDialog()
            Exit Sub
        End If
        Try
            'Get user name and password for operation
            Dim OASUP As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim FENREVELNetworkUP As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

            Dim namesRead As Boolean = False

            ' The thresholds match the security names method: at least 300 with UseProtobuf for
            ' protobuf, 303 for the encrypted message, and 311 for the packed form.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim v As Config_Values
                Dim vv As Config_Values_with_Encryption
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    vv = New Config_Values_with_Encryption
                    vv.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        vv.UserName = OASUP.User
                        vv.EncryptedPassword = OASUP.PasswordEncrypted
                    Else
                        ' At 311 or above with no remote host, the credentials are left out of the
                        ' message and used in ConfigPack instead.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            vv.UserName = ""
                            vv.EncryptedPassword = ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted)
                        End If
                    End If
                    vv.ConvertPropertiesVersion = 2
                    vv.FromConfigApp = True
                    ' The config type is the only field that differs from the security names
                    ' request.
                    vv.ConfigType = "Users"
                Else
                    v = New Config_Values
                    v.Version = 1
                    v.UserName = OASUP.User
                    v.EncryptedPassword = OASUP.PasswordEncrypted
                    v.ConvertPropertiesVersion = 2
                    v.FromConfigApp = True
                    v.ConfigType = "Users"
                End If

                Dim vs As New Config_Sub_Values
                vs.Version = 1
                ' The method name is the same as for security names; the config type alone selects
                ' users.
                vs.MethodName = "GetListViewNames"
                Dim ms0 As New MemoryStream
                ProtoBuf.Serializer.Serialize(ms0, vs)
                Dim buf As Byte() = ms0.ToArray
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    vv.SetPackedValueFromRequest(buf)
                Else
                    v.PackedValueFromRequest = buf
                End If

                Dim ms As New MemoryStream
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    ProtoBuf.Serializer.Serialize(ms, vv)
                Else
                    ProtoBuf.Serializer.Serialize(ms, v)
                End If

                Dim data As Byte() = ms.ToArray

                Dim ms2 As New MemoryStream
                Dim P1 As New FENREVELPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    P1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    P1.LDCMode = LDC_Handling_Modes.Remote_Request
                    P1.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    P1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' For example, version 311 with a remote host skips ConfigPack and sends command
                ' 384.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    P1.CommandNumber = 1384
                    data = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), data)
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                    P1.CommandNumber = 384
                Else
                    P1.CommandNumber = 65
                End If
                P1.DataAsBytes = data

                ProtoBuf.Serializer.Serialize(ms2, P1)
                Dim data2 As Byte() = ms2.ToArray

                Dim resBuf As Byte() = m_OPCWCF.SecureFENREVELProtobuf(data2, FENREVELNetworkUP.User, FENREVELNetworkUP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim unpackFailed As Boolean = False
                ' The unpack key pair must match the packing rule: a remote host uses the computed
                ' credential string twice, while local use pairs it with BaseInstanceID.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim tmpID As String = ""
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        tmpID = ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted)
                    Else
                        tmpID = m_OPCWCF.BaseInstanceID()
                    End If
                    Try
                        resBuf = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(OASUP.User, OASUP.PasswordEncrypted), tmpID, resBuf)
                    Catch ex As Exception
                        MessageBox.Show("Network Error", "Get Users", MessageBoxButton.OK, MessageBoxImage.Information)
                        unpackFailed = True
                    End Try
                End If

                If Not unpackFailed Then
                    Dim ms3 As New MemoryStream(resBuf)
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                        Dim V1 As Config_Values_Result_with_Encryption = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms3)
                        If V1.Success Then
                            ' A reply with zero users yields an empty m_GroupNames and an empty
                            ' list while still counting as a successful read.
                            Dim SV As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(V1.GetPackedValueFromResponse))
                            ReDim m_GroupNames(SV.Length - 1)
                            For i As Integer = 0 To SV.Length - 1
                                m_GroupNames(i) = SV(i)
                            Next
                            namesRead = True
                        Else
                            MessageBox.Show("Error: " & V1.ErrorString, "Get Users", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        Dim V1 As Config_Values_Result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ms3)
                        If V1.Success Then
                            Dim SV As String() = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(V1.PackedValueFromResponse))
                            ReDim m_GroupNames(SV.Length - 1)
                            For i As Integer = 0 To SV.Length - 1
                                m_GroupNames(i) = SV(i)
                            Next
                            namesRead = True
                        Else
                            MessageBox.Show("Error: " & V1.ErrorString, "Get Users", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If

                    End If
                End If
            Else
                Dim ValuesForClient(2) As Object
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' This is the same object-array layout as the security request, with "Users"
                    ' as the config type.
                    ValuesForClient = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", New Object() {1, OASUP.User, OASUP.PasswordEncrypted, "Users", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}}
                Else
                    ValuesForClient = New Object() {1, "SecureConfigValues", New Object() {1, OASUP.User, OASUP.PasswordEncrypted, "Users", ClassByteConvert.ToByte(New Object() {1, "GetListViewNames"})}}
                End If

                Dim ReceivedValue() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ValuesForClient)))
                If ReceivedValue(0).ToString = "Success" Then
                    ' m_GroupNames takes the reply element as it is, so its items must allow
                    ' ToString for the list conversion below.
                    m_GroupNames = ReceivedValue(1)
                    namesRead = True
                Else
                    MessageBox.Show("Error: " & ReceivedValue(1).ToString, "Get Users", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
            If namesRead Then
                ' The list is filled only after a successful read, whatever path produced the
                ' names.
                SetItemsToList(Array.ConvertAll(Of Object, String)(m_GroupNames, Function(o) o.ToString()))
            End If
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Get Users", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the connection and then defers to GetProperties; unlike the two list methods, it
    ''' leaves both the list and m_ListOfGroups as they are.
    ''' </summary>
    Public Sub SecureGetSystemStatus()

        ' On failure the same modal error dialog is shown and GetProperties is not called.
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim FSCE As New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner}
            FSCE.ShowDialog()
            Exit Sub
        End If

        GetProperties("")
    End Sub


#End Region

End Class
