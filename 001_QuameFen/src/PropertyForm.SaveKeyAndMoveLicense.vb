' Saves a license key to the selected engine service or moves a license away from it, and shows
' version update messages. SaveKey checks the license code and key read from the form's controls.
' It then sends the key either as a nested protobuf packet through SecureFENREVELProtobuf or as an
' object-array call through SecureWelreZo. The route depends on the stored service version in
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, on UseProtobuf and on whether a remote host name
' is selected. Services below version 69 go to MoveLicense instead, which re-reads the version,
' fetches a kill code and shows the text to email. When a call to the service throws, SetAsOffline
' is called and the operation ends.
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceModel 'SOAP Faults
Imports System.ServiceProcess
Imports System.Windows

Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports ProtoBuf
Imports System.Net.Http
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


#Region "Attributes"


#End Region 'Attributes

#Region "License"

    ''' <summary>
    ''' Runs the full save sequence: confirmation, retry limit, input checks, the set-license
    ''' request, a license rescan, a refresh through GetProperties, and finally a status read that
    ''' fills RuntimeStatus and LicenseStatus.
    ''' </summary>
    Private Sub SaveKey()
        Dim LicenseCode As String = CType(m_controls("LicenseCode").Prop.PropValue, String)
        Dim LicenseKey As String = CType(m_controls("LicenseKey").Prop.PropValue, String)
        ' The control value is negated, so this local is True when the form's EnableDemoMode is
        ' False. Together with maintenance that has not expired, this means a working license is
        ' already present, so the user is asked before it is overwritten.
        Dim EnableDemoMode As Boolean = Not CType(m_controls("EnableDemoMode").Prop.PropValue, Boolean)
        Dim MaintenanceExpired As Boolean = CType(m_controls("MaintenanceExpired").Prop.PropValue, Boolean)
        Dim SerialNumberString As String
        Dim KeyString As String
        If EnableDemoMode And (Not MaintenanceExpired) Then
            Dim LicenseResult As MessageBoxResult = MessageBox.Show("Overwrite valid license", "Service Already Licensed", MessageBoxButton.YesNo, MessageBoxImage.Question)
            ' Any answer other than Yes, including closing the box, leaves without touching the
            ' retry counter.
            If Not LicenseResult.Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If

        ' The counter is tested before it is increased, so six attempts pass. Starting from 0,
        ' calls one to six see 0 through 5 and raise it to 6, and the seventh call is refused.
        ' Only reaching the reset after GetProperties sets it back to 0, so the early exits below
        ' still use up attempts.
        If LicenseTries > 5 Then
            MessageBox.Show("You have tried too many times to save a license", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        LicenseTries += 1

        ' In Visual Basic, comparing with "" is also True when the string is Nothing, so an unset
        ' control value is caught here as well.
        If LicenseCode = "" Then
            MessageBox.Show("License Code is not obtained", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Try
            ' Trim(" ") removes only leading and trailing space characters; tabs and line breaks
            ' are kept.
            SerialNumberString = LicenseCode.Trim(" ")
        Catch Exc As Exception
            MessageBox.Show("License Code is invalid, could not extract Serial Number.", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' For services below 69, the license code must be a plain whole number that fits in an
        ' Integer after taking its absolute value. For example, "-42" passes as 42. "1.5" fails in
        ' Convert.ToInt64. "3000000000" converts to Int64 but overflows the Integer assignment, so
        ' it lands in the Catch.
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 69) Then
            '69-Check End
            If Not IsNumeric(SerialNumberString) Then
                MessageBox.Show("License Code is invalid, older version using only numbers in License Code.", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim SerialNumber As Integer
            Try
                SerialNumber = Math.Abs(Convert.ToInt64(SerialNumberString))
            Catch exc As Exception
                MessageBox.Show("License Code is invalid, older version with error converting to number.", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        End If

        ' The same Nothing-or-empty rule as for the license code applies to the key.
        If LicenseKey = "" Then
            MessageBox.Show("License Key is not specified", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Try
            KeyString = LicenseKey.Trim(" ")
        Catch Exc As Exception
            MessageBox.Show("License Key is invalid", "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        Dim Keys() As String

        ' Services at version 69 or later get the key sent directly. Older ones go through
        ' MoveLicense in the Else branch.
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 69) Then
            ' Element 0 is replaced just below: 2 for services at 132 or later, 1 otherwise. The
            ' trimmed key travels as the last element. The array is reused unchanged by both the
            ' protobuf and the object-array routes.
            Dim paramList As Object() = {1, "LICENSE_APP_ID_PLACEHOLDER", KeyString}
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 132) Then
                paramList(0) = 2
            Else
                paramList(0) = 1
            End If

            ' These network credentials authenticate the transport call itself. SeqPassword below
            ' supplies the credentials placed inside the request.
            Dim Password As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' No request is built below version 128, so Keys stays Nothing and the IsNothing check
            ' after this block reports that the license could not be set.
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                Dim SeqPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try

                    ' The protobuf path needs both a service at version 300 or later and a proxy
                    ' that reports UseProtobuf. Every other service at 128 or later uses the
                    ' object-array SecureWelreZo call.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then


                        ' The inner message carries the credentials and the parameter list. It is
                        ' serialized separately and then embedded as the byte payload of an outer
                        ' OASPacket.
                        Dim SetOasValuesProtobuffMessage As Set_With_OAS_Values = New Set_With_OAS_Values
                        SetOasValuesProtobuffMessage.Version = 1

                        ' Before 311 the plain user name and stored encrypted password are sent.
                        ' From 311 on, a remote host gets a blank user name with the
                        ' ComputeABAsString value. A local service leaves both fields unset,
                        ' because its credentials are added by ConfigPack further down.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            SetOasValuesProtobuffMessage.UserName = SeqPassword.User
                            SetOasValuesProtobuffMessage.EncryptedPassword = SeqPassword.PasswordEncrypted
                        Else
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                SetOasValuesProtobuffMessage.UserName = ""
                                SetOasValuesProtobuffMessage.EncryptedPassword = ABFunctions.ComputeABAsString(SeqPassword.User, SeqPassword.PasswordEncrypted)
                            End If
                        End If


                        ' One OAS_Value is created per parameter, in the same order, so the
                        ' service receives three values.
                        ReDim SetOasValuesProtobuffMessage.FENREVELValues(paramList.Length - 1)
                        For i As Integer = 0 To paramList.Length - 1
                            SetOasValuesProtobuffMessage.FENREVELValues(i) = New OAS_Value(paramList(i))
                        Next
                        ' The inner message must be turned into bytes before the outer packet is
                        ' built, because the outer packet only holds raw bytes in DataAsBytes.
                        Dim stream As New MemoryStream()
                        Serializer.Serialize(Of Set_With_OAS_Values)(stream, SetOasValuesProtobuffMessage)
                        Dim ByteArray() As Byte = stream.ToArray()

                        Dim streamOASPacket As New MemoryStream()
                        Dim OasPacketData As OASPacket = New OASPacket()

                        ' Routing header: a selected remote host gets packet Version 2, LDCMode 1
                        ' and the host name in LDCHost; a local service gets Version 1. The same
                        ' header is built for every protobuf command in both methods.
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            OasPacketData.Version = 2
                            OasPacketData.LDCMode = 1
                            OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            OasPacketData.Version = 1
                        End If

                        ' Command choice: a local service at 311 or later gets 1312 with a wrapped
                        ' payload; every other case gets 312. For example, version 311 local gives
                        ' 1312, version 311 remote gives 312, and version 305 local gives 312.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                            If (m_RemoteSCADAHostNameSelected = "") Then
                                OasPacketData.CommandNumber = 1312
                                ' ConfigPack replaces ByteArray with a payload bound to the
                                ' computed credential string and the proxy's BaseInstanceID. This
                                ' must happen before DataAsBytes is assigned below, or the
                                ' unwrapped bytes would be sent.
                                ByteArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(SeqPassword.User, SeqPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), ByteArray)
                            Else
                                OasPacketData.CommandNumber = 312
                            End If
                        Else
                            OasPacketData.CommandNumber = 312
                        End If
                        OasPacketData.DataAsBytes = ByteArray
                        Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                        Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                        ' The final argument tells the proxy whether the call is routed to a
                        ' remote host. The transport credentials are passed apart from the packet.
                        Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        ' The reply is a protobuf string array. Element 0 is the status word and
                        ' element 1 is the message shown on failure.
                        Keys = Serializer.Deserialize(Of String())(New MemoryStream(ResponseOASPacketBytes))
                    Else
                        ' Legacy envelope: a remote call is {2, 1, host, "", method, args} and a
                        ' local call is {1, method, args}. The inner args carry the credentials,
                        ' the "LicenseInfo02" name and the same paramList.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim Keychain As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, SeqPassword.User, SeqPassword.PasswordEncrypted, "LicenseInfo02", paramList}})))
                            Keys = Keychain
                        Else
                            Dim Keychain As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, SeqPassword.User, SeqPassword.PasswordEncrypted, "LicenseInfo02", paramList}})))
                            Keys = Keychain
                        End If
                    End If
                Catch exc As Exception
                    ' No message is shown here. The form is put offline, and the retry counter
                    ' keeps the attempt it already counted.
                    SetAsOffline()
                    Exit Sub
                End Try

            End If

            If IsNothing(Keys) Then
                MessageBox.Show("Could not set license in " & OEM_Engine_Service, "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' A failed set shows the service's message but does not leave. The rescan, the
            ' GetProperties refresh and the reset of LicenseTries still run afterwards.
            If Keys(0) <> "Success" Then
                MessageBox.Show(Keys(1), "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            ' A rescan is requested from services at 128 or later. Protobuf command 358 goes
            ' without any payload, or the legacy ReScanLicense call is used. Either reply is
            ' discarded.
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim streamOASPacket As New MemoryStream()
                        Dim OasPacketData As OASPacket = New OASPacket()

                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            OasPacketData.Version = 2
                            OasPacketData.LDCMode = 1
                            OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            OasPacketData.Version = 1
                        End If

                        OasPacketData.CommandNumber = 358
                        Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                        Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                        Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim Keychain As Object = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "ReScanLicense", New Object() {1}}))
                        Else
                            Dim Keychain As Object = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "ReScanLicense", New Object() {1}}))
                        End If
                    End If
                Catch exc As Exception
                    SetAsOffline()
                    Exit Sub
                End Try
            End If
        Else
            ' For services below version 69, the save button starts the kill-and-move flow instead
            ' of sending the key.
            MoveLicense()
        End If

        ' The form is refreshed before the counter is reset, so a reset happens only after the set
        ' or move path finished without leaving early.
        GetProperties("")
        LicenseTries = 0
        Try
            ' Set to True whenever the protobuf status read is unavailable or unusable, which
            ' selects the legacy object-array call below.
            Dim GetLicenseStringThroughVersionRuntime As Boolean = False
            ' Command 319 has no payload; its reply carries the runtime flag and the license
            ' status text.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                Try

                    Dim streamOASPacket As New MemoryStream()
                    Dim OasPacketData As OASPacket = New OASPacket()

                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        OasPacketData.Version = 2
                        OasPacketData.LDCMode = 1
                        OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        OasPacketData.Version = 1
                    End If

                    OasPacketData.CommandNumber = 319
                    Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                    Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                    Dim Password As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                    Dim ResponseGetVersionRuntimeLicense As Version_Runtime_License = Serializer.Deserialize(Of Version_Runtime_License)(New MemoryStream(ResponseOASPacketBytes))
                    ' A reply whose Version is below 1, such as the protobuf default of 0, is
                    ' treated as unsupported, just like an exception, and the legacy call is used.
                    If ResponseGetVersionRuntimeLicense.Version < 1 Then
                        GetLicenseStringThroughVersionRuntime = True
                    Else
                        RuntimeStatus = ResponseGetVersionRuntimeLicense.Runtime
                        ' From here on KeyString holds the service's license status text rather
                        ' than the key the user entered; the prefix checks below test this text.
                        KeyString = ResponseGetVersionRuntimeLicense.LicenseString
                        LicenseStatus = KeyString
                    End If
                Catch ex As Exception
                    GetLicenseStringThroughVersionRuntime = True
                End Try


            Else
                GetLicenseStringThroughVersionRuntime = True
            End If

            ' The legacy reply is an object array in which index 1 is the runtime flag and index 2
            ' is the license status text. A failure here is caught by the outer Try and sets the
            ' form offline.
            If GetLicenseStringThroughVersionRuntime Then
                Dim Info As Object()
                If m_RemoteSCADAHostNameSelected <> "" Then
                    Info = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersionInRuntimeAndLicenseString", New Object() {1}})))
                Else
                    Info = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetVersionInRuntimeAndLicenseString", New Object() {1}})))
                End If

                RuntimeStatus = CType(Info(1), Boolean)
                KeyString = Info(2)
                LicenseStatus = KeyString
            End If
            ' Status texts beginning with either of these two prefixes are raised to the user as
            ' error dialogs. Any other status text is only stored in LicenseStatus.
            If KeyString.StartsWith("Software Maintenance") Then
                MessageBox.Show(KeyString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            If KeyString.StartsWith("Number of Tags") Then
                MessageBox.Show(KeyString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch Exc As Exception
            SetAsOffline()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the kill dialog and blocks the move when maintenance has expired. After two
    ''' confirmations it reads the service version again and asks the service for a kill code. It
    ''' then shows the text to email to support, requests a license rescan and refreshes the form.
    ''' </summary>
    Private Sub MoveLicense()

        Dim LicenseCode As String = CType(m_controls("LicenseCode").Prop.PropValue, String)
        Dim MaintenanceExpired As Boolean = CType(m_controls("MaintenanceExpired").Prop.PropValue, Boolean)

        Dim KilldlgKillLicense As dlgKillLicense = New dlgKillLicense
        KilldlgKillLicense.labelEmail.Content = "Email to " & OEM_Support_Email

        ' With expired maintenance no kill is attempted. The user is pointed to the key generation
        ' page, and SendDemoRequest runs before leaving.
        If MaintenanceExpired Then
            MessageBox.Show("Maintenance needs to be current to move a license.
Click Update Maintenance Button or visit the following.
" & OEM_License_Key_Generation_Web_Page, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            SendDemoRequest()
            Exit Sub
        End If

        ' In WPF, ShowDialog returns a nullable Boolean; False and Nothing both skip the whole
        ' kill flow.
        If KilldlgKillLicense.ShowDialog Then

            ' Transport credentials for every protobuf call in this method, including the rescan
            ' after the kill.
            Dim Password = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            If MessageBox.Show("Are you sure you wish to kill this license?", "Kill License", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

                Dim Keys() As String
                Dim KillCode As String
                Try
                    Try

                        Dim GetVersionThroughLicense As Boolean = False
                        ' The service version is read again here and stored in
                        ' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. Every version test
                        ' below depends on this live value rather than the cached one. Command 300
                        ' carries the integer 6 as payload, matching the GetVersion argument used
                        ' on the fallback path.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Try
                                Dim stream As New MemoryStream()
                                Serializer.Serialize(Of Integer)(stream, 6)
                                Dim ByteArray() As Byte = stream.ToArray()


                                Dim streamOASPacket As New MemoryStream()
                                Dim OasPacketData As OASPacket = New OASPacket()

                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    OasPacketData.Version = 2
                                    OasPacketData.LDCMode = 1
                                    OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    OasPacketData.Version = 1
                                End If
                                OasPacketData.CommandNumber = 300
                                OasPacketData.DataAsBytes = ByteArray
                                Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                                Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                                Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                                Dim ResponseVersionString As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(ResponseOASPacketBytes))
                                ' A FENREVELVersion below 1 in the reply, or any exception while
                                ' reading it, sends the code to the legacy GetVersion call
                                ' instead.
                                If ResponseVersionString.FENREVELVersion < 1 Then
                                    GetVersionThroughLicense = True
                                Else
                                    ' This field is shared with SaveKey, so the refreshed version
                                    ' also governs later saves, not only the branches of this
                                    ' method.
                                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = ResponseVersionString.FENREVELVersion
                                End If
                            Catch ex As Exception
                                GetVersionThroughLicense = True
                            End Try
                        Else
                            GetVersionThroughLicense = True
                        End If
                        If GetVersionThroughLicense Then
                            Dim jArguments(0) As Object
                            jArguments(0) = 6 'GetVersion
                            Dim readings() As Object
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                readings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", jArguments})))
                            Else
                                readings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetVersion", jArguments})))
                            End If
                            ' The legacy reply's first element becomes the stored version.
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = readings(0)
                        End If
                    Catch exc As Exception
                        ' A failure in the legacy fallback, unlike the protobuf attempt, puts the
                        ' form offline and ends the move.
                        SetAsOffline()
                        Exit Sub
                    End Try

                    ' This only shows a message and does not leave. A version below 53 is also
                    ' below 128, so no kill request is sent and the IsNothing check below then
                    ' shows its own error.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 53 Then
                        MessageBox.Show("Need to update " & OEM_Engine_Service & " to latest version to use Kill License feature", "Cannot Kill License", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                    ' The kill code is requested only from services at 128 or later; Keys stays
                    ' Nothing otherwise.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                        Dim SeqPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                                ' The credential fields follow the same version and host rules as
                                ' in SaveKey: plain before 311, blank user with the computed
                                ' string for a remote host from 311, and unset for a local service
                                ' from 311.
                                Dim VerUserPass As Ver_User_Pass = New Ver_User_Pass
                                VerUserPass.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    VerUserPass.UserName = SeqPassword.User
                                    VerUserPass.EncryptedPassword = SeqPassword.PasswordEncrypted
                                Else
                                    If (m_RemoteSCADAHostNameSelected <> "") Then
                                        VerUserPass.UserName = ""
                                        VerUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(SeqPassword.User, SeqPassword.PasswordEncrypted)
                                    End If
                                End If

                                Dim stream As New MemoryStream()
                                Serializer.Serialize(Of Ver_User_Pass)(stream, VerUserPass)
                                Dim ByteArray() As Byte = stream.ToArray()

                                Dim streamOASPacket As New MemoryStream()
                                Dim OasPacketData As OASPacket = New OASPacket()

                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    OasPacketData.Version = 2
                                    OasPacketData.LDCMode = 1
                                    OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    OasPacketData.Version = 1
                                End If

                                ' Command 313 is used at every protobuf version. Unlike the
                                ' set-license request, the payload is never wrapped with
                                ' ConfigPack.
                                OasPacketData.CommandNumber = 313
                                OasPacketData.DataAsBytes = ByteArray
                                Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                                Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                                Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                                ' As with the set reply, element 0 is the status and element 1 is
                                ' either the kill code or an error message.
                                Keys = Serializer.Deserialize(Of String())(New MemoryStream(ResponseOASPacketBytes))
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' The legacy route asks for the "KillLicense" object through
                                    ' SecureGetWelreZoObject, with the same remote and local
                                    ' envelopes as the other legacy calls.
                                    Dim KillKeychain As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject", New Object() {1, SeqPassword.User, SeqPassword.PasswordEncrypted, "KillLicense"}})))
                                    Keys = KillKeychain
                                Else
                                    Dim KillKeychain As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, SeqPassword.User, SeqPassword.PasswordEncrypted, "KillLicense"}})))
                                    Keys = KillKeychain
                                End If
                            End If
                        Catch exc As Exception
                            SetAsOffline()
                            Exit Sub
                        End Try

                    End If

                    If IsNothing(Keys) Then
                        MessageBox.Show("Could not obtain Kill Code information from " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    ' Only an exact "Success" in element 0 yields a kill code. Any other value
                    ' shows element 1 and stops before the support text is displayed.
                    If Keys(0).ToString = "Success" Then
                        KillCode = Keys(1)
                    Else
                        MessageBox.Show(Keys(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                Catch Exc As Exception
                    ' This outer handler catches anything thrown while reading the version check
                    ' result or the reply array. It reports the failure before putting the form
                    ' offline.
                    MessageBox.Show("Could not obtain Kill Code information from " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    SetAsOffline()
                    Exit Sub
                End Try

                Dim DisplayMessageServer As dlgDisplayInfo = New dlgDisplayInfo


                ' The old system's kill code and license code are filled in; the remaining lines
                ' are left blank for the user to complete before emailing.
                DisplayMessageServer.tbInfo.Text = "Email the following to " & OEM_Support_Email & ".
Keep for your records until move is completed to new system.

Killed Code from Old System: " & KillCode & "

License Code from Old System: " & LicenseCode & "

License Code from New System: 
Company: 
Contact: 
E-Mail: 
Phone: "

                If DisplayMessageServer.ShowDialog Then
                    ' The box's text is read after the dialog closes, so whatever it holds then is
                    ' what lands on the clipboard; cancelling skips the copy but not the rescan
                    ' below.
                    Clipboard.SetText(DisplayMessageServer.tbInfo.Text)
                End If

                ' A rescan is requested after a kill code was obtained, using the same command 358
                ' or ReScanLicense call as in SaveKey, with the reply discarded.
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim streamOASPacket As New MemoryStream()
                            Dim OasPacketData As OASPacket = New OASPacket()

                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                OasPacketData.Version = 2
                                OasPacketData.LDCMode = 1
                                OasPacketData.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                OasPacketData.Version = 1
                            End If

                            OasPacketData.CommandNumber = 358
                            Serializer.Serialize(Of OASPacket)(streamOASPacket, OasPacketData)
                            Dim OasPacketBytes As Byte() = streamOASPacket.ToArray()

                            Dim ResponseOASPacketBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(OasPacketBytes, Password.User, Password.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Keychain As Object = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "ReScanLicense", New Object() {1}}))
                            Else
                                Dim Keychain As Object = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "ReScanLicense", New Object() {1}}))
                            End If
                        End If
                    Catch exc As Exception
                        SetAsOffline()
                        Exit Sub
                    End Try
                End If

                ' The refresh only runs when the rescan above did not fail, because a failure
                ' there leaves the method early.
                GetProperties("")

            End If
        End If
    End Sub

#End Region 'License

#Region "Version"

    ''' <summary>
    ''' Shows Message in the UpdateStatus control and, when ExMessage holds text, also in an error
    ''' box. Each step is wrapped separately so that a failure in one neither stops the other nor
    ''' reaches the caller.
    ''' </summary>
    Private Sub UpdateVersionMessage(Message As String, ExMessage As String)
        Try
            ' A missing "UpdateStatus" entry or a refresh error is swallowed silently, and the
            ' status text is then simply not shown.
            With m_controls("UpdateStatus")
                .Prop.PropValue = Message
                .Refresh()
            End With
        Catch
        End Try
        Try
            ' Nothing, empty or whitespace-only text produces no dialog, so callers can pass an
            ' empty ExMessage for plain progress updates.
            If Not String.IsNullOrWhiteSpace(ExMessage) Then
                MessageBox.Show(ExMessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch e As Exception
        End Try
    End Sub

#End Region 'Version

End Class
