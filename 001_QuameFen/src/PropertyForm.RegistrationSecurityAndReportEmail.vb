' Activates a license for the selected engine service, switches a set of security-related
' properties on or off together, and asks the service to send a test report email.
' ElectronicRegistration gets a serial number, probes the service version, reads a license code,
' asks an external license service for license details, writes the resulting license name back to
' the engine, and asks it to rescan. Each exchange with the engine is built one of two ways. If
' the stored version is 300 or higher and UseProtobuf is set, it is a protobuf OASPacket sent
' through SecureFENREVELProtobuf; otherwise it is an object array sent through SecureWelreZo. A
' nonempty m_RemoteSCADAHostNameSelected switches each request to the version-2 form addressed to
' that host. m_LastSelectedWelreZoVersionBaseOrRemoteSCADA decides which calls are made, and
' SecSetAll keeps m_Props and m_controls in step.
Imports OAS_DriverLibrary
Imports System.IO
Imports System.Windows
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Module Level PropertyForm Variable Definitions"

#End Region



#Region "License Evaluation"
    ''' <summary>
    ''' Runs the whole activation sequence and reports every failure to the user by message box
    ''' before returning. With DemoMode set, the fixed serial "DEMO_1" is used and no dialog is
    ''' shown.
    ''' </summary>
    Private Sub ElectronicRegistration(DemoMode As Boolean)
        Dim SN As String = ""
        Dim licensesPurchased As Integer
        Dim result() As Object
        Dim LicenseCode As String
        Dim SRes As String()
        Dim IsEnabled As Boolean
        Dim MaintenanceValid As Boolean

        ' Both flags are read from form controls and inverted, so IsEnabled is true when demo mode
        ' is off, and MaintenanceValid is true when the maintenance-expired flag is clear.
        IsEnabled = Not CBool(m_controls("EnableDemoMode").Prop.PropValue)
        MaintenanceValid = Not CBool(m_controls("MaintenanceExpired").Prop.PropValue)

        ' The user is asked to confirm only when demo mode is off and the maintenance-expired flag
        ' is set; any answer other than Yes ends the method.
        If IsEnabled And Not MaintenanceValid Then
            If MessageBox.Show("Overwrite valid license", "Service Already Licensed", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                Return
            End If
        End If

        ' The license service client is created once and kept for later calls. If construction
        ' throws, the license web page is opened and nothing else happens.
        If LicenseService Is Nothing Then
            Try
                LicenseService = New WelreZoLicenseService.Service1()
            Catch ex As Exception
                MessageBox.Show("Visit " + OEM_License_Key_Generation_Web_Page, "Cannot Access License Service", MessageBoxButton.OK, MessageBoxImage.Error)
                SendDemoRequest()
                Return
            End Try
        End If

        ' DoNext stays False when the serial dialog is cancelled, so a cancel skips everything
        ' that follows without a message.
        Dim DoNext As Boolean = False
        If DemoMode Then
            SN = "DEMO_1"
            DoNext = True
        Else
            Dim dlg = New dlgSerialNumber
            Dim result1 = dlg.ShowDialog()
            If result1 = True Then
                If dlg.tbSerialNumber.Text = "" Then
                    MessageBox.Show("Serial Number is blank", "Serial Number must be specified", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                SN = dlg.tbSerialNumber.Text
                ' Only space characters are trimmed from the ends; other whitespace is kept in the
                ' serial.
                SN = SN.Trim(" "c)
                DoNext = True
            End If
        End If

        If DoNext Then

            ' These network credentials authenticate every SecureFENREVELProtobuf call in this
            ' method. The separate GetUserAndPassword credentials go inside the payload of the
            ' license write.
            Dim NUandP As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim licensesUsed As Integer
            Dim licensesAvailable As Integer
            Dim licenseName As String

            Try
                ' ECG1 selects the legacy version probe. It is set when protobuf is not usable,
                ' when the protobuf call throws, or when the reported version is below 1.
                Dim ECG1 As Boolean = False
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                    Try
                        Dim BaseStream001 As New MemoryStream()
                        ' The integer 6 is serialized as the payload of command 300, which is the
                        ' same argument the legacy path passes to GetVersion.
                        Dim DSS2 As Integer = 6
                        ProtoBuf.Serializer.Serialize(Of Integer)(BaseStream001, DSS2)
                        Dim DataAsBytes2 As Byte() = BaseStream001.ToArray()
                        Dim ValueAsStream1 As New MemoryStream()
                        Dim vasp1 As New OASPacket
                        ' The packet header follows the same rule at every call site here. With a
                        ' remote host it is Version 2, LDCMode 1 and that host in LDCHost; without
                        ' one it is Version 1 only.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            vasp1.Version = 2
                            vasp1.LDCMode = 1
                            vasp1.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            vasp1.Version = 1
                        End If
                        vasp1.CommandNumber = 300
                        vasp1.DataAsBytes = DataAsBytes2
                        ProtoBuf.Serializer.Serialize(Of OASPacket)(ValueAsStream1, vasp1)
                        Dim Value2 As Byte() = ValueAsStream1.ToArray()
                        Dim ResultBytes9 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Value2, NUandP.User, NUandP.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        Dim DePack4 As New MemoryStream(ResultBytes9)
                        Dim VRes As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(DePack4)
                        If VRes.FENREVELVersion < 1 Then
                            ECG1 = True
                        Else
                            ' Storing the reported version makes the later thresholds (69, 128,
                            ' 300, 311) use what the service itself reports. For example, a stored
                            ' 300 replaced by a reported 315 moves the license write onto its
                            ' 311-and-above credential handling.
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = VRes.FENREVELVersion
                        End If
                    Catch ex As Exception
                        ECG1 = True
                    End Try
                Else
                    ECG1 = True
                End If

                If ECG1 Then

                    Dim obj As Object() = {Nothing, Nothing, Nothing}
                    Dim GetVersionArgs As Object() = New Object(0) {}
                    GetVersionArgs(0) = 6
                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        obj = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", GetVersionArgs}
                    Else
                        obj = New Object() {1, "GetVersion", GetVersionArgs}                      'Request software version message
                    End If

                    ' The decoded legacy reply is discarded and the stored version is left
                    ' unchanged. The call matters only because a failure throws into the Catch
                    ' below, which marks the form offline and asks the user to start the service.
                    ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj)))
                End If

            Catch ex As Exception
                SetAsOffline()
                MessageBox.Show("Start the " + OEM_Engine_Service + " before using the Electronic Activation", "Error Accessing " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            ' Stored versions below 69 stop here with an upgrade message.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 69 Then

                Try
                    ' For versions 69 through 127 no license code is requested, so LicenseCode is
                    ' passed to the license service with its default value.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                                Dim VRes As String
                                Dim BaseStream001 As New MemoryStream()
                                Dim vasp1 As New OASPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    vasp1.Version = 2
                                    vasp1.LDCMode = 1
                                    vasp1.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    vasp1.Version = 1
                                End If
                                vasp1.CommandNumber = 19  ' OAS_Parameters_GET_LICENSECODE_19
                                ProtoBuf.Serializer.Serialize(Of OASPacket)(BaseStream001, vasp1)
                                Dim Outputb As Byte() = BaseStream001.ToArray()
                                Dim ResultBytes9 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Outputb, NUandP.User, NUandP.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                                Dim DePack4 As New MemoryStream(ResultBytes9)
                                ' The protobuf reply to command 19 is a single serialized string,
                                ' and it is taken as the license code.
                                VRes = ProtoBuf.Serializer.Deserialize(Of String)(DePack4)
                                LicenseCode = VRes
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' On the legacy path, GetWelreZoObject is called with the
                                    ' arguments {1, "LicenseCode"}, and the first element of the
                                    ' decoded reply array is converted to the code.
                                    LicenseCode = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LicenseCode"}})))(0))
                                Else
                                    LicenseCode = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LicenseCode"}})))(0))
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure here marks the form offline and returns with no message
                            ' box; the outer Catch does not run for it.
                            SetAsOffline()
                            Return
                        End Try
                    End If
                Catch ex As Exception
                    MessageBox.Show("Could not obtain License Code information from " + OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End Try
                Dim IsSpecial As Boolean = False
                ' Serials are upper-cased before this comparison, so matching ignores case. A
                ' match bypasses the external license service entirely.
                If ((SN.ToUpper = "BEC_110916_1_2141") Or (SN.ToUpper = "BEC_110916_3_2141") Or (SN.ToUpper = "BEC_121107_1_2602") Or (SN.ToUpper = "BEC_121107_2_2602") Or (SN.ToUpper = "BEC_121107_3_2602")) Then
                    IsSpecial = True
                End If

                If Not IsSpecial Then
                    Try
                        ' The reply is an object array. Index 0 is the purchased count, 1 the
                        ' status text, 2 used, 3 available and 4 the license name.
                        result = LicenseService.GetLicenseWithCode(SN.ToUpper, "LICENSE_PRODUCT_KEY", LicenseCode)
                    Catch ex As Exception
                        MessageBox.Show("Visit " + OEM_License_Key_Generation_Web_Page, "Cannot Access License Service", MessageBoxButton.OK, MessageBoxImage.Error)
                        SendDemoRequest()
                        Return
                    End Try
                    If result Is Nothing Then
                        MessageBox.Show("Result of GetLicense is empty", "Error obtaining license", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    ' The length is checked in two stages. At least 2 elements are needed before
                    ' the status at index 1 can be read, and at least 5 once success is known,
                    ' since indexes up to 4 are then read.
                    If result.GetLength(0) < 2 Then
                        MessageBox.Show("Result of GetLicense is too short", "Error obtaining license", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    If Not result(1).ToString = "Success" Then
                        ' A status other than "Success" becomes the caption of the error box, and
                        ' the license web page is then opened.
                        MessageBox.Show("Visit " + OEM_License_Key_Generation_Web_Page, result(1).ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                        SendDemoRequest()
                        Return
                    End If
                    If result.GetLength(0) < 5 Then
                        MessageBox.Show("Result of GetLicense is too short", "Error obtaining license", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    licensesPurchased = CInt(result(0))
                End If

                ' For a special serial, licensesPurchased is never assigned and stays 0, so
                ' IsSpecial alone carries this branch. For other serials, a purchased count of 0
                ' ends the method with no message.
                If licensesPurchased >= 1 Or IsSpecial Then
                    If IsSpecial Then
                        ' Special serials get fixed counts of 1 used and 1 available; the summary
                        ' at the end is skipped for them anyway.
                        licensesUsed = 1
                        licensesAvailable = 1
                        ' This reads m_LastSelectedWelreZoVersion, not the BaseOrRemoteSCADA
                        ' value used elsewhere. Example: serial "abc" becomes "LICABC" at 255 or
                        ' above, and "ABC" below.
                        If m_LastSelectedWelreZoVersion >= 255 Then
                            licenseName = "LIC"
                        Else
                            licenseName = ""
                        End If
                        licenseName = licenseName + SN.ToUpper
                    Else
                        licensesUsed = CInt(result(2))
                        licensesAvailable = CInt(result(3))
                        licenseName = result(4).ToString
                    End If

                    ' This three-element value is the payload of the license write on both paths.
                    ' The protobuf path wraps each element in its own OAS_Value.
                    Dim OASValue As Object() = {2, "LICENSE_PRODUCT_KEY", licenseName}

                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        ' These credentials include the remote host and travel inside the request
                        ' payload, separate from the network credentials used for transport.
                        Dim UandP As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        Dim OASValues As OAS_Value()
                        Dim outputb As Byte()
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                                Dim StringValues As New Set_With_OAS_Values
                                StringValues.Version = 1
                                ' Credential placement depends on version. Below 311, the user and
                                ' encrypted password go into the payload as is. From 311 with a
                                ' remote host, the user is empty and the password field holds the
                                ' ComputeABAsString result. From 311 on the local host, both
                                ' fields stay unset and the credentials go into the ConfigPack
                                ' wrapper below instead.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    StringValues.UserName = UandP.User
                                    StringValues.EncryptedPassword = UandP.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        StringValues.UserName = ""
                                        StringValues.EncryptedPassword = ABFunctions.ComputeABAsString(UandP.User, UandP.PasswordEncrypted)
                                    End If
                                End If
                                ' One OAS_Value is created per element of OASValue. For the
                                ' three-element value above, OASValues has indexes 0 to 2.
                                ReDim OASValues(OASValue.Length - 1)
                                For i = 0 To OASValue.Length - 1
                                    OASValues(i) = New OAS_Value(OASValue(i))
                                Next
                                StringValues.FENREVELValues = OASValues

                                Dim BaseStream001 As New MemoryStream()
                                ProtoBuf.Serializer.Serialize(Of Set_With_OAS_Values)(BaseStream001, StringValues)
                                outputb = BaseStream001.ToArray()

                                Dim ValueAsStream1 As New MemoryStream()
                                Dim vasp1 As New OASPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    vasp1.Version = 2
                                    vasp1.LDCMode = 1
                                    vasp1.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    vasp1.Version = 1
                                End If

                                ' Only local requests at version 311 or higher are wrapped by
                                ' ConfigPack, using the computed credential string and
                                ' BaseInstanceID, and sent as command 1312. Every other case sends
                                ' the unwrapped payload as command 312.
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                    vasp1.CommandNumber = 1312  ' SEC_SET_With_OAS_Values_1312
                                    outputb = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UandP.User, UandP.PasswordEncrypted), m_OPCWCF.BaseInstanceID, outputb)
                                Else
                                    vasp1.CommandNumber = 312  ' OAS_Parameters_SET_With_OAS_Values_312
                                End If


                                vasp1.DataAsBytes = outputb
                                ProtoBuf.Serializer.Serialize(Of OASPacket)(ValueAsStream1, vasp1)
                                Dim Value2 As Byte() = ValueAsStream1.ToArray()
                                Dim ResultBytes9 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Value2, NUandP.User, NUandP.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                                Dim DePack4 As New MemoryStream(ResultBytes9)
                                ' The reply is a string array with the status at index 0 and a
                                ' message at index 1.
                                SRes = ProtoBuf.Serializer.Deserialize(Of String())(DePack4)
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' The legacy path calls SecureSetWelreZoObject with
                                    ' "LicenseInfo02" and the same three-element value, putting
                                    ' the credentials in the argument array.
                                    SRes = DirectCast(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, UandP.User, UandP.PasswordEncrypted, "LicenseInfo02", OASValue}}))), String())
                                Else
                                    SRes = DirectCast(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, UandP.User, UandP.PasswordEncrypted, "LicenseInfo02", OASValue}}))), String())
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                            Return
                        End Try
                    End If
                    ' A Nothing reply stops the method. A non-success status only shows SRes(1);
                    ' the rescan and property reload still run.
                    If SRes Is Nothing Then
                        MessageBox.Show("Could not set license in " + OEM_Engine_Service, "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    If Not SRes(0) = "Success" Then
                        MessageBox.Show(SRes(1), "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    ' The rescan request, command 358 or ReScanLicense, has its reply ignored.
                    ' Only an exception changes the flow, by marking the form offline and
                    ' returning.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                                Dim BaseStream001 As New MemoryStream()
                                Dim vasp1 As New OASPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    vasp1.Version = 2
                                    vasp1.LDCMode = 1
                                    vasp1.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    vasp1.Version = 1
                                End If
                                vasp1.CommandNumber = 358
                                ProtoBuf.Serializer.Serialize(Of OASPacket)(BaseStream001, vasp1)
                                Dim Outputb As Byte() = BaseStream001.ToArray()
                                m_OPCWCF.SecureFENREVELProtobuf(Outputb, NUandP.User, NUandP.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "ReScanLicense", New Object() {1}}))
                                Else
                                    m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "ReScanLicense", New Object() {1}}))
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                            Return
                        End Try
                    End If
                    ' Properties are reloaded after the license change so the form's controls show
                    ' the service's new license state.
                    GetProperties("")
                    ' The summary picks singular or plural wording for each count. For example, 1
                    ' used of 3 available reads "1 license used from 3 licenses available".
                    If Not IsSpecial Then
                        If licensesAvailable > 1 Then
                            If licensesUsed > 1 Then
                                MessageBox.Show(licensesUsed.ToString + " licenses used from " + licensesAvailable.ToString + " licenses available", "License Saved", MessageBoxButton.OK)
                            Else
                                MessageBox.Show(licensesUsed.ToString + " license used from " + licensesAvailable.ToString + " licenses available", "License Saved", MessageBoxButton.OK)
                            End If
                        Else
                            If licensesUsed > 1 Then
                                MessageBox.Show(licensesUsed.ToString + " licenses used from " + licensesAvailable.ToString + " license available", "License Saved", MessageBoxButton.OK)
                            Else
                                MessageBox.Show(licensesUsed.ToString + " license used from " + licensesAvailable.ToString + " license available", "License Saved", MessageBoxButton.OK)
                            End If
                        End If
                    End If
                End If

            Else
                MessageBox.Show("The Version of " + OEM_Engine_Service + " needs to be upgraded", "Service Version too old", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the license web page through the shell. Any failure is swallowed so callers can still
    ''' return normally.
    ''' </summary>
    Private Sub SendDemoRequest()
        Try
            Process.Start(OEM_License_Key_Generation_Web_Page)
        Catch

        End Try
    End Sub

    Private Sub SecEnableAll()
        SecSetAll(True)
    End Sub
    Private Sub SecDisableAll()
        SecSetAll(False)
    End Sub
    ''' <summary>
    ''' Sets the boolean properties named in m_SecEnableList to SetValue, and those in
    ''' m_SecDisableList to its inverse, updating each bound control. A name found in both lists
    ''' ends with the inverse, because the disable check runs second. Changes are applied to the
    ''' form only; the Apply button is enabled to send them.
    ''' </summary>
    Private Sub SecSetAll(SetValue As Boolean)
        Dim HighlightChangedControls As Boolean = False
        ' Both list locks are taken in the same order, the enable list then the disable list, for
        ' the whole pass over m_Props.
        SyncLock m_SecEnableList.SyncRoot
            SyncLock m_SecDisableList.SyncRoot
                For Each PropObj In m_Props
                    ' Properties with an empty name are skipped, since controls are looked up by
                    ' name.
                    If PropObj.PropName <> "" Then
                        If m_SecEnableList.Contains(PropObj.PropName) Then
                            ' Listed properties must hold values convertible to Boolean. The
                            ' change flag is raised only if the current value differs from the
                            ' value about to be written.
                            If CType(PropObj.PropValue, Boolean) <> SetValue Then
                                HighlightChangedControls = True
                            End If
                            PropObj.PropValue = SetValue
                            m_controls(PropObj.PropName).Prop = PropObj
                            m_controls(PropObj.PropName).Refresh()
                        End If
                        If m_SecDisableList.Contains(PropObj.PropName) Then
                            If CType(PropObj.PropValue, Boolean) <> Not SetValue Then
                                HighlightChangedControls = True
                            End If
                            PropObj.PropValue = Not SetValue
                            m_controls(PropObj.PropName).Prop = PropObj
                            m_controls(PropObj.PropName).Refresh()
                        End If
                        If PropObj.PropName = "DashboardAccessLevel" Then
                            ' DashboardAccessLevel is held either as a single string or as a
                            ' string array, and each form is handled separately.
                            If PropObj.PropValue.GetType Is GetType(String) Then
                                If SetValue Then
                                    PropObj.PropValue = "Admin"
                                Else
                                    PropObj.PropValue = "No Access"
                                End If
                            Else
                                ' The array is changed in place and must have at least nine
                                ' elements, since index 8 is written. SetValue True writes
                                ' "1","0","0" to indexes 2, 5 and 8; False writes "0","0","1".
                                Dim VA As String() = DirectCast(PropObj.PropValue, String())
                                If SetValue Then
                                    VA(2) = "1"
                                    VA(5) = "0"
                                    VA(8) = "0"
                                Else
                                    VA(2) = "0"
                                    VA(5) = "0"
                                    VA(8) = "1"
                                End If
                                PropObj.PropValue = VA
                            End If
                            m_controls(PropObj.PropName).Prop = PropObj
                            m_controls(PropObj.PropName).Refresh()
                        End If
                    End If
                Next

            End SyncLock
        End SyncLock
        ' Only changes to the listed boolean properties raise this flag; a DashboardAccessLevel
        ' change alone does not enable Apply.
        If HighlightChangedControls Then
            btnApplyChanges.IsEnabled = True
            m_ApplyChanges = True
        End If
    End Sub


    ''' <summary>
    ''' Asks the engine to test the email report group named in the form. Only a failure produces a
    ''' message; success is silent.
    ''' </summary>
    Private Sub TestReportEmail()
        Dim result() As Object
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Services below version 276 are refused before any request is sent.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 276 Then
            MessageBox.Show(OEM_Engine_Service + " is an older version that does not support testing Report email.", "Need to upgrade " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        ' An enabled Apply button means edits are pending, so the user must confirm before the
        ' test runs.
        If btnApplyChanges.IsEnabled Then
            If Not MessageBox.Show("Continue with Test", "Changes to Report Group have not yet been applied", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Return
            End If
        End If

        Dim NameToTest As String = CType(m_controls("Name").Prop.PropValue, String)

        Try
            ' NUandP goes inside the payload, while NUandPService authenticates the protobuf
            ' transport call.
            Dim NUandP As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)


            Dim NUandPService As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                Dim StringValues As New Ver_User_Pass_String
                StringValues.Version = 1
                ' Credentials are placed by the same version rule as the license write. Unlike
                ' that write, there is no ConfigPack wrapping, and command 272 is used in every
                ' case.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    StringValues.UserName = NUandP.User
                    StringValues.EncryptedPassword = NUandP.PasswordEncrypted
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        StringValues.UserName = ""
                        StringValues.EncryptedPassword = ABFunctions.ComputeABAsString(NUandP.User, NUandP.PasswordEncrypted)
                    End If
                End If
                StringValues.StringValue = NameToTest
                Dim BaseStream001 As New MemoryStream()
                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(BaseStream001, StringValues)
                Dim Outputb As Byte() = BaseStream001.ToArray()
                Dim ValueAsStream1 As New MemoryStream()
                Dim vasp1 As New OASPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    vasp1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    vasp1.LDCMode = LDC_Handling_Modes.Remote_Request
                    vasp1.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    vasp1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                vasp1.CommandNumber = 272
                vasp1.DataAsBytes = Outputb
                ProtoBuf.Serializer.Serialize(Of OASPacket)(ValueAsStream1, vasp1)
                Dim Value2 As Byte() = ValueAsStream1.ToArray()
                Dim ResultBytes9 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Value2, NUandPService.User, NUandPService.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim DePack4 As New MemoryStream(ResultBytes9)
                ' The string-array reply is stored in the Object array, so both paths are checked
                ' the same way below.
                result = ProtoBuf.Serializer.Deserialize(Of String())(DePack4)
            Else
                If m_RemoteSCADAHostNameSelected <> "" Then
                    result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureTestEMailReport", New Object() {1, NUandP.User, NUandP.PasswordEncrypted, NameToTest}})))
                Else
                    result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureTestEMailReport", New Object() {1, NUandP.User, NUandP.PasswordEncrypted, NameToTest}})))
                End If
            End If


        Catch ex As Exception
            ' After an exception, result has not been assigned on either path. It keeps its
            ' default Nothing, which the check below reports as a testing error.
            SetAsOffline()
        End Try

        If result Is Nothing Then
            MessageBox.Show("Error in Testing Report Group", "Report Group not testing in " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Index 0 holds the status. Any value other than "Success" shows the message at index 1.
        If result(0) <> "Success" Then
            MessageBox.Show(CStr(result(1)), "Report Group not tested in " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

    End Sub


#End Region

End Class
