' Renews the maintenance date of the engine's license. It reads the license code from the
' connected engine service, asks a web license service for the new maintenance date, writes that
' date back to the engine, then has the engine rescan its license and reloads the properties. Each
' engine call picks a wire format by engine version: protobuf FENREVELPacket messages when the
' version is 300 or more and the connection reports protobuf support, otherwise object arrays
' packed by ClassByteConvert and sent through SecureWelreZo. A non-empty remote host name routes
' each call through that host, using packet version 2 in LDCHost mode or the legacy prefix 2, 1,
' host. Failures talking to the engine mark the form offline, while failures reaching the license
' service show an error and fall back to SendDemoRequest.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports MahApps.Metro
Imports Newtonsoft.Json
Imports ProtoBuf
Imports FENREVEL_DriverLibrary
Imports QuameFen.clsProperty
Imports QuameFen.DataBaseFunctions
Imports QuameFen.Dialogs
Imports QuameFen.IO
Imports QuameFen.ItemsData
Imports QuameFen.LandDTypeChange
Imports QuameFen.ModuleNetworkConnect
Imports QuameFen.WelreZoLicenseService
Imports QuameFen.PropertyForm.BarCodePropertyType
Imports QuameFen.PropertyForm.SizeAndLandDType
Imports QuameFen.PropertyForm.SquareCodePropertyType
Imports QuameFen.PropertyForm.UOEPropertyType
Imports Path = System.IO.Path

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "License"

    ''' <summary>
    ''' Web license service client, created on first use in UpdateMaintenance and reused afterwards;
    ''' if construction throws it stays Nothing, so the next attempt tries again.
    ''' </summary>
    Private LicenseService As Service1

    ''' <summary>
    ''' Appends a line of the form "phase...45%" to the debug text box; BeginInvoke queues the
    ''' append on the UI thread, so a worker thread can call this without blocking.
    ''' </summary>
    Private Sub UpdateDownloadProgress(ByVal phase As String, ByVal percentage As Integer)
        Dispatcher.BeginInvoke(Sub() Window_DebugText.TextBox_DebugText.AppendText(phase & "..." & percentage & "%" & vbCrLf))
    End Sub

    Private Sub UpdateUploadProgress(ByVal bytesSent As Integer, ByVal totalBytes As Integer)
        ' The Long literal 100L makes the product a Long, so large byte counts cannot overflow
        ' before dividing; for example 3,000 of 12,000 bytes gives 300,000 / 12,000 = 25. The /
        ' operator yields a Double, which CInt rounds to the nearest integer, with halves going to
        ' the even value.
        Dim percentage = CInt((bytesSent * 100L) / totalBytes)
        Dispatcher.BeginInvoke(Sub() Window_DebugText.TextBox_DebugText.AppendText("Uploading Progress: " & percentage & "%" & vbCrLf))
    End Sub

    ''' <summary>
    ''' Runs the whole renewal on the calling thread and shows a message box for each failure. On
    ''' success it rescans the engine license, reloads the properties with GetProperties("") and
    ''' sets LicenseTries to 0.
    ''' </summary>
    Private Sub UpdateMaintenance()
        ' Engines below version 208 cannot take the update, so the user is pointed to the key
        ' generation page and a demo request is sent instead.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 208 Then
            Xceed.Wpf.Toolkit.MessageBox.Show("This version of the " & OEM_Engine_Service & " does not support automatic maintenance update." & vbCrLf & "Visit " & OEM_License_Key_Generation_Web_Page, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            SendDemoRequest()
            Return
        End If
        Dim license As String, scadaLicenseCode As String
        ' Node credentials that authenticate every secured engine call below; the end-user
        ' credentials fetched later travel inside the update itself.
        Dim userAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                ' Command 19 asks the engine for its license code, and the reply bytes deserialize
                ' directly to a String.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                    Dim streamFENREVEL As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = 2
                        FENREVELPacket.LDCMode = LDCModeEnum.LDCHost
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = 1
                    End If
                    FENREVELPacket.CommandNumber = 19
                    Serializer.Serialize(streamFENREVEL, FENREVELPacket)
                    Dim dataFENREVEL = streamFENREVEL.ToArray
                    ' The last argument tells the secure call whether the packet is addressed to a
                    ' remote host.
                    Dim securedFENREVELByte = m_OPCWCF.SecureFENREVELProtobuf(dataFENREVEL, userAndPassword.User, userAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    scadaLicenseCode = Serializer.Deserialize(Of String)(New MemoryStream(securedFENREVELByte))
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' Legacy request naming the engine method GetWelreZoObject with argument
                        ' {1, "LicenseCode"}; element 0 of the decoded reply is the code.
                        scadaLicenseCode = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, "LicenseCode"}})))(0)
                    Else
                        scadaLicenseCode = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, "LicenseCode"}})))(0)
                    End If
                End If
            Catch ex As Exception
                ' Any exception from an engine call is treated as a lost connection.
                SetAsOffline()
                Return
            End Try
        End If
        ' Leading hyphens are stripped before the code goes to the license service; for example
        ' "--ABC" becomes "ABC".
        license = scadaLicenseCode.TrimStart("-"c)

        Dim LicenseUpgradeErrorMessage() As String
        Dim i() As Object, ii() As Object
        Dim l As String
        Try
            l = license
            ' Only spaces are trimmed here, and the code is upper-cased when passed, so the lookup
            ' does not depend on the letter case the engine returned.
            l = l.Trim(" "c)
            If LicenseService Is Nothing Then
                Try
                    LicenseService = New Service1()
                Catch ex As Exception
                    Xceed.Wpf.Toolkit.MessageBox.Show("Visit " & OEM_License_Key_Generation_Web_Page, "Cannot Access License Service", MessageBoxButton.OK, MessageBoxImage.Error)
                    SendDemoRequest()
                    Return
                End Try
            End If
            ' Element 1 of the reply is a status text, and on "Success" elements 2, 3 and 4 hold
            ' the month, day and year as strings; a Nothing reply means the server could not be
            ' reached.
            i = LicenseService.GetMaintenanceDate(l.ToUpper, "YOUR_AUTH_CODE")
            If i Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Could not reach " & OEM_Company_Name & " License Server on the Web.  Check the Internet connection." & vbCrLf & "Visit " & OEM_License_Key_Generation_Web_Page, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                SendDemoRequest()
                Return
            End If
            If i(1) = "Success" Then
                Dim month, day, Year As String
                month = i(2)
                day = i(3)
                Year = i(4)
                ' Legacy payload for SecureSetWelreZoObject, with month, day and year in the
                ' same order as the protobuf fields.
                ii = New Object() {1, "YOUR_AUTH_CODE", month, day, Year}
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim endUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim MaintenanceUpdate As New Maintenance_Update
                            MaintenanceUpdate.Version = 1
                            ' Engines below 311 get the end user's name and encrypted password as
                            ' plain fields. From 311 on, only remote-host updates carry
                            ' credentials here, as one string built by ComputeABAsString with an
                            ' empty user name; local updates leave both fields unset because the
                            ' credentials are packed into the payload below.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                MaintenanceUpdate.UserName = endUserAndPassword.User
                                MaintenanceUpdate.EncryptedPassword = endUserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    MaintenanceUpdate.UserName = ""
                                    MaintenanceUpdate.EncryptedPassword = ABFunctions.ComputeABAsString(endUserAndPassword.User, endUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            MaintenanceUpdate.AuthCode = "YOUR_AUTH_CODE"
                            MaintenanceUpdate.Month = month
                            MaintenanceUpdate.Day = day
                            MaintenanceUpdate.Year = Year
                            Dim streamMaintenanceUpdate As New MemoryStream
                            Serializer.Serialize(streamMaintenanceUpdate, MaintenanceUpdate)
                            Dim dataMaintenanceUpdate = streamMaintenanceUpdate.ToArray

                            Dim streamFENREVEL As New MemoryStream
                            Dim FENREVELPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                FENREVELPacket.Version = 2
                                FENREVELPacket.LDCMode = LDCModeEnum.LDCHost
                                FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                FENREVELPacket.Version = 1
                            End If

                            ' Local engines at 311 or above use command 1020, whose payload wraps
                            ' the serialized update together with the combined credentials and the
                            ' base instance ID through ConfigPack. Every other case sends the bare
                            ' update as command 20.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                FENREVELPacket.CommandNumber = 1020
                                dataMaintenanceUpdate = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(endUserAndPassword.User, endUserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), dataMaintenanceUpdate)
                            Else
                                FENREVELPacket.CommandNumber = 20
                            End If

                            FENREVELPacket.DataAsBytes = dataMaintenanceUpdate
                            Serializer.Serialize(streamFENREVEL, FENREVELPacket)
                            Dim dataFENREVEL = streamFENREVEL.ToArray
                            Dim securedFENREVELByte = m_OPCWCF.SecureFENREVELProtobuf(dataFENREVEL, userAndPassword.User, userAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' The reply is a string array: element 0 is "Success" or another
                            ' status, and element 1 is the message shown on failure.
                            LicenseUpgradeErrorMessage = Serializer.Deserialize(Of String())(New MemoryStream(securedFENREVELByte))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy update calls SecureSetWelreZoObject with the end-user
                                ' credentials, the object name "MaintenanceUpdate" and the ii
                                ' array built above.
                                LicenseUpgradeErrorMessage = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, endUserAndPassword.User, endUserAndPassword.PasswordEncrypted, "MaintenanceUpdate", ii}})))
                            Else
                                LicenseUpgradeErrorMessage = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, endUserAndPassword.User, endUserAndPassword.PasswordEncrypted, "MaintenanceUpdate", ii}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                        Return
                    End Try
                End If
                If LicenseUpgradeErrorMessage Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Could not set license in " & OEM_Engine_Service, "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' A non-success status is shown but does not stop the rescan and property
                    ' reload that follow.
                    If LicenseUpgradeErrorMessage(0) <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(LicenseUpgradeErrorMessage(1), "Error Saving License", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                Dim streamFENREVEL As New MemoryStream
                                Dim FENREVELPacket As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    FENREVELPacket.Version = 2
                                    FENREVELPacket.LDCMode = LDCModeEnum.LDCHost
                                    FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    FENREVELPacket.Version = 1
                                End If
                                ' Command 358, or ReScanLicense in the legacy form, makes the
                                ' engine reread its license so the new maintenance date takes
                                ' effect; the reply is ignored.
                                FENREVELPacket.CommandNumber = 358
                                Serializer.Serialize(streamFENREVEL, FENREVELPacket)
                                Dim dataFENREVEL = streamFENREVEL.ToArray
                                m_OPCWCF.SecureFENREVELProtobuf(dataFENREVEL, userAndPassword.User, userAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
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

                    ' Reloads the form's properties so the display reflects the renewed license.
                    Call GetProperties("")

                    ' LicenseTries goes back to 0 once the update round trip has finished.
                    LicenseTries = 0
                End If
                Return
            Else
                ' Any status other than "Success" from the license service is shown as the error
                ' text, and no engine call is made.
                Xceed.Wpf.Toolkit.MessageBox.Show(i(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Any other exception in the sequence, including a reply from the license service with
            ' too few elements, is reported as the license server being unreachable.
            Xceed.Wpf.Toolkit.MessageBox.Show("Could not reach " & OEM_Company_Name & " License Server on the Web." & vbCrLf & "Check the Internet connection." & vbCrLf & "Visit " & OEM_License_Key_Generation_Web_Page, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            SendDemoRequest()
        End Try
    End Sub

#End Region

End Class
