Imports MahApps.Metro.Controls
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Xceed.Wpf.Toolkit
Imports QuameFen.OASTCP
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports ProtoBuf


''' <summary>
''' Dialog window that edits a list of ClassAlarmNode entries. In main-list mode it loads the list
''' from ModuleNetworkConnect.Settings_NodeList and writes it back there; otherwise it works only on
''' m_LocalAlarmNodeList.
''' </summary>
Public Class NetworkNodesBrowser


    Private m_NetworkNode As String
    ''' <summary>
    ''' Current connection to the node, either an OASTCPClient or a WCF channel. GetWelreZoService
    ''' reuses it when asked again for the same node string.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Version number taken from the node's GetVersion reply; only GetWelreZoService sets it.
    ''' </summary>
    Private m_LastSelectedWelreZoVersion As Integer
    ''' <summary>
    ''' Full node text, including any ":port" suffix, for which m_OPCWCF was last set up
    ''' successfully. Together with a non-Nothing m_OPCWCF it lets GetWelreZoService skip
    ''' reconnecting.
    ''' </summary>
    Private ServiceNodeRetrieved As String
    Private m_LoadedOnce As Boolean = False
    ''' <summary>
    ''' Working list kept in step with AlarmNodesListView. Adds and removes change it directly, so
    ''' Cancel does not undo them; OK and Remove rebuild it from the view.
    ''' </summary>
    Friend m_LocalAlarmNodeList As New List(Of ClassAlarmNode)

    Private m_ValidateNetworkNode As Boolean
    ''' <summary>
    ''' True means the list is backed by the settings node list and "localhost" and the browsed node
    ''' are protected; False means "localhost" is refused and removals are unrestricted.
    ''' </summary>
    Private m_IsMainNodeList As Boolean = True

    ''' <summary>
    ''' The mode is fixed at construction and decides whether settings are read and written anywhere
    ''' in the dialog.
    ''' </summary>
    Public Sub New(ByVal IsMainNodeList As Boolean)
        ' This call is required by the designer.




        Me.m_IsMainNodeList = IsMainNodeList

        InitializeComponent()

        'set fields that may not be saved to settings yet:
        Try
     
            ' Any exception while reading the last used port is swallowed, which leaves the
            ' designer's text in the box.
            TextBoxTCPPort.Text = ModuleNetworkConnect.LastUsedTCPPort
        Catch ex As Exception

        End Try
        ' The port box turns Firebrick whenever its text differs from the default primary port
        ' 58727, the same rule TextBoxTCPPort_LostFocus applies.
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If

    End Sub

    ''' <summary>
    ''' Checks run in order: localhost (secondary mode only), both port boxes, duplicate, then
    ''' optional live validation; the first failure returns without adding. The button stays
    ''' Firebrick until the node text is edited again.
    ''' </summary>
    Private Sub ButtonSelectNode_Click(sender As Object, e As EventArgs) Handles ButtonSelectNode.Click


        'validate and save node
        ButtonSelectNode.Background = Brushes.Firebrick
        ' ToLower makes the test case-insensitive, so "LocalHost" is rejected as well.
        If m_IsMainNodeList = False AndAlso tbNetworkNodes.Text.ToLower = "localhost" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("localhost is not needed for remote node access", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' IsNumeric also accepts text such as "1.5"; GetWelreZoService then falls back to its
        ' default port when Convert.ToInt32 throws on it.
        If IsNumeric(TextBoxTCPPort.Text) = False Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If IsNumeric(TextBoxBackupPort.Text) = False Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        m_NetworkNode = tbNetworkNodes.Text
        Dim AN As New ClassAlarmNode()
        'add the node if it is not already added
        For Each existingNode In m_LocalAlarmNodeList
            ' Exact, case-sensitive match on the node string; a duplicate returns silently with no
            ' message.
            If existingNode.AlarmNode = tbNetworkNodes.Text Then
                Return
            End If
        Next

        ' Only with validation checked does a connection attempt run. On failure
        ' FormServiceConnectError is shown modally, m_NetworkNode is cleared and nothing is added.
        If cbValidate.IsChecked Then
            If GetWelreZoService(m_NetworkNode) = False Then
                Dim connectResultForm = New FormServiceConnectError()
                connectResultForm.ShowDialog()
                m_NetworkNode = ""
                Return
            End If
        End If
        ' The same instance goes into both the view and m_LocalAlarmNodeList so that both hold the
        ' same entries.
        AN = New ClassAlarmNode(m_NetworkNode)
        AlarmNodesListView.Items.Add(AN)
        m_LocalAlarmNodeList.Add(AN)

    End Sub


    ''' <summary>
    ''' In main mode the local list is rebuilt from settings with duplicates dropped; for example,
    ''' settings ["localhost","A","A"] give localhost and A. In secondary mode the list is kept as
    ''' it was seeded. The view is then filled from the list.
    ''' </summary>
    Private Sub RefreshNodes()
        'Node list
        AlarmNodesListView.Items.Clear()
        ButtonSelectNode.Background = Brushes.Firebrick
        If m_IsMainNodeList Then
            m_LocalAlarmNodeList.Clear()
            If ModuleNetworkConnect.Settings_NodeList.Count > 0 Then
                For Each SettingsNode In ModuleNetworkConnect.Settings_NodeList
                    'add to available node list
                    Dim added As Boolean = False
                    For Each listNode In m_LocalAlarmNodeList
                        If listNode.AlarmNode = SettingsNode Then
                            added = True
                        End If
                    Next
                    If added = False Then
                        m_LocalAlarmNodeList.Add(New ClassAlarmNode(SettingsNode))
                    End If
                Next
            End If
        End If

        'Now add all nodes to listview and check for node in selected list 
        Try
            ' Items already in the view are skipped. An exception stops the fill and is swallowed,
            ' which can leave the view partly filled.
            For Each item In m_LocalAlarmNodeList
                If Not AlarmNodesListView.Items.Contains(item) Then
                    AlarmNodesListView.Items.Add(item)
                End If
            Next
        Catch ex As Exception

        End Try


    End Sub

    Private Sub AddItemDoubleClick(ByVal Sender As Object, ByVal e As MouseButtonEventArgs)
    End Sub

    Private Sub RemoveItemDoubleClick(ByVal Sender As Object, ByVal e As MouseButtonEventArgs)
    End Sub

    ''' <summary>
    ''' Syncs the validate checkbox from the saved setting and shows the RowLiveDataCloud row (28
    ''' pixels) or hides it (0) before filling the list.
    ''' </summary>
    Private Sub AlarmNodeBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Default (to avoid binding errors for iniicial raise of changed event)
        If ModuleNetworkConnect.Settings_LastSelectedNodeValidation Then
            cbValidate.IsChecked = True
        Else
            cbValidate.IsChecked = False
        End If
        'Do validate/refresh set
        If cbValidate.IsChecked = True Then
            m_ValidateNetworkNode = True
            RowLiveDataCloud.Height = New GridLength(28, GridUnitType.Pixel)

        Else
            m_ValidateNetworkNode = False
            RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)

        End If

        m_NetworkNode = tbNetworkNodes.Text

        RefreshNodes()
        m_LoadedOnce = True
    End Sub

    ''' <summary>
    ''' Returns True once a connection for NetworkNode is set up and a version query has been tried.
    ''' The steps are: close the old connection, parse ports, resolve the host to IPv4, let
    ''' CheckPreferredNetwork pick TCP, backup or WCF, connect, then ask for the version over
    ''' protobuf and fall back to the binary call. A failed version query alone does not make it
    ''' return False; any exception reaching the outer Catch does.
    ''' </summary>
    Private Function GetWelreZoService(ByVal NetworkNode As String) As Boolean

        'USE WCF service

        If m_OPCWCF IsNot Nothing And NetworkNode = ServiceNodeRetrieved Then
            Return True
        End If
        ButtonSelectNode.Background = Brushes.Firebrick
        ' Cleared before the attempt so that a failure leaves no stale match for the reuse check.
        ServiceNodeRetrieved = ""
        ' The previous connection is closed first; errors while closing are ignored.
        Try
            CloseService(m_OPCWCF)
            m_OPCWCF = Nothing
        Catch
        End Try

        Try
            'start reading
            ProgressRing.Visibility = Visibility.Visible
            ProgressRing.IsActive = True

            ' Defaults are used when the port boxes don't convert to Int32: 58737 for backup and
            ' 58727 for primary.
            Dim FENREVELBackupPort As Integer = 58737
            Dim OASTCPPort As Integer = 58727
            Try
                FENREVELBackupPort = Convert.ToInt32(TextBoxBackupPort.Text)
            Catch

            End Try
            Try
                OASTCPPort = Convert.ToInt32(TextBoxTCPPort.Text)
            Catch

            End Try


            ' PortToSave carries the backup port, and it is the port used for the backup
            ' connection.
            Dim PortToConnect As Integer = OASTCPPort
            Dim PortToSave As Integer = FENREVELBackupPort
            Dim LastNode = (NetworkNode)
            Dim PortNumberStr As String

            ' A port in the node text overrides the box, and up to two colons are stripped.
            ' "nodeA:6000" gives host "nodeA" and port 6000. "nodeA:5000:6000" first gives "6000",
            ' then host "nodeA" and port 5000, so 5000 is used. A non-numeric suffix keeps the
            ' box's port.
            Dim IndexOfPort As Integer = NetworkNode.LastIndexOf(":")
            If IndexOfPort > -1 Then
                PortNumberStr = NetworkNode.Remove(0, IndexOfPort + 1)
                LastNode = NetworkNode.Remove(IndexOfPort)
                'removing any extra colons
                IndexOfPort = LastNode.LastIndexOf(":")
                If IndexOfPort > -1 Then
                    PortNumberStr = LastNode.Remove(0, IndexOfPort + 1)
                    LastNode = LastNode.Remove(IndexOfPort)
                End If
                Try
                    PortToConnect = Convert.ToInt32(PortNumberStr)

                Catch
                End Try

            End If

            'first try to connect with quick TCP timeout procedure, then try to use the WCF protocol after whichever protocol worked last time
            Dim hostAddress() As IPAddress = Dns.GetHostAddresses(LastNode)


            ' The host needs at least one IPv4 address; the address found is not used afterwards,
            ' and the host name is passed on. A resolve failure throws into the outer Catch and
            ' returns False.
            Dim validNodeAddress As IPAddress
            Dim validAddrFound As Boolean = False

            For Each validNodeAddress In hostAddress
                If (validNodeAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                    validAddrFound = True
                    Exit For
                End If
            Next


            If validAddrFound = False Then
                ButtonSelectNode.Background = Brushes.Firebrick
                m_OPCWCF = Nothing
                ProgressRing.Visibility = Visibility.Collapsed
                ProgressRing.IsActive = False
                Return False
            End If


            ' Chooses the transport for this host and ports; the same call is made again with True
            ' in the binary fallback below.
            Dim PortOption = ModuleNetworkConnect.CheckPreferredNetwork(LastNode, PortToConnect, PortToSave, False)

            ' TryNone means no transport was found, so both checkboxes are reset and the method
            ' fails.
            If PortOption = ENextConnectionType.NextConnectionType_TryNone Then
                CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))

                ButtonSelectNode.Background = Brushes.Firebrick
                m_OPCWCF = Nothing
                ProgressRing.Visibility = Visibility.Collapsed
                ProgressRing.IsActive = False
                Return False
            End If

            ' The checkbox for the chosen transport is coloured LimeGreen and the other is reset.
            If PortOption = ENextConnectionType.NextConnectionType_UseTCP Then
                CheckBoxUseTCP.Foreground = Brushes.LimeGreen
                CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                Dim tcpClient As New OASTCP.OASTCPClient
                tcpClient.Connect(LastNode, PortToConnect)
                m_OPCWCF = tcpClient
            ElseIf PortOption = ENextConnectionType.NextConnectionType_UseBackup Then
                ' The backup transport connects the same TCP client type to the backup port
                ' instead of the primary.
                CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                Dim tcpClient As New OASTCP.OASTCPClient
                tcpClient.Connect(LastNode, PortToSave)
                m_OPCWCF = tcpClient
            ElseIf PortOption = ENextConnectionType.NextConnectionType_UseWCF Then
                CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                Dim serviceAddress = LastNode & ":58724"
                Dim binding_url = "net.tcp://" & serviceAddress & "/WelreZoService/OPCWCF/"
                Dim EPA = New EndpointAddress(New Uri(binding_url), New AddressHeader() {})
                Dim OPCWCFNetTCPBinding As New NetTcpBinding()


                OPCWCFNetTCPBinding.Security.Mode = SecurityMode.None
                ' The message size and reader quotas are raised to Int32.MaxValue (2147483647) so
                ' the binding's default limits don't reject large replies.
                Dim MaxReceivedMessageSize = 2147483647
                OPCWCFNetTCPBinding.MaxReceivedMessageSize = MaxReceivedMessageSize
                Dim quotas = New XmlDictionaryReaderQuotas()
                quotas.MaxArrayLength = Int32.MaxValue
                quotas.MaxBytesPerRead = Int32.MaxValue
                quotas.MaxDepth = Int32.MaxValue
                ' The quotas are assigned by reflection through the binding's ReaderQuotas
                ' property setter.
                OPCWCFNetTCPBinding.GetType().GetProperty("ReaderQuotas").SetValue(OPCWCFNetTCPBinding, quotas, Nothing)
                OPCWCFNetTCPBinding.Security.Mode = SecurityMode.None
                Dim OPCWCFChannelFactory = New ChannelFactory(Of IOPCWCF)(OPCWCFNetTCPBinding, EPA)

                m_OPCWCF = OPCWCFChannelFactory.CreateChannel()


                ' The one-hour operation timeout is applied only when the factory reports Opened.
                If OPCWCFChannelFactory.State = CommunicationState.Opened Then
                    CType(m_OPCWCF, IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                End If

            End If

            'now that we have network connectivity, get the FENREVEL version for communication consistency

            Dim networkUserPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(NetworkNode)
            Dim VersionNotSupported As Boolean = False
            Try

                ' The request is the integer 6, protobuf-serialized and wrapped in a
                ' FENREVELPacket with command GetFENREVELVersion. The reply is read as
                ' Response_GetVersion_6.
                Dim ms As New System.IO.MemoryStream
                Dim Version As Integer = 6
                Serializer.Serialize(Of Integer)(ms, Version)
                Dim SharedGetFENREVELVersionRequest As Byte() = ms.ToArray()


                Dim ms2 As New System.IO.MemoryStream
                Dim OP As New FENREVELPacket()
                OP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                OP.LDCMode = LDC_Handling_Modes.DoNotHandleLDC
                OP.CommandNumber = command.GetFENREVELVersion 'get FENREVEL version
                OP.DataAsBytes = SharedGetFENREVELVersionRequest
                Serializer.Serialize(Of FENREVELPacket)(ms2, OP)
                Dim SharedGetVersionData As Byte() = ms2.ToArray()

                ' Credentials come from GetNetworkUserAndPassword for the full node text, port
                ' suffix included.
                Dim ReceivedBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SharedGetVersionData, networkUserPassword.User, networkUserPassword.PasswordEncrypted, False)

                Dim ms3 As New System.IO.MemoryStream(ReceivedBytes)
                Dim ResponseVersion As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(ms3)
                ' A reported version below 1 is treated like a failed call and sends control to
                ' the binary fallback.
                If ResponseVersion.FENREVELVersion < 1 Then
                    VersionNotSupported = True
                Else
                    m_LastSelectedWelreZoVersion = ResponseVersion.FENREVELVersion
                End If
                'use version 1 or higher protocol buf

            Catch ex As Exception
                VersionNotSupported = True
            End Try


            ' The binary fallback sends {1, "GetVersion", {6}} through ClassByteConvert and takes
            ' the first returned element as the version.
            If VersionNotSupported Then
                Try
                    Dim receivedValues() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {6}})))
                    ' Use binary deserialisation if version is lower than the minimum version
                    'Get version 1 communication
                    m_LastSelectedWelreZoVersion = receivedValues(0)

                Catch ex As Exception
                    'reading failed this time, stay with binary and continue
                    'make sure backup tries as needed
                    If PortOption = ENextConnectionType.NextConnectionType_UseTCP Then
                        'try backup port here only if first try was tcp and this fails
                        PortOption = ModuleNetworkConnect.CheckPreferredNetwork(LastNode, PortToConnect, PortToSave, True)
                        ' The backup port is tried here only if the first transport was TCP and
                        ' the checker now picks backup. The protobuf version query is then
                        ' repeated on a new TCP client, and an exception here reaches the outer
                        ' Catch and returns False.
                        If PortOption = ENextConnectionType.NextConnectionType_UseBackup Then
                            'we are communicating with a backup
                            'TCP client connect:

                            CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))

                            ' The failed connection is closed before it is replaced with the
                            ' backup client.
                            CloseService(m_OPCWCF)
                            Dim tcpClient As New OASTCP.OASTCPClient
                            tcpClient.Connect(LastNode, PortToSave)
                            m_OPCWCF = tcpClient
                            'after creating a TCP connection, we need to send a first packet with our FENREVEL version
                            'now that we have network connectivity, get the FENREVEL version for communication consistency
                            Dim ms_v6 As New System.IO.MemoryStream
                            Serializer.Serialize(Of Integer)(ms_v6, 6)
                            Dim SharedGetVersion6 As Byte() = ms_v6.ToArray()
                            Dim ms2_v6 As New System.IO.MemoryStream
                            Dim OP6 As New FENREVELPacket()
                            OP6.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            OP6.LDCMode = LDC_Handling_Modes.DoNotHandleLDC
                            OP6.CommandNumber = command.GetFENREVELVersion 'get version
                            OP6.DataAsBytes = SharedGetVersion6
                            Serializer.Serialize(Of FENREVELPacket)(ms2_v6, OP6)
                            Dim SharedGetVersionData As Byte() = ms2_v6.ToArray()

                            Dim ReceivedBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SharedGetVersionData, networkUserPassword.User, networkUserPassword.PasswordEncrypted, False)

                            Dim ms3 As New System.IO.MemoryStream(ReceivedBytes)
                            Dim ResponseVersion As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(ms3)
                            If ResponseVersion.FENREVELVersion < 1 Then
                                VersionNotSupported = True
                            Else
                                m_LastSelectedWelreZoVersion = ResponseVersion.FENREVELVersion
                            End If
                        Else
                            'port was not verified backup, use tcp port
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                            ' Not switched to backup: colours are reset, the current connection is
                            ' kept and the method still returns True.
                            CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                        End If

                    End If

                End Try

            End If

        Catch ex As Exception
            ' Any unhandled failure closes and drops the connection so that the next call starts
            ' fresh.
            ButtonSelectNode.Background = Brushes.Firebrick
            CloseService(m_OPCWCF)
            m_OPCWCF = Nothing
            ProgressRing.Visibility = Visibility.Collapsed
            ProgressRing.IsActive = False
            Return False

        End Try



        ' The node is recorded only on success, which enables the reuse shortcut at the top.
        ServiceNodeRetrieved = NetworkNode
        ProgressRing.Visibility = Visibility.Collapsed
        ProgressRing.IsActive = False
        Return True
    End Function

    ''' <summary>
    ''' Any edit marks a pending add by turning the button green; a failed add or RefreshNodes turns
    ''' it back to Firebrick.
    ''' </summary>
    Private Sub tbNetworkNodes_Changed(sender As Object, e As TextChangedEventArgs) Handles tbNetworkNodes.TextChanged
        ButtonSelectNode.Background = Brushes.Green
    End Sub

    ''' <summary>
    ''' Rebuilds the local list from the view, skipping empty node text. In main mode it adds new
    ''' nodes to settings, removes settings entries missing from the view, then saves. Example:
    ''' settings [localhost, A, B] and view [localhost, A, C] give [localhost, A, C].
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        m_LocalAlarmNodeList.Clear()
        ' Used as a set keyed by node string to record which settings entries stay.
        Dim localNodeAdditionList As New Hashtable
        For Each nodeItem In AlarmNodesListView.Items
            Dim nodeItemList = CType(nodeItem, ClassAlarmNode)


            If nodeItemList.AlarmNode <> "" Then
                m_LocalAlarmNodeList.Add(nodeItemList)
                'add to nodeselect list
                If m_IsMainNodeList Then
                    If ModuleNetworkConnect.Settings_NodeList.Contains(nodeItemList.AlarmNode) = False Then
                        ModuleNetworkConnect.Settings_NodeList.Add(nodeItemList.AlarmNode)
                    End If
                    If Not localNodeAdditionList.Contains(nodeItemList.AlarmNode) Then
                        localNodeAdditionList.Add(nodeItemList.AlarmNode, nodeItemList.AlarmNode)
                    End If

                End If
            End If


        Next

        'remove all nodes that are in the settings_list that are not in the local node addition list

        If m_IsMainNodeList Then
            Dim localNodeRemovalList As New ArrayList
            Dim s As String
            ' Removals are collected first so that the settings list is not changed while it is
            ' being enumerated.
            For Each entry In ModuleNetworkConnect.Settings_NodeList
                s = CType(entry, String)
                If Not localNodeAdditionList.Contains(s) Then
                    localNodeRemovalList.Add(s)
                End If
            Next

            For Each s In localNodeRemovalList
                If ModuleNetworkConnect.Settings_NodeList.Contains(s) Then
                    ModuleNetworkConnect.Settings_NodeList.Remove(s)
                End If
            Next
            ModuleNetworkConnect.SaveSettings()
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without setting DialogResult and leaves settings untouched, but m_LocalAlarmNodeList
    ''' keeps any adds or removes already made.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub



    ''' <summary>
    ''' In main mode, "localhost" and the node in Settings_LastSelectedBrowseTagNode cannot be
    ''' removed. The local list is rebuilt from the view even when nothing was selected, and Remove
    ''' stays disabled until the next selection.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click

        If Not AlarmNodesListView.SelectedItem Is Nothing Then

            If m_IsMainNodeList Then
                If AlarmNodesListView.SelectedItem.AlarmNode = "localhost" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Cannot remove ""localhost""", "Node Editor", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
                If AlarmNodesListView.SelectedItem.AlarmNode = ModuleNetworkConnect.Settings_LastSelectedBrowseTagNode Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Cannot remove the currently connected network node.", "Node Editor", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
            End If


            AlarmNodesListView.Items.Remove(AlarmNodesListView.SelectedItem)

        End If

        m_LocalAlarmNodeList.Clear()
        For Each tmpnode As ClassAlarmNode In AlarmNodesListView.Items
            m_LocalAlarmNodeList.Add(tmpnode)
        Next
        btnRemove.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Copying the node text into the box raises TextChanged, which turns the add button green.
    ''' Remove is enabled even when the selection has become Nothing.
    ''' </summary>
    Private Sub lvAvailable_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AlarmNodesListView.SelectionChanged
        btnRemove.IsEnabled = True
        If AlarmNodesListView.SelectedItem IsNot Nothing Then
            tbNetworkNodes.Text = AlarmNodesListView.SelectedItem.AlarmNode
        End If
    End Sub


    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click
        If HelpFlyout.IsOpen = False Then
            HelpFlyout.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Uses the same row sizing as the Loaded handler so the checkbox and row stay consistent.
    ''' </summary>
    Private Sub cbValidate_Click(sender As Object, e As RoutedEventArgs) Handles cbValidate.Click
        If cbValidate.IsChecked Then
            m_ValidateNetworkNode = True
            RowLiveDataCloud.Height = New GridLength(28, GridUnitType.Pixel)

        Else
            m_ValidateNetworkNode = False
            RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
        End If

    End Sub

    ''' <summary>
    ''' Runs on every close, including OK and Cancel. The validation choice is stored each time, but
    ''' settings are saved only when it changed.
    ''' </summary>
    Private Sub NetworkNodesBrowser_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim saveBool As Boolean = False
        If ModuleNetworkConnect.Settings_LastSelectedNodeValidation <> cbValidate.IsChecked Then
            saveBool = True
        End If
        ModuleNetworkConnect.Settings_LastSelectedNodeValidation = cbValidate.IsChecked

        If saveBool Then
            ModuleNetworkConnect.SaveSettings()
        End If


    End Sub

    ''' <summary>
    ''' Applies the same colour rule as the constructor, checked again whenever the port box loses
    ''' focus.
    ''' </summary>
    Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If
    End Sub


End Class
