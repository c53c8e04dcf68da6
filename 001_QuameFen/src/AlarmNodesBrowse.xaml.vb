Imports MahApps.Metro.Controls
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Collections.ObjectModel

''' <summary>
''' Interaction logic for AlarmNodesBrowse.xaml
''' </summary>
Public Class AlarmNodesBrowser
  Inherits MetroWindow

  ''' <summary>
  ''' The fields below that have comments are the ones shared between the click handlers and
  ''' GetWelreZoService.
  ''' </summary>
  Private m_BaseGroup As String
  Private m_NetworkNode As String
  Private m_Props() As String
  Private m_Loaded As Boolean = False
  ''' <summary>
  ''' The service version reported by the connected node, or 0 when no version is known.
  ''' ButtonSelectNode_Click compares it with 140, 300 and 311 to choose how to query remote SCADA
  ''' hosts.
  ''' </summary>
  Private m_BaseWelreZoVersion As Integer = 0
  Private EnableBrowseSelection As Boolean
  ''' <summary>
  ''' The open service connection. GetWelreZoService creates it, and failure paths close it and
  ''' reset it to Nothing. It is reused only while ServiceNodeRetrieved still equals the requested
  ''' node string.
  ''' </summary>
  Private m_OPCWCF As IOPCWCF
  Private m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
  Private m_LastSelectedWelreZoVersion As Integer
  ''' <summary>
  ''' The node string, including any port suffix, that m_OPCWCF was opened for. It is cleared before
  ''' each new connection attempt.
  ''' </summary>
  Private ServiceNodeRetrieved As String
  Private EnableTagSelection As Boolean
  Private ParametersArray() As String
  Private ParameterTypesArray() As String
  Private mLastUsedOPCWCF As IOPCWCF

  ''' <summary>
  ''' Items source of ComboBoxNetworkNodes. Additions and removals show up in the combo box because
  ''' the collection raises change notifications.
  ''' </summary>
  Friend m_NetworkNodesList As New ObservableCollection(Of String)
  Private m_LoadedOnce As Boolean = False
  ''' <summary>
  ''' The name to use for the Remote SCADA Hosting, if selected
  ''' Only used if M_BaseWelreZoVersion is >=140
  ''' </summary>
  ''' <remarks></remarks>
  Public m_RemoteSCADAHostNameSelected As String = ""
  Private m_LastUsedRemoteSCADAHostNameSelected As String = ""

  ''' <summary>
  ''' Holds the currently active AlarmNode List, is moved to the MainWindowList when OK is clicked
  ''' </summary>
  ''' <remarks></remarks>
  Friend m_LocalAlarmNodeList As New List(Of ClassAlarmNode)

  ''' <summary>
  ''' Fills the primary port box from the last used port. Any exception is swallowed, so the box
  ''' then keeps its designer value. The box is then tinted the same way as in
  ''' TextBoxTCPPort_LostFocus.
  ''' </summary>
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Try
      Me.TextBoxTCPPort.Text = ModuleNetworkConnect.LastUsedTCPPort
    Catch ex As Exception

    End Try

    If Not Me.TextBoxTCPPort.Text = "58727" Then
      Me.TextBoxTCPPort.Background = Brushes.Firebrick
    Else
      Me.TextBoxTCPPort.Background = Brushes.Transparent

    End If
  End Sub

  ''' <summary>
  ''' Connects to the node typed or selected in the combo box. If the node's version is 140 or more,
  ''' it also asks the node for its connected remote SCADA host names and, when there are any, shows
  ''' the extra row so that one can be picked.
  ''' </summary>
  Private Sub ButtonSelectNode_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonSelectNode.Click
    ' Both ports are checked here even though GetWelreZoService has its own defaults. An invalid
    ' entry therefore stops the click before any connection attempt.
    If Not IsNumeric(TextBoxTCPPort.Text) Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
      Exit Sub
    End If
    If Not IsNumeric(TextBoxBackupPort.Text) Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
      Exit Sub
    End If

    m_NetworkNode = Me.ComboBoxNetworkNodes.Text
    m_RemoteSCADAHostNameSelected = ""
    ' A missing connection or a different node resets the version to 0, so a version read from a
    ' previous node cannot enable the remote SCADA query.
    If Me.m_OPCWCF Is Nothing Or m_NetworkNode <> Me.ServiceNodeRetrieved Then m_BaseWelreZoVersion = 0
    ' A height of 0 hides the remote SCADA row. It is shown again only when hosts are found.
    Me.RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
    Me.ComboBoxRemoteSCADANodes.Items.Clear()
    If GetWelreZoService(m_NetworkNode) = False Then
      Dim NCE As New FormServiceConnectError
      NCE.ShowDialog()
      m_NetworkNode = ""
      Exit Sub
    End If

    Me.ButtonSelectNode.Background = Brushes.Green
    Dim Changed As Boolean = False
    ' Settings are saved only when the selected node actually changed.
    If Not ModuleNetworkConnect.Settings_LastSelectedAlarmNodeSelected = m_NetworkNode Then Changed = True
    ModuleNetworkConnect.Settings_LastSelectedAlarmNodeSelected = m_NetworkNode
    If Changed = True Then ModuleNetworkConnect.SaveSettings()

    Dim RemoteSCADAHostNodesList As String()

    Dim SCADAHostArray() As Object

    ' Credentials are looked up by the full node string, including any ":port" suffix.
    Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNode)

    'If the remote node has Version 1.4.0.0 or later, then you an set it up to record live data to the cloud.
    If m_BaseWelreZoVersion >= 140 Then 'Everything 140 or above can be queried
      'Get all of the RemoteSCADAHostNames on the remote computer
      Try
        ' From version 300, on connections that use protobuf, the request is a Ver_User_Pass
        ' message wrapped in a FENREVELPacket. Below 311 the user name and encrypted password also
        ' travel inside the payload, while 311 and above send them only as call arguments.
        If m_BaseWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
          Dim ByteStream As New IO.MemoryStream
          Dim ver_user_pass As New Ver_User_Pass With {.Version = 1}
          If m_BaseWelreZoVersion < 311 Then
            ver_user_pass.UserName = UserAndPassword.User
            ver_user_pass.EncryptedPassword = UserAndPassword.PasswordEncrypted
          End If

          ProtoBuf.Serializer.Serialize(ByteStream, ver_user_pass)
          Dim verUserPassBytes() As Byte = ByteStream.ToArray

          Dim pb_ByteStream As New IO.MemoryStream
          Dim fenrevel_packet As New FENREVELPacket With {.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin,
            .CommandNumber = command.GetConnectedClients,
            .DataAsBytes = verUserPassBytes}
          ProtoBuf.Serializer.Serialize(pb_ByteStream, fenrevel_packet)
          Dim pb_verUserPassBytes() As Byte = pb_ByteStream.ToArray

          Dim ReturnedBytes() As Byte

          ReturnedBytes = m_OPCWCF.SecureFENREVELProtobuf(pb_verUserPassBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, False)
          Dim fenrevel_output As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(New IO.MemoryStream(ReturnedBytes))

          ' The reply is reshaped into the same two-slot layout as the older call: slot 0 holds
          ' the result text and slot 1 holds the string array of host names.
          ReDim SCADAHostArray(1)
          SCADAHostArray(0) = fenrevel_output.Result
          ' A null node list becomes an empty array, so GetLength below does not fail.
          If fenrevel_output.Nodes Is Nothing Then
            Dim blank As String() = {}
            SCADAHostArray(1) = blank
          Else
            SCADAHostArray(1) = fenrevel_output.Nodes
          End If
        Else
          ' Older or non-protobuf services use the serialized object-array call
          ' "SecureGetWelreZoObject" with the "RemoteSCADAHostingNodesConnected" request.
          SCADAHostArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, "RemoteSCADAHostingNodesConnected"}})))
        End If

      Catch ex As Exception
        ' On any query failure the connection is closed and dropped. SCADAHostArray then stays
        ' Nothing, so the block below is skipped.
        Me.ButtonSelectNode.Background = Brushes.Firebrick
        Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        m_RemoteSCADAHostNameSelected = ""
        CloseService(m_OPCWCF)
        m_OPCWCF = Nothing
      End Try

      If SCADAHostArray IsNot Nothing Then
        ' Only a "Success" result with at least one name fills the combo box, selects the first
        ' entry and shows the 28-pixel row.
        If SCADAHostArray(0).ToString = "Success" Then
          RemoteSCADAHostNodesList = SCADAHostArray(1)
          If RemoteSCADAHostNodesList.GetLength(0) > 0 Then
            Me.RowLiveDataCloud.Height = New GridLength(28, GridUnitType.Pixel)

            Dim RemoteSCADAHostNode As String
            For Each RemoteSCADAHostNode In RemoteSCADAHostNodesList
              ComboBoxRemoteSCADANodes.Items.Add(RemoteSCADAHostNode)
            Next
            Me.ButtonSelectRemoteSCADANode.IsEnabled = True
            Me.ComboBoxRemoteSCADANodes.IsEnabled = True
            Me.ComboBoxRemoteSCADANodes.SelectedIndex = 0
            Me.ButtonSelectRemoteSCADANode.Background = Brushes.Green
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Adds the node in the combo box text as an alarm node. If an alarm node with the same name is
  ''' already listed, it returns silently. Otherwise the name is also added to the combo box items
  ''' when new.
  ''' </summary>
  Private Sub ButtonAddNode_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAddNode.Click

    If Not IsNumeric(TextBoxTCPPort.Text) Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
      Exit Sub
    End If
    If Not IsNumeric(TextBoxBackupPort.Text) Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
      Exit Sub
    End If

    m_NetworkNode = Me.ComboBoxNetworkNodes.Text
    Dim T_AlarmNode As New ClassAlarmNode
    ' Duplicates are detected by AlarmNode name, not by object reference.
    For Each T_AlarmNode In m_LocalAlarmNodeList
      If T_AlarmNode.AlarmNode = m_NetworkNode Then
        Exit Sub
      End If
    Next
    If m_NetworkNodesList.Contains(m_NetworkNode) = False Then
      m_NetworkNodesList.Add(m_NetworkNode)
    End If
    Dim AlarmNode As New ClassAlarmNode(Me.m_NetworkNode)
    Me.AlarmNodesListView.Items.Add(AlarmNode)
    Me.m_LocalAlarmNodeList.Add(AlarmNode)

  End Sub
  ''' <summary>
  ''' Rebuilds the list view from m_LocalAlarmNodeList. The Contains check skips repeated references
  ''' to the same object, and any exception leaves the list partly filled.
  ''' </summary>
  Private Sub RefreshNodes()
    Me.AlarmNodesListView.Items.Clear()
    Try
      For Each T_AlarmNode As ClassAlarmNode In m_LocalAlarmNodeList
        If Not AlarmNodesListView.Items.Contains(T_AlarmNode) Then
          Me.AlarmNodesListView.Items.Add(T_AlarmNode)
        End If
      Next
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Copies the clicked item's Content, which is late-bound and expected to be a ClassAlarmNode,
  ''' into the final list unless an entry with the same AlarmNode name is already there.
  ''' </summary>
  Private Sub AddItemDoubleClick(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    For Each Item As ClassAlarmNode In AlarmNodesListViewFinal.Items
      If Item.AlarmNode = Sender.Content.AlarmNode Then Exit Sub
    Next
    Me.AlarmNodesListViewFinal.Items.Add(Sender.content)
  End Sub

  ''' <summary>
  ''' Removes the clicked item's Content from the final list. Nothing happens if it is not present.
  ''' </summary>
  Private Sub RemoveItemDoubleClick(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Me.AlarmNodesListViewFinal.Items.Remove(Sender.content)
  End Sub

  ''' <summary>
  ''' Merges the saved node list into the combo box source without duplicates. It selects the last
  ''' used alarm node, or the first entry when that node is absent, and leaves the remote SCADA row
  ''' hidden.
  ''' </summary>
  Private Sub AlarmNodeBrowser_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

    'Prevent Duplicates
    If ModuleNetworkConnect.Settings_NodeList.Count > 0 Then
      For Each o As Object In ModuleNetworkConnect.Settings_NodeList
        If Not Me.m_NetworkNodesList.Contains(o) Then m_NetworkNodesList.Add(o)
      Next
    End If
    Me.ComboBoxNetworkNodes.ItemsSource = m_NetworkNodesList
    Dim Selected As Boolean = False

    For Each Item As Object In ComboBoxNetworkNodes.Items
      If Item = ModuleNetworkConnect.Settings_LastSelectedAlarmNodeSelected Then
        ComboBoxNetworkNodes.SelectedItem = Item
        Selected = True
        ButtonAddNode.Background = Brushes.Green
        Exit For
      End If
    Next
    If Selected = False Then
      If ComboBoxNetworkNodes.Items.Count > 0 Then

        ComboBoxNetworkNodes.SelectedIndex = 0
        ButtonAddNode.Background = Brushes.Green
      End If

    End If
    Me.RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
    ' m_NetworkNode is set only when something is selected, so an empty list leaves it unchanged.
    If ComboBoxNetworkNodes.SelectedItem IsNot Nothing Then m_NetworkNode = Me.ComboBoxNetworkNodes.Text
    m_RemoteSCADAHostNameSelected = ""
    Me.RefreshNodes()
    m_LoadedOnce = True
  End Sub

  ''' <summary>
  ''' Gets the WelreZo object from the node computer
  ''' </summary>
  ''' <param name="NetworkNode"></param>
  ''' <returns>Returns true if successfull</returns>
  ''' <remarks></remarks>
  Private Function GetWelreZoService(ByVal NetworkNode As String) As Boolean
    ' Reuses the open connection when it was made for exactly this node string, including its port
    ' suffix. The stored version is then kept as well.
    If Me.m_OPCWCF IsNot Nothing And NetworkNode = Me.ServiceNodeRetrieved Then Return True

    ' Before a new attempt, the remote SCADA UI is reset and any old connection is closed. A
    ' failure while closing is ignored.
    Me.RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
    Me.ComboBoxRemoteSCADANodes.Items.Clear()
    Me.ButtonSelectNode.Background = Brushes.Firebrick
    Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray
    m_RemoteSCADAHostNameSelected = ""
    ServiceNodeRetrieved = ""
    Try
      CloseService(m_OPCWCF)
      m_OPCWCF = Nothing
    Catch ex As Exception
    End Try

    Try

      ProgressRing.Visibility = Windows.Visibility.Visible
      ProgressRing.IsActive = True
      Dim BackupPort As Integer = 58737
      Dim PrimaryPort As Integer = 58727
      ' If either port box fails to convert, the remaining defaults are kept. BackupPort is
      ' converted first, so a bad primary value can still follow a good backup value.
      Try
        BackupPort = Convert.ToInt32(TextBoxBackupPort.Text)
        PrimaryPort = Convert.ToInt32(TextBoxTCPPort.Text)
      Catch ex As Exception
      End Try


      Dim m_UsePort As Integer = PrimaryPort
      Dim m_BackupUsePort As Integer = BackupPort
      Dim ActiveNetworkNode As String = NetworkNode
      'This is the node name has a port added to it
      Dim ind As Integer = NetworkNode.LastIndexOf(":") 'Get the last location of the :
      'if : is detected, then there is a port in the node name
      If ind > -1 Then
        Dim PossiblePortNumber As String = NetworkNode.Remove(0, ind + 1) 'Remove the :
        ActiveNetworkNode = NetworkNode.Remove(ind)

        'Check to see if there is another : remaining
        ind = ActiveNetworkNode.LastIndexOf(":")
        'If it is still greater than -1 then the portnumber is attached
        If ind > -1 Then
          PossiblePortNumber = ActiveNetworkNode.Remove(0, ind + 1) 'Remove the :
          ActiveNetworkNode = ActiveNetworkNode.Remove(ind)
        End If
        Try
          m_UsePort = Convert.ToInt32(PossiblePortNumber)
        Catch ex As Exception

        End Try
      End If
      Dim HostAddresses() As Net.IPAddress
      ' Throws when the host cannot be resolved, and the outer Catch then returns False.
      HostAddresses = Net.Dns.GetHostAddresses(ActiveNetworkNode)

      Dim CheckIPAddress As Net.IPAddress
      Dim FoundAnAddress As Boolean = False
      ' At least one IPv4 address is required, otherwise the node is rejected.
      For Each CheckIPAddress In HostAddresses
        If CheckIPAddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
          FoundAnAddress = True
          Exit For
        End If
      Next

      If FoundAnAddress = False Then
        Me.ButtonSelectNode.Background = Brushes.Firebrick
        Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        Me.m_RemoteSCADAHostNameSelected = ""
        Me.m_OPCWCF = Nothing
        ProgressRing.Visibility = Windows.Visibility.Hidden
        ProgressRing.IsActive = False
        Return False
      End If
      Dim NetworkPreference As Integer = 0

      ' Decides between primary TCP, backup TCP and WCF, or no connection. The last False argument
      ' differs from the True used in the retry below.
      NetworkPreference = ModuleNetworkConnect.CheckPreferredNetwork(ActiveNetworkNode, m_UsePort, m_BackupUsePort, False)
      If NetworkPreference = ENextConnectionType.NextConnectionType_TryNone Then
        ' The grey foreground on both check boxes marks that neither TCP route is in use.
        Me.CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
        Me.CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
        Me.ButtonSelectNode.Background = Brushes.Firebrick
        Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        Me.m_RemoteSCADAHostNameSelected = ""
        Me.m_OPCWCF = Nothing
        ProgressRing.Visibility = Windows.Visibility.Hidden
        ProgressRing.IsActive = False
        Return False
      End If

      Select Case NetworkPreference
        Case ENextConnectionType.NextConnectionType_UseTCP
          Me.CheckBoxUseTCP.Foreground = Brushes.LimeGreen
          Me.CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
          Dim oasclient As New OASTCP.OASTCPClient
          oasclient.Connect(ActiveNetworkNode, m_UsePort)
          Me.m_OPCWCF = oasclient
        Case ENextConnectionType.NextConnectionType_UseBackup
          Me.CheckBoxUseBackup.Foreground = Brushes.LimeGreen
          Me.CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
          Dim oasclient As New OASTCP.OASTCPClient
          oasclient.Connect(ActiveNetworkNode, m_BackupUsePort)
          Me.m_OPCWCF = oasclient
        Case ENextConnectionType.NextConnectionType_UseWCF
          Me.CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
          Me.CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
          ' The WCF route ignores the port boxes and always uses port 58724 with the fixed service
          ' path.
          Dim SubAddress As String = ActiveNetworkNode & ":58724"
          Dim address As String = "net.tcp://" & SubAddress & "/WelreZoService/OPCWCF/"

          Dim endpointAddress As New System.ServiceModel.EndpointAddress(New System.Uri(address), New System.ServiceModel.Channels.AddressHeader() {})

          Dim netTcpBinding As New System.ServiceModel.NetTcpBinding()
          netTcpBinding.Security.Mode = System.ServiceModel.SecurityMode.None
          netTcpBinding.MaxReceivedMessageSize = Int32.MaxValue


          Dim quotas As New System.Xml.XmlDictionaryReaderQuotas With {
          .MaxArrayLength = Int32.MaxValue,
          .MaxBytesPerRead = Int32.MaxValue,
          .MaxDepth = Int32.MaxValue}
          ' The reader quotas are assigned through reflection, by setting the binding's
          ' "ReaderQuotas" property to the new quotas object.
          netTcpBinding.GetType().GetProperty("ReaderQuotas").SetValue(netTcpBinding, quotas, Nothing)
          netTcpBinding.Security.Mode = System.ServiceModel.SecurityMode.None
          Dim factory As New System.ServiceModel.ChannelFactory(Of IOPCWCF)(netTcpBinding, endpointAddress)
          Me.m_OPCWCF = factory.CreateChannel
          ' The one-hour operation timeout is applied only when the factory reports the Opened
          ' state.
          If factory.State = ServiceModel.CommunicationState.Opened Then
            DirectCast(Me.m_OPCWCF, ServiceModel.IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
          End If

      End Select
      Dim UserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)
      Dim GetWelreZoVersionFailed As Boolean = False
      Try
        Dim ByteStream As New IO.MemoryStream

        ' The protobuf version request sends the integer 6 as its payload, and the reply is read
        ' as Response_GetVersion_6. A version below 1 counts as failure.
        Dim VersionRequest As Integer = 6
        ProtoBuf.Serializer.Serialize(ByteStream, VersionRequest)
        Dim helloBytes() As Byte = ByteStream.ToArray

        Dim fenrevelByteStream As New IO.MemoryStream
        Dim fenrevel_packet As New FENREVELPacket With {.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin, .LDCMode = LDC_Handling_Modes.DoNotHandleLDC, .CommandNumber = command.GetFENREVELVersion,
                                              .DataAsBytes = helloBytes}

        ProtoBuf.Serializer.Serialize(fenrevelByteStream, fenrevel_packet)
        Dim fenrevelHelloBytes() As Byte = fenrevelByteStream.ToArray

        Dim pb_ReturnedBytes() As Byte

        pb_ReturnedBytes = m_OPCWCF.SecureFENREVELProtobuf(fenrevelHelloBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, False)
        Dim verOutput As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(pb_ReturnedBytes))

        If verOutput.FENREVELVersion < 1 Then
          GetWelreZoVersionFailed = True
        Else
          ServiceNodeRetrieved = NetworkNode
          m_BaseWelreZoVersion = verOutput.FENREVELVersion
        End If

      Catch ex As Exception
        GetWelreZoVersionFailed = True
      End Try

      ' Fallback: the older object-array "GetVersion" call, with a version of 6 as its argument,
      ' reads the version from slot 0 of the reply.
      If GetWelreZoVersionFailed = True Then
        Try
          Dim VersionRetrieved As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {6}})))
          ServiceNodeRetrieved = NetworkNode
          m_BaseWelreZoVersion = CInt(VersionRetrieved(0))
          GetWelreZoVersionFailed = False
        Catch ex As Exception
          ' Only a primary TCP connection gets a second chance. If the retry check now prefers the
          ' backup port, the connection is reopened there and the protobuf version request is
          ' repeated.
          If NetworkPreference = ENextConnectionType.NextConnectionType_UseTCP Then
            NetworkPreference = ModuleNetworkConnect.CheckPreferredNetwork(ActiveNetworkNode, m_UsePort, m_BackupUsePort, True)
            If NetworkPreference = ENextConnectionType.NextConnectionType_UseBackup Then
              Me.CheckBoxUseBackup.Foreground = Brushes.LimeGreen
              Me.CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
              CloseService(m_OPCWCF)
              Dim oasclient As New OASTCP.OASTCPClient
              oasclient.Connect(ActiveNetworkNode, m_BackupUsePort)
              Me.m_OPCWCF = oasclient
              Dim ByteStream As New IO.MemoryStream

              Dim VersionRequest As Integer = 6
              ProtoBuf.Serializer.Serialize(ByteStream, VersionRequest)
              Dim helloBytes() As Byte = ByteStream.ToArray

              Dim fenrevelByteStream As New IO.MemoryStream
              Dim fenrevel_packet As New FENREVELPacket With {.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin, .LDCMode = LDC_Handling_Modes.DoNotHandleLDC, .CommandNumber = command.GetFENREVELVersion,
                                                    .DataAsBytes = helloBytes}

              ProtoBuf.Serializer.Serialize(fenrevelByteStream, fenrevel_packet)
              Dim fenrevelHelloBytes() As Byte = fenrevelByteStream.ToArray

              Dim pb_ReturnedBytes() As Byte

              pb_ReturnedBytes = m_OPCWCF.SecureFENREVELProtobuf(fenrevelHelloBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, False)
              Dim verOutput As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(pb_ReturnedBytes))

              If verOutput.FENREVELVersion < 1 Then
                GetWelreZoVersionFailed = True
              Else
                ServiceNodeRetrieved = NetworkNode
                m_BaseWelreZoVersion = verOutput.FENREVELVersion
                GetWelreZoVersionFailed = False
              End If

            Else
              Me.CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
              Me.CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
            End If
          End If
        End Try
      End If
      ' Every unrecovered failure ends here, so the outer Catch handles cleanup in a single place
      ' and returns False.
      If GetWelreZoVersionFailed = True Then Throw New Exception("Unable to retrieve the service version")

    Catch ex As Exception
      ' On failure the buttons are marked red and grey, the connection is closed and dropped, and
      ' the progress ring is hidden.
      Me.ButtonSelectNode.Background = Brushes.Firebrick
      Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray
      Me.m_RemoteSCADAHostNameSelected = ""
      CloseService(m_OPCWCF)
      m_OPCWCF = Nothing
      ProgressRing.Visibility = Windows.Visibility.Hidden
      ProgressRing.IsActive = False
      Return False
    End Try
    ' On success, this records which node the connection belongs to, so the next call for the same
    ' node string can reuse it.
    ServiceNodeRetrieved = NetworkNode
    ProgressRing.Visibility = Windows.Visibility.Hidden
    ProgressRing.IsActive = False
    Return True
  End Function

  Private Sub ButtonSelectRemoteSCADANode_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectRemoteSCADANode.Click
    AddRemoteSCADANode()
  End Sub

  ''' <summary>
  ''' Builds an alarm node name from the selected network node and remote SCADA host. For node
  ''' "PlantA" and host "Host1" the name is "RemoteSCADAHosting.PlantA.RemoteSCADAHost.Host1". The
  ''' name is added unless an alarm node with that name is already listed.
  ''' </summary>
  Private Sub AddRemoteSCADANode()
    m_RemoteSCADAHostNameSelected = ""

    If Me.ComboBoxRemoteSCADANodes.SelectedItem Is Nothing Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)

      Exit Sub
    End If
    Dim RemoteSCADAName As String = ComboBoxRemoteSCADANodes.SelectedItem.ToString
    If RemoteSCADAName = "" Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)

      Exit Sub
    End If

    If Me.ComboBoxNetworkNodes.SelectedItem Is Nothing Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Select Network Node", "Network Node Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)

      Exit Sub
    End If

    Dim NetworkRemoteSCADAName As String = Me.ComboBoxNetworkNodes.SelectedItem.ToString
    If RemoteSCADAName = "" Then
      Xceed.Wpf.Toolkit.MessageBox.Show("Select Network Node", "Network Node Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)

      Exit Sub
    End If

    Dim AlarmNodeName As String = "RemoteSCADAHosting." & NetworkRemoteSCADAName & ".RemoteSCADAHost." & RemoteSCADAName

    Dim T_AlarmNode As New ClassAlarmNode
    For Each T_AlarmNode In m_LocalAlarmNodeList
      If T_AlarmNode.AlarmNode = AlarmNodeName Then
        Exit Sub
      End If
    Next
    ' The composed name is also added to the combo box source, here without a duplicate check.
    Me.m_NetworkNodesList.Add(AlarmNodeName)

    Dim AlarmNode As New ClassAlarmNode(AlarmNodeName)
    Me.AlarmNodesListView.Items.Add(AlarmNode)
    Me.m_LocalAlarmNodeList.Add(AlarmNode)

  End Sub

  ''' <summary>
  ''' Rebuilds m_LocalAlarmNodeList from the list view in display order before closing, so the
  ''' caller reads exactly what is shown. Setting DialogResult makes ShowDialog return True.
  ''' </summary>
  Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
    m_LocalAlarmNodeList.Clear()

    For Each Item As ClassAlarmNode In Me.AlarmNodesListView.Items
      m_LocalAlarmNodeList.Add(Item)
    Next
    Me.DialogResult = True

    Me.Close()
  End Sub

  ''' <summary>
  ''' Closes without setting DialogResult, so ShowDialog returns False.
  ''' </summary>
  Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
    Me.Close()
  End Sub

  Private Sub lvAvailable_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AlarmNodesListView.LostFocus
  End Sub

  Private Sub lvAvailable_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles AlarmNodesListView.SelectionChanged

  End Sub


  Private Sub AlarmNodesBrowser_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

  End Sub

  ''' <summary>
  ''' Any change of node invalidates the remote SCADA choices. The row is hidden and the select
  ''' button is marked red until the node is selected again.
  ''' </summary>
  Private Sub ComboBoxNetworkNodes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxNetworkNodes.SelectionChanged
    Me.RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
    Me.ComboBoxRemoteSCADANodes.Items.Clear()
    Me.ButtonSelectNode.Background = Brushes.Firebrick
    Me.ButtonSelectRemoteSCADANode.Background = Brushes.Gray

    If Me.ComboBoxNetworkNodes.Text <> "" Then
      Me.ButtonAddNode.Background = Brushes.Green
    Else
      ' The neutral background is looked up as a resource and assigned late-bound.
      Me.ButtonAddNode.Background = FindResource("TreeViewBackgroundColor")
    End If
  End Sub

  Private Sub ComboBoxRemoteSCADANodes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxRemoteSCADANodes.SelectionChanged
    If Me.ComboBoxRemoteSCADANodes.Text <> "" Then
      Me.ButtonSelectRemoteSCADANode.Background = Brushes.Green
    Else
      Me.ButtonSelectRemoteSCADANode.Background = FindResource("TreeViewBackgroundColor")

    End If
  End Sub

  ''' <summary>
  ''' Opens the node editor and, when it returns True, synchronizes the combo box source with
  ''' Settings_NodeList. New nodes are added and entries missing from the settings are removed,
  ''' including composed remote SCADA names.
  ''' </summary>
  Private Sub ButtonEdit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonEdit.Click
    Dim browser As New NetworkNodesBrowser(True)

    If browser.ShowDialog Then

      Dim sel As String = CStr(Me.ComboBoxNetworkNodes.SelectedItem)
      'the list may or may not have been updated.  check which ones are retained 
      Dim rc As New Collections.Hashtable

      For Each o As Object In ModuleNetworkConnect.Settings_NodeList
        If Not m_NetworkNodesList.Contains(CStr(o)) Then m_NetworkNodesList.Add(CStr(o))
        If Not rc.Contains(o) Then rc.Add(o, o)
      Next

      'remove those not retained
      Dim rcl As New ArrayList
      For Each s As String In m_NetworkNodesList
        If Not rc.Contains(s) Then rcl.Add(s)
      Next

      For Each s As String In rcl
        If m_NetworkNodesList.Contains(s) Then m_NetworkNodesList.Remove(s)
      Next

      ' The add button turns green only if the previously selected node survived the
      ' synchronization.
      If m_NetworkNodesList.Contains(sel) Then
        Me.ButtonAddNode.Background = Brushes.Green
      End If


    End If

  End Sub

  ''' <summary>
  ''' Tints the primary port box red whenever it holds anything other than 58727, the default
  ''' primary port used in GetWelreZoService.
  ''' </summary>
  Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
    If Not Me.TextBoxTCPPort.Text = "58727" Then
      Me.TextBoxTCPPort.Background = Brushes.Firebrick
    Else
      Me.TextBoxTCPPort.Background = Brushes.Transparent

    End If
  End Sub
End Class
