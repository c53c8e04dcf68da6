' Connects the property form to the Live Data Cloud node chosen in cbLiveDataCloud, logging in if
' needed, and then asks that node's runtime for its version, license, maintenance or security
' notices, operating system and working directory. Every request goes through m_OPCWCF, and each
' login and version reply is checked before the form's shared state is updated. Newer runtimes
' with protobuf enabled get nested protobuf packets, and the older object-array call through
' SecureWelreZo is used when that path is unavailable or fails. The toolbars, license label and
' import button are hidden at the start and shown again only after the version query succeeds, so
' any failure leaves the form deselected and offline.
Imports System.CodeDom
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Runtime.ConstrainedExecution
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports bcParser
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports FENREVEL_DriverLibrary
Imports BeldaTo
Imports QRCoder
Imports System.Web.Script.Serialization
Imports StringWriter = System.IO.StringWriter
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits Control

#Region "Info"


#Region "Structures"


#End Region

#End Region

    ''' <summary>
    ''' Set from the license string in SelectRemoteSCADAHost: True only when the runtime's license
    ''' text starts with "Developer", and recomputed each time a node is selected.
    ''' </summary>
    Private m_DeveloperLicense As Boolean

    ''' <summary>
    ''' Owner window for every dialog opened here, and the target for redirects to the user and
    ''' security configuration screens and for the login label update.
    ''' </summary>
    Friend parentMainWindow As MainWindow

    ''' <summary>
    ''' Switches the form to the node named in cbLiveDataCloud: first settles pending edits, then
    ''' logs in if needed, then queries version and license, and finally loads default properties.
    ''' Each early Return leaves the form cleared and deselected.
    ''' </summary>
    Private Sub SelectRemoteSCADAHost()
        ' Without a node name there is nothing to query, so the method stops before touching any
        ' state or clearing the views.
        If cbLiveDataCloud.Text = "" Then
            MessageBox.Show("Select Live Data Cloud Node", "LDC Node Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Pending edits are offered for applying before the views are cleared. The flags are reset
        ' whether the user accepts or declines, so the edits are dropped if declined.
        If m_ApplyChanges Then
            Dim dlgchanges As New dlgApplyChanges
            If dlgchanges.ShowDialog = True Then
                ApplyChanges()
            End If
            btnApplyChanges.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
        End If
        m_TagSelected = False

        ' The save prompt appears only when switching to a different node; reselecting the current
        ' node skips it and just reloads.
        If cbLiveDataCloud.Text <> m_RemoteSCADAHostNameSelected Then
            If PromptForSaveChanges Then
                If MessageBox.Show("Save Changes to File", "Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                    SaveConfiguration()
                End If
            End If
            PromptForSaveChanges = False
        End If

        ' Tree, list and group cache belong to the previous node and are cleared before the new
        ' node name is stored.
        TV.Items.Clear()
        LV.Items.Clear()

        m_ListOfGroups.Clear()

        m_RemoteSCADAHostNameSelected = cbLiveDataCloud.Text

        ' CUP holds the network node's credentials and is passed as the transport credentials on
        ' every SecureFENREVELProtobuf call below, separate from the per-node login sent inside
        ' the packet.
        Dim CUP As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        If m_RemoteSCADAHostNameSelected <> "" Then
            ' A login dialog appears only when no user is recorded for this network node and node
            ' pair; cancelling it sets the form offline and ends the method.
            If CheckForLDCUser(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected) = False Then 'need to log on?
                Dim dlg As New dlgLogin
                dlg.Owner = parentMainWindow
                dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
                dlg.cbNetworkNode.Visibility = Visibility.Collapsed
                Dim RemoteNodeNoUnderscore As String = m_RemoteSCADAHostNameSelected
                ' WPF labels treat the first underscore as an access-key marker, so adding one in
                ' front keeps the node name's own underscore visible. For example, "Plant_A"
                ' becomes "_Plant_A" and still displays as Plant_A.
                If RemoteNodeNoUnderscore.Contains("_") Then
                    RemoteNodeNoUnderscore = "_" & RemoteNodeNoUnderscore
                End If
                dlg.labelnetwork.Content = RemoteNodeNoUnderscore
                dlg.row2.Height = New GridLength(0)
                dlg.Title = "Log Into LDC Node"
                Dim result = dlg.ShowDialog
                If result.Value Then
                    ' The credentials are sent to the runtime only for version 302 and above with
                    ' protobuf on; otherwise the confirmed dialog is not acted on here and the
                    ' method goes straight to the version query.
                    If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                        'login via sending message to Runtime instead of service
                        Dim User As String = dlg.tbUser.Text
                        Dim Pass As String = dlg.tbPassword.Password
                        Dim EncryptedPass As String = ""
                        ' An empty password stays empty rather than being encrypted, so the
                        ' runtime receives "" for it.
                        If Pass <> "" Then
                            Dim sec As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                            EncryptedPass = sec.EncryptData(Pass)
                        End If
                        Dim YesLogin As Boolean = True
                        Dim HowManyTimes As Integer = 0
                        ' Repeats the login until the runtime reports "Success", the user cancels
                        ' the retry dialog, or too many attempts fail.
                        While YesLogin
                            Dim UsernameAndPassword As New Ver_User_Pass
                            UsernameAndPassword.Version = 1
                            ' Runtimes below 311 take the plain user name and encrypted password;
                            ' from 311 on the user name is blank and both values travel combined
                            ' in the password field via ABFunctions.ComputeABAsString.
                            If m_LastSelectedWelreZoVersion < 311 Then
                                UsernameAndPassword.UserName = User
                                UsernameAndPassword.EncryptedPassword = EncryptedPass
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    UsernameAndPassword.UserName = ""
                                    UsernameAndPassword.EncryptedPassword = ABFunctions.ComputeABAsString(User, EncryptedPass)
                                End If
                            End If
                            ' The credentials are serialized on their own first, and those bytes
                            ' become DataAsBytes of the outer FENREVELPacket, which is serialized
                            ' again for sending.
                            Dim ms2 As New MemoryStream
                            ProtoBuf.Serializer.Serialize(ms2, UsernameAndPassword)
                            Dim da = ms2.ToArray
                            Dim ms As New MemoryStream
                            Dim ToFENREVEL As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' A V2 packet with LDCHost set routes the command to the named
                                ' node; the V1 branch serves the main plugin when no host is
                                ' named.
                                ToFENREVEL.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                ToFENREVEL.LDCMode = LDCModes.LDCLocalToCloud
                                ToFENREVEL.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                ToFENREVEL.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ToFENREVEL.CommandNumber = CommandsFromConfigToRuntime.LoginConnect
                            ToFENREVEL.DataAsBytes = da
                            ProtoBuf.Serializer.Serialize(ms, ToFENREVEL)
                            Dim dataToSend = ms.ToArray

                            ' The last argument is True whenever a node name is set, matching the
                            ' V2 packet version chosen above.
                            Dim returnData = m_OPCWCF.SecureFENREVELProtobuf(dataToSend, CUP.User, CUP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' The reply is a string array: element 0 is "Success" on success, and
                            ' otherwise element 1 carries the message shown to the user.
                            Dim su = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(returnData))

                            If su(0) <> "Success" Then
                                ' The count starts at 0 and is incremented only after each failed
                                ' attempt that is retried, so the loop aborts when the attempt
                                ' made with a count of 6 fails, after seven sends in all.
                                If HowManyTimes > 5 Then
                                    'too many attempts
                                    YesLogin = False
                                    MessageBox.Show(su(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return
                                End If
                                Dim dlg2 As New dlgLogin
                                dlg2.Owner = parentMainWindow
                                dlg2.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                dlg2.cbNetworkNode.Visibility = Visibility.Collapsed
                                ' The failure message from the runtime takes the place of the node
                                ' name, in yellow, so the user sees why the previous attempt was
                                ' refused.
                                dlg2.labelnetwork.Content = su(1)
                                dlg2.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                dlg2.row2.Height = New GridLength(0)
                                dlg2.Title = "Authentication Failure"
                                result = dlg2.ShowDialog
                                If result.Value Then
                                    User = dlg2.tbUser.Text
                                    Pass = dlg2.tbPassword.Password
                                    If Pass <> "" Then
                                        Dim sec As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        EncryptedPass = sec.EncryptData(Pass)
                                    Else
                                        EncryptedPass = ""
                                    End If
                                Else
                                    ' Cancelling a retry abandons the selection entirely, just as
                                    ' cancelling the first dialog does.
                                    SetAsOffline()
                                    Return
                                End If
                                HowManyTimes += 1
                            Else
                                ' Records the successful credentials for this node pair and
                                ' updates the main window's log-off label.
                                LogInLDC(User, Pass, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                                parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()
                                YesLogin = False
                            End If
                        End While

                    End If

                Else
                    SetAsOffline()
                    Return
                End If
            End If

        End If
        ' The UI is reset to the unselected state before the query; it becomes visible again only
        ' at the end of the Try block, so any Return or exception leaves it hidden.
        ToolBar1.Visibility = Visibility.Collapsed
        ToolBar2.Visibility = Visibility.Collapsed
        lblLicense.Visibility = Visibility.Collapsed
        btnOneClickImport.IsEnabled = False

        lblRuntimeStatus.Tag = "Select"
        UpdateLabelWelreZoServiceStatus()
        lblLicense.Content = ""

        Dim FENREVELLicense As String = ""
        Dim VersionLicense As Integer
        Dim RuntimeBool As Boolean

        ' Dark gray marks the node as not selected until the version query succeeds and the
        ' background turns green.
        btnSelectLiveDataCloud.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))
        LDCIsSelected = False
        ' Reset to 0 so that, if this selection fails, the version-based Load/Save visibility
        ' check below does not act on a stale value.
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0

        m_DefaultProps.Clear()
        If ConfigurationType = ConfigType.Tags Then
            ' The tag cache is cleared under its SyncRoot lock, the same lock other users of
            ' m_AllTagsFromService can hold.
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
        End If

        Try
            ' Set whenever the protobuf query cannot be used, so the object-array request below
            ' runs instead.
            Dim failedWithException As Boolean = False

            ' The protobuf version query needs version 300 or above and protobuf enabled; anything
            ' else falls back straight away.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Try
                    Dim ms As New MemoryStream
                    Dim ToFENREVEL As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ToFENREVEL.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        ToFENREVEL.LDCMode = LDCModes.LDCLocalToCloud
                        ToFENREVEL.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        ToFENREVEL.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    ToFENREVEL.CommandNumber = CommandsFromConfigToRuntime.GetVersionInRuntimeAndLicenseString
                    Serializer.Serialize(ms, ToFENREVEL)
                    Dim dataToSend = ms.ToArray

                    Dim returnData = m_OPCWCF.SecureFENREVELProtobuf(dataToSend, CUP.User, CUP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    ' Version_Runtime_License carries the version, runtime flag, license string,
                    ' maintenance message, operating system flags, assembly version and base
                    ' directory in one reply.
                    Dim vp = Serializer.Deserialize(Of Version_Runtime_License)(New MemoryStream(returnData))

                    Dim RuntimeLicenseVersion As Integer = vp.Version

                    ' A version below 1 is treated as an invalid reply and triggers the fallback
                    ' rather than being stored.
                    If RuntimeLicenseVersion < 1 Then
                        failedWithException = True
                    Else
                        VersionLicense = RuntimeLicenseVersion
                        RuntimeBool = vp.Runtime
                        FENREVELLicense = vp.LicenseString
                        Me.LicenseStatus = FENREVELLicense
                        Dim MtcExpiration As String = vp.MtcExpirationString
                        Dim dontPromptForSecurity As Boolean = False
                        ' These four messages mean security setup is incomplete, so the second
                        ' login below is skipped and the user is directed to fix security instead.
                        If MtcExpiration <> "" Then
                            If MtcExpiration.StartsWith("Run AdminCreate") Then dontPromptForSecurity = True 'AdminCreate utility that clears out users and security groups
                            If MtcExpiration.StartsWith("Create an Admin User.") Then dontPromptForSecurity = True
                            If MtcExpiration.StartsWith("Create an Admin Security Group and User.") Then dontPromptForSecurity = True
                            If MtcExpiration.StartsWith("Disable the Default Security Group.") Then dontPromptForSecurity = True
                        End If

                        If dontPromptForSecurity = False Then
                            ' cup2 is the stored login for this node pair, as distinct from CUP,
                            ' which only authenticates the transport.
                            Dim cup2 As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                            ' Here the runtime's reported version decides whether to log in and
                            ' which credential format to use, with the same 302 and 311 thresholds
                            ' as the first login.
                            If VersionLicense >= 302 And m_OPCWCF.UseProtobuf Then

                                Dim UsernameAndPassword As New Ver_User_Pass
                                UsernameAndPassword.Version = 1
                                ' From here on the runtime's reported version decides the login
                                ' format, not m_LastSelectedWelreZoVersion.
                                If VersionLicense < 311 Then  'keep backwards compatibility
                                    UsernameAndPassword.UserName = cup2.User
                                    UsernameAndPassword.EncryptedPassword = cup2.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        UsernameAndPassword.UserName = ""
                                        UsernameAndPassword.EncryptedPassword = ABFunctions.ComputeABAsString(cup2.User, cup2.PasswordEncrypted)
                                    End If
                                End If
                                Dim ms4 As New MemoryStream
                                Serializer.Serialize(ms4, UsernameAndPassword)
                                Dim da = ms4.ToArray
                                Dim ms2 As New MemoryStream
                                Dim ToFENREVEL2 As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ToFENREVEL2.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    ToFENREVEL2.LDCMode = LDCModes.LDCLocalToCloud
                                    ToFENREVEL2.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    ToFENREVEL2.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ToFENREVEL2.CommandNumber = CommandsFromConfigToRuntime.LoginConnect
                                ToFENREVEL2.DataAsBytes = da
                                Serializer.Serialize(ms2, ToFENREVEL2)
                                Dim dataToSend2 = ms2.ToArray

                                Dim returnData2 = m_OPCWCF.SecureFENREVELProtobuf(dataToSend2, CUP.User, CUP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim su = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(returnData2))
                                ' A failed login here is only reported; it is not retried, and the
                                ' selection continues.
                                If su(0) <> "Success" Then
                                    MessageBox.Show(su(1), "Log In Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                            End If

                        End If

                        ' Any non-empty maintenance or security message opens
                        ' FormMaintenanceExpiration, configured by the message's prefix.
                        If MtcExpiration <> "" Then
                            Dim updateAdminUser As Boolean = False
                            Dim updateSecurityGroup As Boolean = False
                            Dim dlgMaintExpire As New FormMaintenanceExpiration
                            dlgMaintExpire.Owner = parentMainWindow
                            dlgMaintExpire.WindowStartupLocation = WindowStartupLocation.CenterOwner
                            ' Security messages show the security panel instead of the maintenance
                            ' panel, and each gets its own button caption; only the admin-user and
                            ' security-group cases set a redirect flag.
                            If MtcExpiration.StartsWith("Run AdminCreate") Or MtcExpiration.StartsWith("Create an Admin Security Group and User.") Or MtcExpiration.StartsWith("Create an Admin User.") Or MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                                dlgMaintExpire.ViewSecurity.Visibility = Visibility.Visible
                                dlgMaintExpire.Mtc.Visibility = Visibility.Collapsed
                                dlgMaintExpire.Security.Visibility = Visibility.Visible
                                dlgMaintExpire.Title = "Security Warning"
                                If MtcExpiration.StartsWith("Run AdminCreate") Then
                                    dlgMaintExpire.OKButton.Content = "OK"
                                    dlgMaintExpire.OKButton.Width = 100
                                ElseIf MtcExpiration.StartsWith("Create an Admin User.") Then
                                    dlgMaintExpire.OKButton.Content = "Add User"
                                    dlgMaintExpire.OKButton.Width = 100
                                    updateAdminUser = True
                                ElseIf MtcExpiration.StartsWith("Create an Admin Security Group and User.") Then
                                    dlgMaintExpire.OKButton.Content = "Add Security Group"
                                    dlgMaintExpire.OKButton.Width = 150
                                    updateSecurityGroup = True
                                ElseIf MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                                    dlgMaintExpire.OKButton.Content = "Set Default Security"
                                    dlgMaintExpire.OKButton.Width = 150
                                    updateSecurityGroup = True
                                End If
                            ElseIf MtcExpiration.StartsWith("Update Configure App and .NET Assemblies to the latest version, then disable Classic") Or MtcExpiration.StartsWith("Classic") Then
                                dlgMaintExpire.Mtc.Visibility = Visibility.Collapsed
                                dlgMaintExpire.Title = "Upgrade Network Communications."
                            End If
                            dlgMaintExpire.LabelExpiration.Content = MtcExpiration
                            dlgMaintExpire.ShowDialogsOverTitleBar = True

                            ' The missing-admin case never shows the dialog. Outside the Users
                            ' screen it sets the form offline and opens user configuration; inside
                            ' it the selection simply continues.
                            If updateAdminUser = True Then
                                If ConfigurationType <> ConfigType.Users Then
                                    SetAsOffline()
                                    MessageBox.Show("Please create an Admin user first." & vbNewLine &
                                                   "This is required to proceed.", "Create Admin User", MessageBoxButton.OK, MessageBoxImage.Error)
                                    parentMainWindow.LaunchConfigUsers(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                                    Return
                                End If
                            Else
                                Dim result = dlgMaintExpire.ShowDialog
                                If result.Value Then
                                    ' A confirmed security-group notice redirects to security
                                    ' configuration only when the user is not already on the
                                    ' Security or Users screen.
                                    If updateSecurityGroup = True AndAlso (ConfigurationType <> ConfigType.Security And ConfigurationType <> ConfigType.Users) Then
                                        SetAsOffline()
                                        parentMainWindow.mnuConfigureSecurity_Click(Nothing, Nothing)
                                        Return
                                    End If
                                End If
                            End If
                        End If
                        ' These values are stored only on the successful protobuf path; the
                        ' fallback sets them from its own reply.
                        m_IsWinOS = vp.WinOS
                        m_IsLinuxOS = vp.LinuxOS
                        m_FENREVELAssemblyVersion = vp.AssemblyVersion
                        m_FENREVELWorkingDirectory = vp.BaseDirectory
                    End If

                Catch ex As Exception
                    failedWithException = True
                End Try
            Else
                failedWithException = True
            End If

            ' The fallback sends an object array through SecureWelreZo and unpacks the reply by
            ' position: 0 version, 1 runtime flag, 2 license, 3 maintenance message, 5 and 6
            ' operating system flags, 7 assembly version, 8 working directory.
            If failedWithException Then
                Dim returnList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersionInRuntimeAndLicenseString", New Object() {6}})))
                VersionLicense = returnList(0)
                RuntimeBool = returnList(1)
                FENREVELLicense = returnList(2)
                Me.LicenseStatus = FENREVELLicense
                Dim ReturnedVersion As Integer = returnList(0)
                ' Runtimes below 186 return no maintenance message, so element 3 is read only from
                ' 186 on.
                If ReturnedVersion >= 186 Then
                    Dim MtcExpiration As String = returnList(3)
                    If MtcExpiration <> "" Then
                        Dim updateAdminUser As Boolean = False
                        Dim updateSecurityGroup As Boolean = False
                        Dim dlgMaintExpire As New FormMaintenanceExpiration
                        dlgMaintExpire.Owner = parentMainWindow
                        dlgMaintExpire.WindowStartupLocation = WindowStartupLocation.CenterOwner
                        ' Same dialog setup as the protobuf path, except that "Run AdminCreate" is
                        ' not among the recognized security prefixes here.
                        If MtcExpiration.StartsWith("Create an Admin Security Group and User.") Or MtcExpiration.StartsWith("Create an Admin User.") Or MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                            dlgMaintExpire.ViewSecurity.Visibility = Visibility.Visible
                            dlgMaintExpire.Mtc.Visibility = Visibility.Collapsed
                            dlgMaintExpire.Security.Visibility = Visibility.Visible
                            dlgMaintExpire.Title = "Security Warning"
                            If MtcExpiration.StartsWith("Create an Admin User.") Then
                                dlgMaintExpire.OKButton.Content = "Add User"
                                dlgMaintExpire.OKButton.Width = 100
                                updateAdminUser = True
                            ElseIf MtcExpiration.StartsWith("Create an Admin Security Group and User.") Then
                                dlgMaintExpire.OKButton.Content = "Add Security Group"
                                dlgMaintExpire.OKButton.Width = 150
                                updateSecurityGroup = True
                            ElseIf MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                                dlgMaintExpire.OKButton.Content = "Set Default Security"
                                dlgMaintExpire.OKButton.Width = 150
                                updateSecurityGroup = True
                            End If
                        ElseIf MtcExpiration.StartsWith("Update Configure App and .NET Assemblies to the latest version, then disable Classic") Or MtcExpiration.StartsWith("Classic") Then
                            dlgMaintExpire.Mtc.Visibility = Visibility.Collapsed
                            dlgMaintExpire.Title = "Upgrade Network Communications."
                        End If
                        dlgMaintExpire.LabelExpiration.Content = MtcExpiration
                        dlgMaintExpire.ShowDialogsOverTitleBar = True

                        If updateAdminUser = True Then
                            If ConfigurationType <> ConfigType.Users Then
                                SetAsOffline()
                                MessageBox.Show("Please create an Admin user first." & vbNewLine &
                                           "This is required to proceed.", "Create Admin User", MessageBoxButton.OK, MessageBoxImage.Error)
                                parentMainWindow.LaunchConfigUsers(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                                Return
                            End If
                        Else
                            Dim result = dlgMaintExpire.ShowDialog
                            If result.Value Then
                                If updateSecurityGroup = True AndAlso (ConfigurationType <> ConfigType.Security And ConfigurationType <> ConfigType.Users) Then
                                    SetAsOffline()
                                    parentMainWindow.mnuConfigureSecurity_Click(Nothing, Nothing)
                                    Return
                                End If
                            End If
                        End If

                    End If
                End If

                ' Elements 5 and 6 exist only from 271 on; older runtimes are taken to be Windows.
                If ReturnedVersion >= 271 Then
                    m_IsWinOS = returnList(5)
                    m_IsLinuxOS = returnList(6)
                Else
                    m_IsWinOS = True
                    m_IsLinuxOS = False
                End If
                ' Elements 7 and 8 exist only from 275 on; older runtimes leave both as empty
                ' strings.
                If ReturnedVersion >= 275 Then
                    m_FENREVELAssemblyVersion = returnList(7)
                    m_FENREVELWorkingDirectory = returnList(8)
                Else
                    m_FENREVELAssemblyVersion = ""
                    m_FENREVELWorkingDirectory = ""
                End If

            End If
            ' Both the protobuf and fallback paths leave their version in VersionLicense, which
            ' becomes the version used by later checks.
            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = VersionLicense

            ' On the Security and Users screens, Load/Save are hidden for 312 and above and shown
            ' for 1 to 311; a version of 0 leaves them unchanged. For example, 311 shows them and
            ' 312 hides them.
            If ConfigurationType = ConfigType.Security Or ConfigurationType = ConfigType.Users Then
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 312 Then
                    btnLoad.Visibility = Visibility.Collapsed
                    btnSave.Visibility = Visibility.Collapsed
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA > 0 Then
                    btnLoad.Visibility = Visibility.Visible
                    btnSave.Visibility = Visibility.Visible
                End If
            End If
            ' Reached only when neither query has thrown: the node is marked selected and the
            ' controls hidden earlier reappear.
            btnSelectLiveDataCloud.Background = Brushes.Green
            LDCIsSelected = True

            ToolBar1.Visibility = Visibility.Visible
            ToolBar2.Visibility = Visibility.Visible

            lblLicense.Visibility = Visibility.Visible

            btnOneClickImport.IsEnabled = True
            btnOneClickImport.Visibility = Visibility.Visible

            Me.RuntimeStatus = RuntimeBool
            If FENREVELLicense.StartsWith("Developer") Then
                m_DeveloperLicense = True
            Else
                m_DeveloperLicense = False
            End If

            ' License strings starting with "Software Maintenance" or "Number of Tags" are shown
            ' as errors but do not stop the selection.
            If FENREVELLicense.StartsWith("Software Maintenance") Then
                MessageBox.Show(FENREVELLicense, ModuleNetworkConnect.OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)

            End If
            If FENREVELLicense.StartsWith("Number of Tags") Then
                MessageBox.Show(FENREVELLicense, ModuleNetworkConnect.OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            ' Default properties are loaded last, after the version and OS fields they may depend
            ' on have been set.
            GetDefaultPropertiesForNode()
        Catch ex As Exception
            ' Any exception during the query or UI setup leaves the controls hidden and sets the
            ' form offline.
            SetAsOffline()
        End Try
    End Sub

End Class
