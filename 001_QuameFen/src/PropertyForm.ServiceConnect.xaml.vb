Imports System.Security.Cryptography
Imports System.Security
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Configuration.Internal
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Xceed.Wpf.AvalonDock
Imports Xceed.Wpf.AvalonDock.Layout
Imports Xceed.Wpf.AvalonDock.Controls
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports Xceed.Wpf.Toolkit.PropertyGrid.Editors
Imports QuameFen.ModbusTCP
Imports QuameFen.DNP3
Imports QuameFen.IEC
Imports QuameFen.CIPClient
Imports QuameFen.BACnet
Imports QuameFen.SetImportNames
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Linq
Imports ABCD.Graph
Imports System.Text.RegularExpressions
Imports System.Windows.Threading.Dispatcher
Imports bcParser.NET
Imports Xceed.Wpf.AvalonDock.Themes
Imports MahApps.Metro.Controls
Imports System.ServiceModel.Description
Imports System.Drawing
Imports System.Timers
Imports System.Windows.Forms.Integration
Imports System.Windows.Interop
Imports System.Exception
Imports QuameFen.OASTCP
Imports FENREVEL_DriverLibrary
Imports System.Net.WebRequestMethods

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' Connects the form to the engine service at a network node, or reuses the existing
    ''' connection, then reads the service version, runtime state and license, checks the user's
    ''' login and shows the toolbars. For a local node it resolves the host and asks
    ''' CheckPreferredNetwork for a transport. It then opens up to four clients over TCP, the backup
    ''' port or WCF: main, status, tag value and watch window. With a remote SCADA host selected,
    ''' the existing m_OPCWCF is reused and requests are only routed to that host. The version read
    ''' here picks every later branch and is stored in m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
    ''' only after all checks pass. Any failure calls SetAsOffline and returns False; True means the
    ''' form is online.
    ''' </summary>
    Private Function GetWelreZoService(ByVal NetworkNode As String, ByVal ForceConnect As Boolean, ByVal VerifyLogInUser As Boolean, ByVal UserToVerify As String, ByVal PasswordToVerify As String) As Boolean
        Dim Version As Integer
        Dim RuntimeState As Boolean
        Dim LicenseString As String
        Dim ConnectAttempt As Integer
        ' Without ForceConnect, a non-zero cached version means a connection is already up, so
        ' True is returned without any network traffic. With a remote host selected, the
        ' remote-host version is checked; otherwise the base version is. SetAsOffline zeroes both,
        ' so after going offline the full connect always runs again.
        If False = ForceConnect Then
            If "" <> m_RemoteSCADAHostNameSelected Then
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA > 0 Then
                    Return True
                End If
            ElseIf m_LastSelectedWelreZoVersion > 0 Then
                Return True
            End If
        End If
        ' The UI is put into its disconnected state before anything is tried. A failure part-way
        ' through therefore leaves the toolbars hidden and import disabled, and only the success
        ' block near the end shows them again.
        lblRuntimeStatus.Tag = "Select"
        UpdateLabelWelreZoServiceStatus()
        lblLicense.Content = ""
        ToolBar1.Visibility = Windows.Visibility.Hidden
        ToolBar2.Visibility = Windows.Visibility.Hidden
        btnOneClickImport.IsEnabled = False
        Dim MtcExpiration As String = ""

        ' Only a local connect turns the node button red, clears the base version and empties the
        ' remote-host list. When a remote host is selected, the base connection and its version
        ' are kept, and only the remote-host state below is reset.
        If "" = m_RemoteSCADAHostNameSelected Then
            Me.btnSelectNetworkNode.Background = Media.Brushes.Firebrick
            m_LastSelectedWelreZoVersion = 0
            cbLiveDataCloud.Items.Clear()
            cbLiveDataCloud.Visibility = Windows.Visibility.Hidden
            labelLiveDataCloud.Visibility = Windows.Visibility.Hidden
        End If
        btnSelectLiveDataCloud.Background = New Media.SolidColorBrush(Media.Color.FromArgb(255, 43, 43, 43))
        ' LDCIsSelected is cleared for local and remote connects alike; it is set again only when
        ' a remote connect succeeds.
        LDCIsSelected = False
        btnSelectLiveDataCloud.Visibility = Windows.Visibility.Hidden
        ' Zeroed now and assigned again only after version, login and security checks pass. Until
        ' then callers such as ServiceAddTag, which need 128 or more, make no service calls.
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
        m_DefaultProps.Clear()
        If ConfigType.Tags = Me.ConfigurationType Then
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
        End If

        Try
            ' The transport is rebuilt only for a local node. For a remote host the base clients
            ' stay open, and routing to the host is done later through the packet version, LDC
            ' mode and host fields.
            If "" = m_RemoteSCADAHostNameSelected Then
                m_OPCWCF = Nothing
                m_OPCWCFForGetStatus = Nothing
                m_OPCWCFForGetTagValue = Nothing
                m_OPCWCFForWatchWindow = Nothing
                Try

                    ' These defaults stay in place whenever a text box doesn't parse. Each Convert
                    ' is wrapped in an empty Catch, so a blank or non-numeric box keeps the
                    ' default instead of failing the connect.
                    Dim BackupPort As Integer = 58737
                    Dim TCPPortToUse As Integer = 58727
                    Try
                        BackupPort = Convert.ToInt32(tbBackupPort.Text)
                    Catch
                    End Try
                    ' A license host takes its port from m_TCPPortNumberLicenseHost, replaced by
                    ' tbTCPPortLicenseHost when that text parses. Any other connect uses
                    ' tbTCPPort.
                    If True = SetAsLicenseHost Then
                        TCPPortToUse = m_TCPPortNumberLicenseHost
                        Try
                            TCPPortToUse = Convert.ToInt32(tbTCPPortLicenseHost.Text)
                        Catch
                        End Try
                    Else
                        Try
                            TCPPortToUse = Convert.ToInt32(tbTCPPort.Text)
                        Catch
                        End Try
                    End If
                    Dim PortToUse As Integer = TCPPortToUse
                    Dim PortBackupToUse As Integer = BackupPort
                    Dim strNetworkNode As String = NetworkNode
                    Dim strNode As String = strNetworkNode
                    ' A port written in the node string replaces the primary port but never the
                    ' backup port. The text after the last colon is the port: "plc01:60000" gives
                    ' node "plc01" and port 60000. If the remaining node still holds a colon, the
                    ' split repeats on it and that later piece becomes the port text. A port text
                    ' that doesn't parse leaves the configured port in place.
                    Dim Pos As Integer = strNetworkNode.LastIndexOf(":")
                    If Pos > -1 Then
                        Dim strPort As String = strNetworkNode.Remove(0, Pos + 1)
                        strNode = strNetworkNode.Remove(Pos)
                        'check for an ipv6 address
                        Pos = strNode.LastIndexOf(":")
                        If Pos > -1 Then
                            strPort = strNode.Remove(0, Pos + 1)
                            strNode = strNode.Remove(Pos)
                        End If
                        Try
                            PortToUse = Convert.ToInt32(strPort)
                        Catch
                        End Try
                    End If

                    ' Only an IPv4 address is accepted. A host that resolves to IPv6 addresses
                    ' alone is reported and taken offline. A name that can't be resolved throws
                    ' into the Catch below, which shows the connect error form.
                    Dim addresslist() As IPAddress = Dns.GetHostAddresses(strNode)
                    Dim address As IPAddress
                    Dim V4Exist As Boolean = False
                    For Each address In addresslist
                        If address.AddressFamily = AddressFamily.InterNetwork Then
                            V4Exist = True
                            Exit For
                        End If
                    Next
                    If Not V4Exist Then
                        SetAsOffline()
                        Xceed.Wpf.Toolkit.MessageBox.Show("V4 IP Address Not Found", "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    ' The last argument is False on this first check; the retry after a failed
                    ' version probe passes True.
                    ConnectAttempt = CheckPreferredNetwork(strNode, PortToUse, PortBackupToUse, False)

                    If ENextConnectionType.NextConnectionType_TryNone = ConnectAttempt Then
                        'Show Connect Error Form
                        SetAsOffline()
                        Dim ConnectError As New FormServiceConnectError
                        ConnectError.Owner = parentMainWindow
                        ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                        ConnectError.ShowDialog()
                        Return False
                    ElseIf ENextConnectionType.NextConnectionType_UseTCP = ConnectAttempt Then
                        ' The port that will be used is shown in lime green, and the other label
                        ' goes back to the theme's text color, white for dark and black for light.
                        cbTCPPort.Foreground = Media.Brushes.LimeGreen
                        If DarkTheme Then
                            cbBackupPort.Foreground = Media.Brushes.White
                        Else
                            cbBackupPort.Foreground = Media.Brushes.Black
                        End If
                        ' Each client gets its own connection to the same port, so status polling,
                        ' tag value reads and the watch window don't share m_OPCWCF. The tag value
                        ' and watch window clients are opened only for the Tags configuration.
                        Dim oastcpclient As New OASTCPClient
                        oastcpclient.Connect(strNode, PortToUse)
                        m_OPCWCF = oastcpclient
                        Dim oastcpclientGetStatus As New OASTCPClient
                        oastcpclientGetStatus.Connect(strNode, PortToUse)
                        m_OPCWCFForGetStatus = oastcpclientGetStatus
                        If ConfigType.Tags = Me.ConfigurationType Then
                            Dim oastcpclientGetTagValue As New OASTCPClient
                            oastcpclientGetTagValue.Connect(strNode, PortToUse)
                            m_OPCWCFForGetTagValue = oastcpclientGetTagValue
                            Dim oastcpclientWatchWindow As New OASTCPClient
                            oastcpclientWatchWindow.Connect(strNode, PortToUse)
                            m_OPCWCFForWatchWindow = oastcpclientWatchWindow
                        End If
                    ElseIf ENextConnectionType.NextConnectionType_UseBackup = ConnectAttempt Then
                        'Use Backup Port
                        cbBackupPort.Foreground = Media.Brushes.LimeGreen
                        If DarkTheme Then
                            cbTCPPort.Foreground = Media.Brushes.White
                        Else
                            cbTCPPort.Foreground = Media.Brushes.Black
                        End If
                        ' Same as the TCP branch, except that every client connects to the backup
                        ' port.
                        Dim oastcpclient As New OASTCPClient
                        oastcpclient.Connect(strNode, PortBackupToUse)
                        m_OPCWCF = oastcpclient
                        Dim oastcpclientGetStatus As New OASTCPClient
                        oastcpclientGetStatus.Connect(strNode, PortBackupToUse)
                        m_OPCWCFForGetStatus = oastcpclientGetStatus
                        If ConfigType.Tags = Me.ConfigurationType Then
                            Dim oastcpclientGetTagValue As New OASTCPClient
                            oastcpclientGetTagValue.Connect(strNode, PortBackupToUse)
                            m_OPCWCFForGetTagValue = oastcpclientGetTagValue
                            Dim oastcpclientWatchWindow As New OASTCPClient
                            oastcpclientWatchWindow.Connect(strNode, PortBackupToUse)
                            m_OPCWCFForWatchWindow = oastcpclientWatchWindow
                        End If
                    ElseIf ENextConnectionType.NextConnectionType_UseWCF = ConnectAttempt Then
                        ' A license host can't take the WCF path, so this result is handled like a
                        ' failed connect: offline, error form, False.
                        If True = SetAsLicenseHost Then
                            SetAsOffline()
                            Dim ConnectError As New FormServiceConnectError
                            ConnectError.Owner = parentMainWindow
                            ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                            ConnectError.ShowDialog()
                            Return False
                        End If
                        If DarkTheme Then
                            cbTCPPort.Foreground = Media.Brushes.White
                        Else
                            cbTCPPort.Foreground = Media.Brushes.Black
                        End If
                        If DarkTheme Then
                            cbBackupPort.Foreground = Media.Brushes.White
                        Else
                            cbBackupPort.Foreground = Media.Brushes.Black
                        End If
                        'Use WCF Here
                        Dim strIPEndPoint As String = strNode & ":58724"  'For now use the default port.  
                        ' Only the node name is reused here. Both configured ports and any port
                        ' from the node string are ignored, and the service path is fixed.
                        Dim WcfTcpUri As New Uri("net.tcp://" & strIPEndPoint & "/WelreZoService/OPCWCF/")
                        Dim EndPointAddress As New EndpointAddress(WcfTcpUri, {})
                        Dim NetTcpBinding As New NetTcpBinding
                        ' Security is off, and the message size and reader quotas are raised to
                        ' their maxima so large replies are not rejected. The quotas are applied
                        ' through reflection on the ReaderQuotas property.
                        NetTcpBinding.Security.Mode = SecurityMode.None
                        NetTcpBinding.MaxReceivedMessageSize = 2147483647
                        Dim xmlRQuotas As New XmlDictionaryReaderQuotas()
                        xmlRQuotas.MaxArrayLength = Integer.MaxValue
                        xmlRQuotas.MaxBytesPerRead = Integer.MaxValue
                        xmlRQuotas.MaxDepth = Integer.MaxValue
                        CType(NetTcpBinding, Object).GetType().GetProperty("ReaderQuotas").SetValue(NetTcpBinding, xmlRQuotas, Nothing)

                        NetTcpBinding.Security.Mode = SecurityMode.None
                        ' Each client gets its own ChannelFactory. The one-hour operation timeout
                        ' is set only when the factory already reports Opened after CreateChannel.
                        Dim oChannelFactory1 As New ChannelFactory(Of IOPCWCF)(NetTcpBinding, EndPointAddress)
                        m_OPCWCF = oChannelFactory1.CreateChannel
                        If oChannelFactory1.State = CommunicationState.Opened Then
                            DirectCast(m_OPCWCF, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                        End If
                        Dim oChannelFactoryOPCWCF1 As New ChannelFactory(Of IOPCWCF)(NetTcpBinding, EndPointAddress)
                        m_OPCWCFForGetStatus = oChannelFactoryOPCWCF1.CreateChannel
                        If oChannelFactoryOPCWCF1.State = CommunicationState.Opened Then
                            DirectCast(m_OPCWCFForGetStatus, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                        End If

                        ' As with TCP, the tag value and watch window channels exist only for the
                        ' Tags configuration, so those two fields stay Nothing in other
                        ' configurations.
                        If ConfigType.Tags = Me.ConfigurationType Then
                            Dim oChannelFactoryOPCWCFForTags As New ChannelFactory(Of IOPCWCF)(NetTcpBinding, EndPointAddress)
                            m_OPCWCFForGetTagValue = oChannelFactoryOPCWCFForTags.CreateChannel
                            If oChannelFactoryOPCWCFForTags.State = CommunicationState.Opened Then
                                DirectCast(m_OPCWCFForGetTagValue, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                            End If
                            Dim oChannelFactoryOPCWCFWatchWindow As New ChannelFactory(Of IOPCWCF)(NetTcpBinding, EndPointAddress)
                            m_OPCWCFForWatchWindow = oChannelFactoryOPCWCFWatchWindow.CreateChannel
                            If oChannelFactoryOPCWCFWatchWindow.State = CommunicationState.Opened Then
                                DirectCast(m_OPCWCFForWatchWindow, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                            End If
                        End If
                    End If
                Catch
                    ' Any exception while resolving or connecting ends here. SetAsOffline drops
                    ' whatever clients were made, and the connect error form is shown modally over
                    ' the main window.
                    SetAsOffline()
                    Dim ConnectError As New FormServiceConnectError
                    ConnectError.Owner = parentMainWindow
                    ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                    ConnectError.ShowDialog()
                    Return False
                End Try
            End If
            Try

                ' The version probe is tried first as a protobuf packet. ProtobufFailure records
                ' an exception or an invalid reply, and the older object-array call is then tried.
                Dim ProtobufFailure As Boolean = False
                Try

                    Dim ms3 As New MemoryStream

                    Dim helloPacket As New FENREVELPacket
                    ' A remote host is addressed with packet version 2, remote-request mode and
                    ' the host name; the base service gets packet version 1.
                    If "" <> m_RemoteSCADAHostNameSelected Then
                        helloPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        helloPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        helloPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        helloPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If


                    helloPacket.CommandNumber = 319 'GetVersionAndRuntimeStatus will return Version_Runtime_License object
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms3, helloPacket)
                    Dim bytearray() As Byte = ms3.ToArray
                    ' The network credentials come from NetworkNode, the base node, even when the
                    ' packet is routed to a remote host.
                    Dim up As ClassUserAndPassword = ModuleNetworkConnect.getNetworkUserAndPassword(NetworkNode)

                    ' The reply bytes are a serialized Version_Runtime_License, read below. The
                    ' last argument tells the service whether the call targets a remote host.
                    bytearray = m_OPCWCF.SecureFENREVELProtobuf(bytearray, up.User, up.PasswordEncrypted, ("" <> m_RemoteSCADAHostNameSelected))
                    Dim ms2 As New MemoryStream(bytearray)
                    Dim VerObj As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(ms2)
                    ' A version below 1 counts as a failed probe, the same as an exception, so
                    ' none of the fields are taken from this reply.
                    If VerObj.Version < 1 Then
                        ProtobufFailure = True
                    Else
                        Version = VerObj.Version
                        RuntimeState = VerObj.Runtime
                        LicenseString = VerObj.LicenseString
                        LicenseStatus = LicenseString
                        m_IsWinOS = VerObj.WinOS
                        m_IsLinuxOS = VerObj.LinuxOS
                        m_FENREVELAssemblyVersion = VerObj.AssemblyVersion
                        m_FENREVELWorkingDirectory = VerObj.BaseDirectory
                        MtcExpiration = VerObj.MtcExpirationString
                    End If
                Catch ex As Exception
                    ProtobufFailure = True
                End Try
                ' The fallback sends positional arguments. A local call is {1, name, args}, and a
                ' remote call is {2, 1, host, "", name, args}. Both carry the single client
                ' argument 6.
                If ProtobufFailure Then
                    Try
                        Dim Results() As Object = New Object() {}
                        Dim oArgs(2) As Object
                        Dim oArgsFromClient(0) As Object
                        oArgsFromClient(0) = 6
                        If "" <> m_RemoteSCADAHostNameSelected Then
                            ReDim oArgs(5)
                            oArgs(0) = 2
                            oArgs(1) = 1
                            oArgs(2) = m_RemoteSCADAHostNameSelected
                            oArgs(3) = ""
                            oArgs(4) = "GetVersionInRuntimeAndLicenseString"
                            oArgs(5) = oArgsFromClient
                        Else
                            oArgs(0) = 1
                            oArgs(1) = "GetVersionInRuntimeAndLicenseString"
                            oArgs(2) = oArgsFromClient
                        End If
                        Results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(oArgs)))
                        ' Results 0 to 2 are read in every case. Later indexes are read only from
                        ' the version that provides them: 3 from 186, 5 and 6 from 271, 7 and 8
                        ' from 275. Index 4 is not read. Older services are taken as Windows, not
                        ' Linux, with empty assembly version and working directory.
                        Version = CInt(Results(0))
                        RuntimeState = CBool(Results(1))
                        LicenseString = CStr(Results(2))
                        LicenseStatus = LicenseString
                        If Version >= 186 Then
                            MtcExpiration = CStr(Results(3))
                        End If
                        If Version >= 271 Then
                            m_IsWinOS = CBool(Results(5))
                            m_IsLinuxOS = CBool(Results(6))
                        Else
                            m_IsWinOS = True
                            m_IsLinuxOS = False
                        End If
                        If Version >= 275 Then
                            m_FENREVELAssemblyVersion = CStr(Results(7))
                            m_FENREVELWorkingDirectory = CStr(Results(8))
                        Else
                            m_FENREVELAssemblyVersion = ""
                            m_FENREVELWorkingDirectory = ""
                        End If
                    Catch exTCP1 As Exception
                        ' A fallback failure after a TCP connect gets one more chance on the
                        ' backup port. Ports are read again in the same way as the first connect,
                        ' because those earlier locals are out of scope here.
                        If ENextConnectionType.NextConnectionType_UseTCP = ConnectAttempt Then
                            Dim PortToUse As Integer = 58727
                            Dim BackupPort As Integer = 58737
                            Try
                                BackupPort = Convert.ToInt32(tbBackupPort.Text)
                            Catch
                            End Try
                            If True = SetAsLicenseHost Then
                                PortToUse = m_TCPPortNumberLicenseHost
                                Try
                                    PortToUse = Convert.ToInt32(tbTCPPortLicenseHost.Text)
                                Catch

                                End Try
                            Else
                                Try
                                    PortToUse = Convert.ToInt32(tbTCPPort.Text)

                                Catch

                                End Try
                            End If
                            Dim PortToCheck As Integer = PortToUse
                            Dim PortBackupToCheck As Integer = BackupPort
                            Dim strTCPNode As String = NetworkNode
                            ' The node string is split by the same rules as before. The port found
                            ' in it replaces only the primary port passed to the check.
                            Dim Pos As Integer = NetworkNode.LastIndexOf(":")
                            If Pos > -1 Then
                                Dim strPort As String = NetworkNode.Remove(0, Pos + 1)
                                strTCPNode = NetworkNode.Remove(Pos)
                                'check for an ipv6 address
                                Pos = strTCPNode.LastIndexOf(":")
                                If Pos > -1 Then
                                    strPort = strTCPNode.Remove(0, Pos + 1)
                                    strTCPNode = strTCPNode.Remove(Pos)
                                End If
                                Try
                                    PortToCheck = Convert.ToInt32(strPort)
                                Catch
                                End Try
                            End If
                            ' The True argument marks this as the retry after a failed probe. Only
                            ' UseBackup leads to a reconnect; every other result resets both port
                            ' labels.
                            ConnectAttempt = CheckPreferredNetwork(strTCPNode, PortToCheck, PortBackupToCheck, True)
                            If ENextConnectionType.NextConnectionType_UseBackup = ConnectAttempt Then
                                'Use Backup Port
                                cbBackupPort.Foreground = Media.Brushes.LimeGreen
                                If DarkTheme Then
                                    cbTCPPort.Foreground = Media.Brushes.White
                                Else
                                    cbTCPPort.Foreground = Media.Brushes.Black
                                End If
                                ' The clients on the primary port are closed before new ones
                                ' replace them, so those connections aren't left open.
                                CloseService(m_OPCWCF)
                                CloseService(m_OPCWCFForGetStatus)
                                CloseService(m_OPCWCFForGetTagValue)
                                CloseService(m_OPCWCFForWatchWindow)
                                Dim oastcpclient As New OASTCPClient
                                oastcpclient.Connect(strTCPNode, PortBackupToCheck)
                                m_OPCWCF = oastcpclient
                                Dim oastcpclientGetStatus As New OASTCPClient
                                oastcpclientGetStatus.Connect(strTCPNode, PortBackupToCheck)
                                m_OPCWCFForGetStatus = oastcpclientGetStatus
                                If ConfigType.Tags = Me.ConfigurationType Then
                                    Dim oastcpclientGetTagValue As New OASTCPClient
                                    oastcpclientGetTagValue.Connect(strTCPNode, PortBackupToCheck)
                                    m_OPCWCFForGetTagValue = oastcpclientGetTagValue
                                    Dim oastcpclientWatchWindow As New OASTCPClient
                                    oastcpclientWatchWindow.Connect(strTCPNode, PortBackupToCheck)
                                    m_OPCWCFForWatchWindow = oastcpclientWatchWindow
                                End If

                                ' The protobuf probe is repeated over the new backup clients, and
                                ' its reply is handled exactly as in the first probe.
                                Dim ms3 As New MemoryStream

                                Dim helloPacket As New FENREVELPacket
                                If "" <> m_RemoteSCADAHostNameSelected Then
                                    helloPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    helloPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    helloPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    helloPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                helloPacket.CommandNumber = 319 'GetVersionAndRuntimeStatus will return Version_Runtime_License object
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms3, helloPacket)
                                Dim bytearray() As Byte = ms3.ToArray
                                Dim up As ClassUserAndPassword = ModuleNetworkConnect.getNetworkUserAndPassword(NetworkNode)

                                bytearray = m_OPCWCF.SecureFENREVELProtobuf(bytearray, up.User, up.PasswordEncrypted, ("" <> m_RemoteSCADAHostNameSelected))
                                Dim ms2 As New MemoryStream(bytearray)
                                Dim VerObj As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(ms2)
                                ' A reply below 1 leaves Version at its earlier value, which is 0
                                ' if nothing was read yet, so the rethrow below fires.
                                If VerObj.Version < 1 Then
                                    ProtobufFailure = True
                                Else
                                    Version = VerObj.Version
                                    RuntimeState = VerObj.Runtime
                                    LicenseString = VerObj.LicenseString
                                    LicenseStatus = LicenseString
                                    m_IsWinOS = VerObj.WinOS
                                    m_IsLinuxOS = VerObj.LinuxOS
                                    m_FENREVELAssemblyVersion = VerObj.AssemblyVersion
                                    m_FENREVELWorkingDirectory = VerObj.BaseDirectory
                                    MtcExpiration = VerObj.MtcExpirationString
                                End If


                            Else
                                ' No backup port is available, so both port labels go back to the
                                ' theme color and the rethrow below ends the connect.
                                If DarkTheme Then
                                    cbTCPPort.Foreground = Media.Brushes.White
                                Else
                                    cbTCPPort.Foreground = Media.Brushes.Black
                                End If
                                If DarkTheme Then
                                    cbBackupPort.Foreground = Media.Brushes.White
                                Else
                                    cbBackupPort.Foreground = Media.Brushes.Black
                                End If
                            End If
                        End If
                        ' The fallback's exception is rethrown unless the connect switched to the
                        ' backup port and a version of 1 or more was read. Every other outcome
                        ' reaches the outer Catch and the connect error form.
                        If ENextConnectionType.NextConnectionType_UseBackup <> ConnectAttempt OrElse Version < 1 Then Throw
                    End Try

                End If




                ' Below 259 the service is refused outright. From 259 to 264 the GetVersion call
                ' is made once more, and the service is refused only if its second result is True.
                ' From 265 on no extra call is made.
                If Version < 259 Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Update " & OEM_Engine_Service & " or use Classic Configure application.", OEM_Engine_Service & " Version Too Old", MessageBoxButton.OK, MessageBoxImage.Error)
                    SetAsOffline()
                    Return False
                End If
                If Version < 265 Then
                    Dim ShowAsBroken As Boolean = False
                    Dim oArgs(2) As Object
                    Dim oArgsFromClient(0) As Object
                    oArgsFromClient(0) = 6
                    If "" <> m_RemoteSCADAHostNameSelected Then
                        ReDim oArgs(5)
                        oArgs(0) = 2
                        oArgs(1) = 1
                        oArgs(2) = m_RemoteSCADAHostNameSelected
                        oArgs(3) = ""
                        oArgs(4) = "GetVersion"
                        oArgs(5) = oArgsFromClient
                    Else
                        oArgs(0) = 1
                        oArgs(1) = "GetVersion"
                        oArgs(2) = oArgsFromClient
                    End If
                    Dim Results() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(oArgs)))
                    ' A one-element reply leaves ShowAsBroken False, so the connect continues.
                    If Results.GetLength(0) > 1 Then
                        ShowAsBroken = Results(1)
                    End If
                    If True = ShowAsBroken Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Update " & OEM_Engine_Service & " or use Classic Configure application.", OEM_Engine_Service & " Version Too Old", MessageBoxButton.OK, MessageBoxImage.Error)
                        SetAsOffline()
                        Return False
                    End If
                End If
                ' Login and security checks run only from version 186. A login is needed when no
                ' network user is stored for the node or when VerifyLogInUser supplies credentials
                ' to check. With Or, both sides are evaluated every time.
                If Version >= 186 Then
                    If False = ModuleNetworkConnect.CheckForNetworkUser(NetworkNode) Or True = VerifyLogInUser Then
                        Dim bGotLogin As Boolean = False
                        Dim strUser As String = ""
                        Dim strPassword As String = ""
                        If True = VerifyLogInUser Then
                            strUser = UserToVerify
                            strPassword = PasswordToVerify
                            bGotLogin = True
                        Else
                            Dim LogIn As New dlgLogin
                            LogIn.Owner = parentMainWindow
                            LogIn.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                            LogIn.cbNetworkNode.Visibility = Windows.Visibility.Hidden
                            ' WPF label content treats the first underscore as an access-key
                            ' marker. Adding one in front lets the node's own underscore show, so
                            ' "my_node" is displayed as "my_node" rather than "mynode".
                            Dim WelreZoNode As String = NetworkNode
                            If WelreZoNode.Contains("_") Then
                                WelreZoNode = "_" & WelreZoNode
                            End If
                            LogIn.labelnetwork.Content = WelreZoNode
                            LogIn.row2.Height = New GridLength(0)
                            LogIn.Title = "Log Into Network Node"
                            If True = LogIn.ShowDialog().Value Then
                                strUser = LogIn.tbUser.Text
                                strPassword = LogIn.tbPassword.Password
                                bGotLogin = True
                            End If
                        End If
                        ' The credentials are checked against the service only from version 302
                        ' with protobuf. Otherwise a confirmed dialog is accepted without any
                        ' call, and ModuleNetworkConnect.LogIn isn't called. Declining the dialog
                        ' takes the form offline.
                        If True = bGotLogin Then
                            If Version >= 302 And m_OPCWCF.UseProtobuf Then
                                Dim PasswordEncrypted As String = ""
                                If "" <> strPassword Then
                                    ' Only a non-empty password is encrypted; an empty one is sent
                                    ' as an empty string.
                                    Dim ks2 As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                    PasswordEncrypted = ks2.EncryptData(strPassword)
                                End If


                                Dim Repeat As Boolean = True
                                Dim Counter As Integer = 0
                                ' The loop resends until the service answers "Success", the user
                                ' cancels the retry dialog, or the counter passes 5. Counter
                                ' starts at 0 and rises after each failure. Failures one to six
                                ' each show the dialog, and the seventh takes the form offline and
                                ' returns False.
                                While Repeat
                                    Dim loginAttempt As New Ver_User_Pass
                                    loginAttempt.Version = 1
                                    ' From 311 the user name and password stay out of the payload
                                    ' and travel only as arguments of SecureFENREVELProtobuf.
                                    If Version < 311 Then
                                        loginAttempt.UserName = strUser
                                        loginAttempt.EncryptedPassword = PasswordEncrypted
                                    End If
                                    Dim ms3 As New MemoryStream
                                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms3, loginAttempt)
                                    Dim bytearrayOfLoginAttempt() As Byte = ms3.ToArray

                                    Dim HelloPacket As New FENREVELPacket
                                    ' This login always goes to the base service as packet version
                                    ' 1, with the remote flag False, even when a remote host is
                                    ' selected.
                                    HelloPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                    HelloPacket.CommandNumber = 383
                                    HelloPacket.DataAsBytes = bytearrayOfLoginAttempt
                                    Dim ms4 As New MemoryStream
                                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms4, HelloPacket)
                                    Dim bytearrayOfHelloPacket() As Byte = ms4.ToArray

                                    Dim results() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytearrayOfHelloPacket, strUser, PasswordEncrypted, False)

                                    Dim ms2 As New MemoryStream(results)
                                    Dim ReturnResult() As String = ProtoBuf.Serializer.Deserialize(Of String())(ms2)
                                    If "Success" <> ReturnResult(0) Then
                                        If Counter > 5 Then
                                            'Cancel
                                            SetAsOffline()
                                            Repeat = False
                                            Xceed.Wpf.Toolkit.MessageBox.Show(ReturnResult(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                            Return False
                                        End If
                                        Dim LogIn As New dlgLogin
                                        LogIn.Owner = parentMainWindow
                                        LogIn.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                                        LogIn.cbNetworkNode.Visibility = Windows.Visibility.Hidden
                                        ' The retry dialog shows the service's failure message
                                        ' (element 1) in yellow where the node name normally
                                        ' appears.
                                        LogIn.labelnetwork.Content = ReturnResult(1)
                                        LogIn.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                        LogIn.row2.Height = New GridLength(0)
                                        LogIn.Title = "Authentication Failure"
                                        If True = LogIn.ShowDialog().Value Then
                                            strUser = LogIn.tbUser.Text
                                            strPassword = LogIn.tbPassword.Password
                                            If "" <> strPassword Then
                                                Dim ks2 As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                                PasswordEncrypted = ks2.EncryptData(strPassword)
                                            Else
                                                PasswordEncrypted = ""
                                            End If
                                        Else
                                            ' Cancelling only ends the loop. The method goes on to
                                            ' the next checks without a successful login here and
                                            ' without calling ModuleNetworkConnect.LogIn.
                                            Repeat = False
                                        End If
                                        Counter = Counter + 1
                                    Else
                                        ' The accepted user and plain-text password are handed to
                                        ' ModuleNetworkConnect.LogIn for this node, and the main
                                        ' window's login label switches to the log-off name.
                                        ModuleNetworkConnect.LogIn(strUser, strPassword, NetworkNode)
                                        parentMainWindow.lblLogin.Content = "Log Off - " & ModuleNetworkConnect.GetLogOffName()
                                        Repeat = False
                                    End If
                                End While
                            End If
                        Else
                            SetAsOffline()
                            Return False
                        End If
                    End If
                    'Check for initial tasks

                    Dim SkipcheckMTCandSecurity As Boolean = False
                    ' When the message starts with one of these four texts, the stored-credential
                    ' check below is skipped. The same four texts choose the security layout of
                    ' the form further down.
                    If "" <> MtcExpiration Then
                        If MtcExpiration.StartsWith("Run AdminCreate") Then
                            SkipcheckMTCandSecurity = True
                        ElseIf MtcExpiration.StartsWith("Create an Admin User.") Then
                            SkipcheckMTCandSecurity = True
                        ElseIf MtcExpiration.StartsWith("Create an Admin Security Group and User.") Then
                            SkipcheckMTCandSecurity = True
                        ElseIf MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                            SkipcheckMTCandSecurity = True
                        End If
                    End If
                    ' The credentials stored for the node are checked against the service, even
                    ' right after a login above, with the same seven-failure limit as the first
                    ' loop.
                    If False = SkipcheckMTCandSecurity Then
                        If Version >= 302 And m_OPCWCF.UseProtobuf Then
                            Dim repeat As Boolean = True
                            Dim counter As Integer = 0
                            Dim upLocal As ClassUserAndPassword = ModuleNetworkConnect.getNetworkUserAndPassword(NetworkNode)
                            Dim ReadUser As String = upLocal.User
                            Dim ReadPass As String = upLocal.PasswordEncrypted

                            While repeat
                                Dim loginAttempt As New Ver_User_Pass
                                loginAttempt.Version = 1
                                ' Up to 310 the credentials go in the payload. From 311 a remote
                                ' host gets an empty user and the ComputeABAsString value, and a
                                ' local call puts neither in the payload.
                                If Version < 311 Then
                                    loginAttempt.UserName = ReadUser
                                    loginAttempt.EncryptedPassword = ReadPass

                                ElseIf "" <> m_RemoteSCADAHostNameSelected Then
                                    'This is a remote SCADA Hosting Connect to the remote Windows HMI and each windows user connecting has the 
                                    'FENREVELService username and password to access that windows HMI.
                                    loginAttempt.UserName = ""
                                    loginAttempt.EncryptedPassword = ABFunctions.ComputeABAsString(ReadUser, ReadPass)
                                End If
                                Dim ms3 As New MemoryStream
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms3, loginAttempt)
                                Dim bytearrayOfLoginAttempt() As Byte = ms3.ToArray

                                Dim HelloPacket As New FENREVELPacket
                                If "" <> m_RemoteSCADAHostNameSelected Then
                                    HelloPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    HelloPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    HelloPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    HelloPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                HelloPacket.CommandNumber = 383
                                HelloPacket.DataAsBytes = bytearrayOfLoginAttempt
                                Dim ms4 As New MemoryStream
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms4, HelloPacket)
                                Dim bytearrayOfHelloPacket() As Byte = ms4.ToArray
                                ' The credentials also travel as call arguments, and the remote
                                ' flag is set when a host is selected, unlike the first login
                                ' loop.
                                Dim results() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytearrayOfHelloPacket, ReadUser, ReadPass, "" <> m_RemoteSCADAHostNameSelected)
                                Dim ms2 As New MemoryStream(results)
                                Dim ReturnResult() As String = ProtoBuf.Serializer.Deserialize(Of String())(ms2)
                                If "Success" <> ReturnResult(0) Then
                                    If counter > 5 Then
                                        SetAsOffline()
                                        repeat = False
                                        Xceed.Wpf.Toolkit.MessageBox.Show(ReturnResult(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Return False
                                    End If
                                    ' With m_DoNotShowLogIn set, no dialog is shown. The same
                                    ' credentials are resent until the counter passes 5, and the
                                    ' connect then fails.
                                    If Not m_DoNotShowLogIn Then
                                        Dim LogIn As New dlgLogin
                                        LogIn.Owner = parentMainWindow
                                        LogIn.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                                        LogIn.cbNetworkNode.Visibility = Windows.Visibility.Hidden
                                        LogIn.labelnetwork.Content = ReturnResult(1)
                                        LogIn.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                        LogIn.row2.Height = New GridLength(0)
                                        LogIn.Title = "Authentication Failure"
                                        If True = LogIn.ShowDialog().Value Then
                                            ReadUser = LogIn.tbUser.Text
                                            Dim tempPassword As String = LogIn.tbPassword.Password
                                            If "" <> tempPassword Then
                                                Dim ks2 As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                                ReadPass = ks2.EncryptData(tempPassword)
                                            Else
                                                ReadPass = ""
                                            End If
                                        Else
                                            ' Unlike the first login loop, cancelling here takes
                                            ' the form offline and fails the connect.
                                            SetAsOffline()
                                            Return False
                                        End If
                                    End If
                                    counter = counter + 1
                                Else
                                    ' ReadPass holds the encrypted form, so it is decrypted back
                                    ' to plain text before being handed to
                                    ' ModuleNetworkConnect.LogIn, as in the first loop.
                                    Dim ReadPassword As String = ""
                                    If "" <> ReadPass Then
                                        Dim ks2 As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        ReadPassword = ks2.DecryptData(ReadPass)
                                    End If
                                    ModuleNetworkConnect.LogIn(ReadUser, ReadPassword, NetworkNode)
                                    parentMainWindow.lblLogin.Content = "Log Off - " & ModuleNetworkConnect.GetLogOffName()
                                    repeat = False
                                End If
                            End While
                        End If
                    End If
                    ' Any non-empty message from the service builds the maintenance form. The
                    ' message prefix sets its layout, its button text and width, and which
                    ' follow-up action is flagged.
                    If "" <> MtcExpiration Then
                        Dim AddAdminUser As Boolean = False
                        Dim AddSecurityGroupAndAdmin As Boolean = False
                        Dim AutoStartItemEngineOnAdminCreate As Boolean = False
                        Dim expForm As New FormMaintenanceExpiration
                        expForm.Owner = parentMainWindow
                        expForm.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                        If MtcExpiration.StartsWith("Run AdminCreate") Or
                            MtcExpiration.StartsWith("Create an Admin Security Group and User.") Or
                            MtcExpiration.StartsWith("Create an Admin User.") Or
                            MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                            expForm.ViewSecurity.Visibility = Windows.Visibility.Visible
                            expForm.Mtc.Visibility = Windows.Visibility.Hidden
                            expForm.Security.Visibility = Windows.Visibility.Visible
                            expForm.Title = "Security Warning"
                            If MtcExpiration.StartsWith("Run AdminCreate") Then
                                If NetworkNode.ToLower = "localhost" Or NetworkNode = "127.0.0.1" Then
                                    AutoStartItemEngineOnAdminCreate = True
                                    expForm.OKButton.Content = "Run App"
                                Else
                                    expForm.OKButton.Content = "OK"
                                End If
                                expForm.OKButton.Width = 100
                            ElseIf MtcExpiration.StartsWith("Create an Admin User.") Then
                                expForm.OKButton.Content = "Add User"
                                expForm.OKButton.Width = 100
                                AddAdminUser = True
                            ElseIf MtcExpiration.StartsWith("Create an Admin Security Group and User.") Then
                                expForm.OKButton.Content = "Add Security Group"
                                expForm.OKButton.Width = 150
                                AddSecurityGroupAndAdmin = True
                            ElseIf MtcExpiration.StartsWith("Disable the Default Security Group.") Then
                                expForm.OKButton.Content = "Set Default Security"
                                expForm.OKButton.Width = 150
                                AddSecurityGroupAndAdmin = True
                            End If
                        ElseIf MtcExpiration.StartsWith("Update Configure App and .NET Assemblies to the latest version, then disable Classic") Or MtcExpiration.StartsWith("Classic") Then
                            expForm.Mtc.Visibility = Windows.Visibility.Hidden
                            expForm.Title = "Upgrade Network Communications."
                        End If

                        expForm.LabelExpiration.Content = MtcExpiration
                        expForm.ShowDialogsOverTitleBar = True
                        ' An admin user is required. Outside the Users configuration the form goes
                        ' offline and the users configuration opens for this node. Inside Users
                        ' the maintenance form isn't shown, and the connect goes on so the user
                        ' can be added here.
                        If AddAdminUser Then
                            If ConfigType.Users <> ConfigurationType Then
                                SetAsOffline()
                                Xceed.Wpf.Toolkit.MessageBox.Show("Please create an Admin user first." & vbCrLf & "This is required to proceed.", "Create Admin User", MessageBoxButton.OK, MessageBoxImage.Error)
                                parentMainWindow.LaunchConfigUsers(NetworkNode, "")
                                Return False
                            End If
                        ElseIf AutoStartItemEngineOnAdminCreate Then
                            ' The form goes offline before AdminCreate.exe is started from the
                            ' engine folder under the application directory. The method returns
                            ' False whether or not the start worked, and a start error is only
                            ' shown.
                            SetAsOffline()
                            Try
                                Process.Start(AppDomain.CurrentDomain.BaseDirectory & "FENREVEL Engine\AdminCreate.exe")
                            Catch ex As Exception
                                Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "AdminCreate", MessageBoxButton.OK, MessageBoxImage.Error)
                            End Try
                            Return False

                        ElseIf True = expForm.ShowDialog().Value Then
                            If True = AddSecurityGroupAndAdmin Then
                                If ConfigType.Security <> ConfigurationType And ConfigType.Users <> ConfigurationType Then
                                    SetAsOffline()
                                    parentMainWindow.MnuConfigureSecurity_Click(Nothing, Nothing)
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If


                ' A remote connect marks the cloud button green and keeps the base version
                ' unchanged; a local connect records the base version. Both then set the version
                ' that the service calls check.
                If "" <> m_RemoteSCADAHostNameSelected Then
                    btnSelectLiveDataCloud.Background = Media.Brushes.Green
                    LDCIsSelected = True
                Else
                    m_LastSelectedWelreZoVersion = Version
                    Me.btnSelectNetworkNode.Background = Media.Brushes.Green
                End If
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Version
                ' For Security and Users, Load and Save are hidden from version 312 on and shown
                ' for versions 1 to 311.
                If ConfigType.Security = Me.ConfigurationType Or ConfigType.Users = Me.ConfigurationType Then
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 312 Then
                        btnLoad.Visibility = Windows.Visibility.Hidden
                        btnSave.Visibility = Windows.Visibility.Hidden
                    ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA > 0 Then
                        btnLoad.Visibility = Windows.Visibility.Visible
                        btnSave.Visibility = Windows.Visibility.Visible
                    End If
                End If

                ' The container host license configuration skips the remote-host lookup, and so
                ' does a connect that already targets a remote host.
                If ConfigType.ContainerHostLicense = Me.ConfigurationType Then

                ElseIf "" = m_RemoteSCADAHostNameSelected Then
                    Dim results() As Object
                    Dim ConnectedNodes As String()
                    Try
                        Dim up As ClassUserAndPassword = ModuleNetworkConnect.getNetworkUserAndPassword(NetworkNode)
                        ' With version 300 or higher and protobuf, command 27 returns
                        ' Connected_Nodes. Its fields are copied into the same two-element
                        ' {result, nodes} layout as the object-array reply, so one block below
                        ' handles both.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim ms3 As New MemoryStream
                            Dim loginAttempt As New Ver_User_Pass
                            loginAttempt.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                loginAttempt.UserName = up.User
                                loginAttempt.EncryptedPassword = up.PasswordEncrypted
                            End If
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms3, loginAttempt)
                            Dim bytearrayOfLoginAttempt() As Byte = ms3.ToArray

                            Dim ms4 As New MemoryStream
                            Dim HelloPacket As New FENREVELPacket
                            HelloPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            HelloPacket.CommandNumber = 27
                            HelloPacket.DataAsBytes = bytearrayOfLoginAttempt
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms4, HelloPacket)
                            Dim bytearrayOfHelloPacket() As Byte = ms4.ToArray

                            ' Sent as packet version 1 with the remote flag False: the host list
                            ' always comes from the base service.
                            Dim results2() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytearrayOfHelloPacket, up.User, up.PasswordEncrypted, False)


                            Dim ms2 As New MemoryStream(results2)
                            Dim ReturnResult As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(ms2)
                            ReDim results(1)
                            results(0) = ReturnResult.Result
                            If ReturnResult.Nodes Is Nothing Then
                                ' ReDim to -1 makes a zero-length array, so a missing Nodes list
                                ' adds nothing to the drop-down below.
                                ReDim ConnectedNodes(-1)
                                results(1) = ConnectedNodes
                            Else
                                results(1) = ReturnResult.Nodes
                            End If
                        Else
                            Dim oArgs(2) As Object
                            oArgs(0) = 1
                            oArgs(1) = "SecureGetWelreZoObject"
                            Dim oArgsSecure(3) As Object
                            oArgsSecure(0) = 1
                            oArgsSecure(1) = up.User
                            oArgsSecure(2) = up.PasswordEncrypted
                            oArgsSecure(3) = "RemoteSCADAHostingNodesConnected"
                            oArgs(2) = oArgsSecure
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(oArgs)))

                        End If


                    Catch ex As Exception
                        ' A failed host-list request fails the whole connect, even though version
                        ' and login already passed.
                        SetAsOffline()
                        Dim ConnectError As New FormServiceConnectError
                        ConnectError.Owner = parentMainWindow
                        ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                        ConnectError.ShowDialog()
                        Return False
                    End Try
                    ' Only a "Success" reply with at least one host fills the drop-down, shows the
                    ' remote-host controls and selects the first entry. Any other reply leaves
                    ' them hidden as they were set at the start.
                    If Not results Is Nothing Then
                        If "Success" = results(0).ToString Then
                            ConnectedNodes = results(1)
                            If ConnectedNodes.GetLength(0) > 0 Then
                                For Each strNode As String In ConnectedNodes
                                    cbLiveDataCloud.Items.Add(strNode)
                                Next
                                cbLiveDataCloud.Visibility = Windows.Visibility.Visible
                                labelLiveDataCloud.Visibility = Windows.Visibility.Visible
                                btnSelectLiveDataCloud.Visibility = Windows.Visibility.Visible
                                cbLiveDataCloud.SelectedIndex = 0
                            End If
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Exceptions from the version, login, security and host-list steps end here,
                ' including the rethrow from the fallback probe, with the same offline handling
                ' and error form.
                SetAsOffline()
                Dim ConnectError As New FormServiceConnectError
                ConnectError.Owner = parentMainWindow
                ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                ConnectError.ShowDialog()
                Return False
            End Try
            ' Reached only when every check passed. The toolbars, license label and import button
            ' hidden at the start are shown again.
            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible
            btnOneClickImport.IsEnabled = True
            btnOneClickImport.Visibility = Windows.Visibility.Visible
            RuntimeStatus = RuntimeState
            ' The license text prefix decides the state. "Developer" sets the developer flag.
            ' "Software Maintenance" and "Number of Tags" are shown as errors but don't stop the
            ' connect.
            If LicenseString.StartsWith("Developer") Then
                m_DeveloperLicense = True
            Else
                m_DeveloperLicense = False
            End If
            lblLicense.Content = LicenseString
            If LicenseString.StartsWith("Software Maintenance") Then
                Xceed.Wpf.Toolkit.MessageBox.Show(LicenseString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            If LicenseString.StartsWith("Number of Tags") Then
                Xceed.Wpf.Toolkit.MessageBox.Show(LicenseString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' The outermost handler catches anything thrown outside the inner handlers, including
            ' in the success block above, and treats it as a failed connect.
            SetAsOffline()
            Dim ConnectError As New FormServiceConnectError
            ConnectError.Owner = parentMainWindow
            ConnectError.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ConnectError.ShowDialog()
            Return False
        End Try
        ' The status label is refreshed once more, now that RuntimeStatus holds the value read
        ' from the service.
        UpdateLabelWelreZoServiceStatus()
        Return True
    End Function

End Class
