Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Xml
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

''' <summary>
''' Dialog for choosing LDC nodes. The user picks a network node, the window connects to that node's
''' service (a TCP client or a WCF channel held in m_OPCWCF), reads the service version, and lists
''' the LDC nodes the service reports as trying to host. The listing can optionally be routed
''' through a remote SCADA host. Entries double-clicked into the final list are copied into
''' m_LocalFinalLDCNodeList when OK is pressed. The version fields decide both the protocol used
''' (protobuf packets or legacy object arrays) and which queries are sent.
''' </summary>
Public Class LDCNodesBrowser
    Inherits MetroWindow

    ''' <summary>
    ''' Node text taken from ComboBoxNetworkNodes when browsing starts. It is cleared to "" when
    ''' connecting or listing fails, so the title and later refreshes no longer refer to the failed
    ''' node.
    ''' </summary>
    Dim m_NetworkNode As String
    Dim m_Props() As String
    Dim m_Loaded As Boolean = False


    ''' <summary>
    ''' Used only after a successful credential check, to show the logged-in name on the main
    ''' window's login label, so it must be set before a login can succeed.
    ''' </summary>
    Friend parentMainWindow As MainWindow

    Dim EnableBrowseSelection As Boolean
    ''' <summary>
    ''' The current service connection, either an OASTCPClient or a WCF channel created in
    ''' GetWelreZoService. It is set to Nothing whenever a connection is closed after an error,
    ''' which forces GetWelreZoService to reconnect on its next call.
    ''' </summary>
    Dim m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Version read through the selected remote SCADA host by SelectRemoteSCADANode. It starts at
    ''' 0, so a host is accepted only after a real version of 140 or more has been read.
    ''' </summary>
    Dim m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    ''' <summary>
    ''' Version reported by the connected node's service. A value of 300 or more, with UseProtobuf,
    ''' selects the protobuf packet path; 128 enables the hosting-node query; 140 enables the
    ''' connected-host query; 302 enables credential verification; 311 drops credentials from the
    ''' payload. Failures reset it to 0.
    ''' </summary>
    Dim m_LastSelectedWelreZoVersion As Integer
    ''' <summary>
    ''' Node name for which m_OPCWCF was opened. It is cleared at the start of every reconnect and
    ''' set again only after the whole connect sequence succeeds, so a failed attempt never leaves a
    ''' stale match.
    ''' </summary>
    Dim ServiceNodeRetrieved As String
    Dim EnableTagSelection As Boolean
    Dim ParametersArray() As String
    Private ParameterTypesArray() As String

    Dim mLastUsedOPCWCF As IOPCWCF
    ''' <summary>
    ''' ItemsSource of the node combo box. Load fills it from Settings_NodeList, skipping names
    ''' already present, so the list never holds duplicates.
    ''' </summary>
    Friend m_NetworkNodesList As New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' Set only after the first refresh in Load, so the selection changes caused by the initial
    ''' binding do not recolour the select button.
    ''' </summary>
    Dim m_LoadedOnce As Boolean = False
    ''' <summary>
    ''' Empty means the node's service is queried directly. A host name routes the version request
    ''' through the remote SCADA host plugin and keeps the remote button green during refresh. Every
    ''' connection reset clears it.
    ''' </summary>
    Public m_RemoteSCADAHostNameSelected As String = ""
    Dim m_LastUsedRemoteSCADAHostNameSelected As String = ""

    ''' <summary>
    ''' Mirrors the left-hand list view. It is cleared and refilled together with LDCNodesListView
    ''' on every refresh.
    ''' </summary>
    Friend m_LocalLDCNodeList As List(Of ClassLDCNode) = New List(Of ClassLDCNode)
    ''' <summary>
    ''' The dialog's result list. Any entries it holds when RefreshNodes finishes are re-shown in
    ''' the final list view; it is rebuilt from that view on OK and after Remove.
    ''' </summary>
    Friend m_LocalFinalLDCNodeList As List(Of ClassLDCNode) = New List(Of ClassLDCNode)
    ''' <summary>
    ''' When True at load time, the window shows lblMessage and gives the selected-nodes column and
    ''' splitter a visible width.
    ''' </summary>
    Dim m_IsLDCNodeList As Boolean

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' If reading LastUsedTCPPort throws, the text box keeps the value it had after
        ' InitializeComponent.
        Try
            TextBoxTCPPort.Text = LastUsedTCPPort
        Catch ex As Exception

        End Try
        ' Any primary port other than 58727 is painted red as a warning. TextBoxTCPPort_LostFocus
        ' applies the same rule after each edit.
        If TextBoxTCPPort.Text <> "58727" Then

            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Read and written only before the window loads; LDCNodeBrowser_Loaded consults the backing
    ''' field once to adjust the layout.
    ''' </summary>
    Property IsLDCNodeList As Boolean
        Get
            Return m_IsLDCNodeList
        End Get
        Set(value As Boolean)
            m_IsLDCNodeList = value
        End Set
    End Property

    ''' <summary>
    ''' Starts browsing the node typed or selected in the combo box. It validates both port fields,
    ''' optionally verifies credentials, makes sure a connection exists for the node, and then lists
    ''' its LDC nodes through RefreshNodes.
    ''' </summary>
    Private Sub ButtonSelectNode_Click(sender As Object, e As RoutedEventArgs) Handles ButtonSelectNode.Click

        ' The button stays red until RefreshNodes gets a version from the service and turns it
        ' green.
        ButtonSelectNode.Background = Brushes.Firebrick

        ' IsNumeric also accepts text such as "1.5", which Convert.ToInt32 later rejects;
        ' GetWelreZoService then silently keeps its default ports.
        If Not IsNumeric(TextBoxTCPPort.Text) Then
            MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Not IsNumeric(TextBoxBackupPort.Text) Then
            MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        m_NetworkNode = ComboBoxNetworkNodes.Text
        m_RemoteSCADAHostNameSelected = ""

        ' Credentials are requested only when none are stored for this node; otherwise
        ' RefreshNodes uses the stored ones from GetNetworkUserAndPassword.
        If CheckForNetworkUser(m_NetworkNode) = False Then
            Dim LoginDialog As New dlgLogin
            LoginDialog.Owner = Me
            LoginDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner

            LoginDialog.cbNetworkNode.Visibility = Visibility.Hidden

            Dim NetworkNodeName = m_NetworkNode
            ' Adding a leading underscore lets WPF's access-key handling consume that one, so the
            ' underscores inside the node name are displayed as written.
            If NetworkNodeName.Contains("_") Then NetworkNodeName = "_" & NetworkNodeName
            LoginDialog.labelnetwork.Content = NetworkNodeName
            ' Collapsing row2 hides the dialog's second row, so only the user and password fields
            ' are offered.
            LoginDialog.row2.Height = New GridLength(0)
            LoginDialog.Title = "Log Into Network Node"
            If LoginDialog.ShowDialog Then
                ' The version here is still the one read at the last connection, because
                ' GetWelreZoService for the newly chosen node runs later in this handler. Older
                ' services, or connections without protobuf, skip verification and go straight to
                ' browsing.
                If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                    Dim User As String = LoginDialog.tbUser.Text
                    Dim Password As String = LoginDialog.tbPassword.Password
                    Dim PasswordEncrypt = ""
                    ' An empty password is sent as an empty encrypted string rather than being
                    ' passed to ClassSecEncrypt.
                    If Password = "" Then

                    Else
                        Dim Obj1 = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                        PasswordEncrypt = Obj1.EncryptData(Password)
                    End If

                    ' Validated actually means "keep looping". Success, cancelling the retry
                    ' dialog, and too many attempts each set it to False to end the loop.
                    Dim Validated As Boolean = True
                    Dim Attempts As Integer = 0
                    Do While Validated
                        Dim UserPass As New Ver_User_Pass
                        UserPass.Version = 1
                        ' From version 311 on, the payload carries only Version, and the
                        ' credentials travel solely as arguments to SecureFENREVELProtobuf.
                        If m_LastSelectedWelreZoVersion < 311 Then
                            UserPass.UserName = User
                            UserPass.EncryptedPassword = PasswordEncrypt
                        End If


                        ' Two serialization layers are used: Ver_User_Pass is serialized into
                        ' bytes, those bytes become DataAsBytes of a FENREVELPacket carrying the
                        ' command, and the packet is serialized again for sending.
                        Dim ms0 As New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms0, UserPass)
                        Dim paramsBytes = ms0.ToArray
                        Dim ms1 As New System.IO.MemoryStream()
                        Dim InternalPacket As New FENREVELPacket
                        InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        InternalPacket.CommandNumber = command.Ver_Vefiry_User_Pass
                        InternalPacket.DataAsBytes = paramsBytes


                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                        Dim ParametersBytes() As Byte = ms1.ToArray


                        ' The last argument is False here, so the check is never routed through a
                        ' remote SCADA host; in RefreshNodes it is True exactly when a host is
                        ' selected.
                        Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, User, PasswordEncrypt, False)

                        ' The reply is a string array. Element 0 equal to "Success" means the
                        ' credentials were accepted; otherwise element 1 carries the server's
                        ' message.
                        Dim m_Props() As String = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(SecFENREVELBytes))

                        If m_Props(0) <> "Success" Then

                            ' Attempts starts at 0 and rises after each retry dialog. Failures at
                            ' Attempts 0 through 5 each prompt again, so the seventh failed check
                            ' ends the loop with the server message.
                            If Attempts > 5 Then
                                Validated = False

                                MessageBox.Show(m_Props(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)


                            Else
                                Dim LoginDialog1 As New dlgLogin
                                LoginDialog1.Owner = Me
                                LoginDialog1.WindowStartupLocation = WindowStartupLocation.CenterOwner

                                LoginDialog1.cbNetworkNode.Visibility = Visibility.Hidden

                                ' The retry dialog shows the server's failure message in yellow,
                                ' in the place where the first dialog showed the node name.
                                LoginDialog1.labelnetwork.Content = m_Props(1)
                                LoginDialog1.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                LoginDialog1.row2.Height = New GridLength(0)
                                LoginDialog1.Title = "Authentication Failure"
                                If LoginDialog1.ShowDialog Then
                                    User = LoginDialog1.tbUser.Text
                                    Password = LoginDialog1.tbPassword.Password
                                    If Password = "" Then
                                        PasswordEncrypt = ""
                                    Else
                                        Dim Obj1 = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        PasswordEncrypt = Obj1.EncryptData(Password)
                                    End If
                                Else
                                    ' Cancelling leaves the user logged out, but the handler still
                                    ' goes on to connect and browse using any stored credentials.
                                    Validated = False
                                End If
                                Attempts = Attempts + 1
                            End If
                        Else
                            ' The plain password, not the encrypted one, is handed to LogIn before
                            ' the parent window's label is updated.
                            LogIn(User, Password, m_NetworkNode)
                            parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()

                            Validated = False
                        End If
                    Loop
                End If

            End If
        End If


        ' Both lists are emptied before connecting, so a failed connection leaves them empty
        ' rather than showing nodes from the previous node.
        LDCNodesListView.Items.Clear()
        m_LocalLDCNodeList.Clear()

        Title = "Browse LDC Nodes - " & m_NetworkNode


        ' GetWelreZoService reuses the open connection when the node is unchanged. On failure the
        ' node is forgotten and the title reset, so no refresh runs against it.
        If GetWelreZoService(m_NetworkNode) = False Then
            Dim FormError As New FormServiceConnectError()
            FormError.ShowDialog()
            m_NetworkNode = ""
            Title = "Browse LDC Nodes"
            Exit Sub
        End If

        ' RefreshNodes repeats the GetWelreZoService check, which is then satisfied by the
        ' connection just opened or reused.
        RefreshNodes()


    End Sub
    ''' <summary>
    ''' Queries the connected service in a fixed order: version, then connected remote SCADA hosts
    ''' (direct browsing only), then nodes trying to host. It finishes by restoring earlier final
    ''' selections. Each stage depends on the version read by the one before it.
    ''' </summary>
    Private Sub RefreshNodes()

        LDCNodesListView.Items.Clear()
        ' When a remote host is selected, the button colours set by SelectRemoteSCADANode are
        ' kept; only direct browsing resets them.
        If m_RemoteSCADAHostNameSelected = "" Then
            ButtonSelectNode.Background = Brushes.Firebrick

            ButtonSelectRemoteSCADANode.Background = Brushes.Gray

        End If
        m_LocalLDCNodeList.Clear()


        ' Failing to connect here exits before anything is queried, leaving both lists empty.
        If GetWelreZoService(m_NetworkNode) = False Then
            Dim FormError As New FormServiceConnectError()
            FormError.ShowDialog()

            Exit Sub
        End If

        ' Stored credentials for the node supply the user and encrypted password passed with every
        ' request below.
        Dim NetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)


        Try

            Dim Failed As Boolean = False

            ' The version probe serializes the integer 6 as its payload. With a remote host
            ' selected, the packet goes to the V2 remote host plugin in LDC mode, naming that
            ' host.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Try
                    Dim ms0 As New System.IO.MemoryStream()
                    Dim Type As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(ms0, Type)
                    Dim paramsBytes = ms0.ToArray

                    Dim ms1 As New System.IO.MemoryStream()
                    Dim InternalPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        InternalPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        InternalPacket.LDCMode = LDCBrowseModeEnum.LDCMode
                        InternalPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin

                    End If


                    InternalPacket.CommandNumber = command.GetFENREVELVersion
                    InternalPacket.DataAsBytes = paramsBytes


                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                    Dim ParametersBytes() As Byte = ms1.ToArray


                    Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser.User, NetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim Response0 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(SecFENREVELBytes))
                    ' A version below 1 is treated like an exception and falls through to the
                    ' legacy object-array probe.
                    If Response0.FENREVELVersion < 1 Then
                        Failed = True
                    Else
                        m_LastSelectedWelreZoVersion = Response0.FENREVELVersion
                    End If

                Catch ex As Exception
                    Failed = True

                End Try

            Else
                Failed = True
            End If

            ' Legacy requests are object arrays converted to bytes by ClassByteConvert. A direct
            ' request is [1, "GetVersion", params]; a host-routed one is [2, 1, host, "",
            ' "GetVersion", params]. Element 0 of the reply is taken as the version.
            If Failed Then

                ' Declared with three slots for the direct layout and ReDim'd to six when the
                ' request is routed through a remote host.
                Dim SecFENREVELParams(2) As Object

                Dim GetWelreZoParams(0) As Object
                GetWelreZoParams(0) = 6

                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim SecFENREVELParams(5)
                    SecFENREVELParams(0) = 2
                    SecFENREVELParams(1) = 1
                    SecFENREVELParams(2) = m_RemoteSCADAHostNameSelected
                    SecFENREVELParams(3) = ""
                    SecFENREVELParams(4) = "GetVersion"
                    SecFENREVELParams(5) = GetWelreZoParams
                Else
                    SecFENREVELParams(0) = 1
                    SecFENREVELParams(1) = "GetVersion"
                    SecFENREVELParams(2) = GetWelreZoParams
                End If
                ' If element 0 of the reply cannot convert to Integer, the exception reaches the
                ' outer Catch, which closes and reopens the connection.
                Dim SecEngineValues As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SecFENREVELParams)))
                m_LastSelectedWelreZoVersion = SecEngineValues(0)

            End If

            ' Green marks that a version was read from the node.
            ButtonSelectNode.Background = Brushes.Green
            Try
                Dim SecEngineValues As Object()

                ' Only direct browsing lists the remote SCADA hosts. The host controls are
                ' disabled and cleared first, so they stay disabled unless the query returns at
                ' least one name.
                If m_RemoteSCADAHostNameSelected = "" Then
                    ButtonSelectRemoteSCADANode.IsEnabled = False
                    ComboBoxRemoteSCADANodes.IsEnabled = False
                    ComboBoxRemoteSCADANodes.Items.Clear()

                    ' Services below version 140 are not asked for hosts, which leaves
                    ' SecEngineValues as Nothing for the check below.
                    If m_LastSelectedWelreZoVersion >= 140 Then
                        Try
                            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then

                                Dim ms0 As New System.IO.MemoryStream()
                                Dim UserPass As New Ver_User_Pass
                                UserPass.Version = 1
                                If m_LastSelectedWelreZoVersion < 311 Then
                                    UserPass.UserName = NetworkUser.User
                                    UserPass.EncryptedPassword = NetworkUser.PasswordEncrypted
                                End If

                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms0, UserPass)
                                Dim paramsBytes = ms0.ToArray

                                Dim ms1 As New System.IO.MemoryStream()
                                Dim InternalPacket As New FENREVELPacket
                                InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                InternalPacket.CommandNumber = command.GetConnectedClients

                                InternalPacket.DataAsBytes = paramsBytes
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                                Dim ParametersBytes() As Byte = ms1.ToArray

                                Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser.User, NetworkUser.PasswordEncrypted, False)
                                Dim Response1 As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(New System.IO.MemoryStream(SecFENREVELBytes))
                                ' The protobuf reply is reshaped into the same two-element form as
                                ' the legacy reply, [Result, names], so one check handles both
                                ' paths. A Nothing node list becomes an empty array.
                                ReDim SecEngineValues(1)
                                SecEngineValues(0) = Response1.Result
                                If Response1.Nodes Is Nothing Then
                                    Dim Names As String()
                                    ' ReDim Names(-1) yields a zero-length array, which the later
                                    ' GetLength(0) > 0 test treats as "no names".
                                    ReDim Names(-1)
                                    SecEngineValues(1) = Names
                                Else
                                    SecEngineValues(1) = Response1.Nodes
                                End If

                            Else

                                Dim ObjectSec(2) As Object

                                ObjectSec(0) = 1
                                ObjectSec(1) = "SecureGetWelreZoObject"

                                Dim param(3) As Object
                                param(0) = 1
                                param(1) = NetworkUser.User
                                param(2) = NetworkUser.PasswordEncrypted
                                param(3) = "RemoteSCADAHostingNodesConnected"

                                ObjectSec(2) = param


                                SecEngineValues = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ObjectSec)))

                            End If
                        Catch ex1 As Exception
                            ' A failed host query closes the connection and clears the remote
                            ' host, and SecEngineValues stays Nothing, so the host list is
                            ' skipped.
                            ButtonSelectNode.Background = Brushes.Firebrick
                            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                            m_RemoteSCADAHostNameSelected = ""
                            CloseService(m_OPCWCF)
                            m_OPCWCF = Nothing
                        End Try


                        ' Returned host names are added in reply order and the first is
                        ' preselected, so Select Remote can be pressed straight away.
                        If Not SecEngineValues Is Nothing AndAlso SecEngineValues(0).ToString = "Success" Then

                            Dim SecEngineNames = DirectCast(SecEngineValues(1), String())

                            If SecEngineNames.GetLength(0) > 0 Then

                                For Each HostingName In SecEngineNames
                                    ComboBoxRemoteSCADANodes.Items.Add(HostingName)
                                Next
                                ButtonSelectRemoteSCADANode.IsEnabled = True
                                ComboBoxRemoteSCADANodes.IsEnabled = True
                                ComboBoxRemoteSCADANodes.SelectedIndex = 0
                            End If
                        End If
                    End If
                End If

                ' The hosting-node query needs version 128. Below that, no query in this block
                ' assigns SecEngineValues, and the error message below is shown.
                If m_LastSelectedWelreZoVersion >= 128 Then

                    ' The protobuf branch always uses the V1 plugin with command number 28 and a
                    ' False routing flag, even when a remote host is selected. The legacy branch
                    ' below does route through the host.
                    If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then

                        Dim ms0 As New System.IO.MemoryStream()
                        Dim UserPass As New Ver_User_Pass
                        UserPass.Version = 1
                        If m_LastSelectedWelreZoVersion < 311 Then
                            UserPass.UserName = NetworkUser.User
                            UserPass.EncryptedPassword = NetworkUser.PasswordEncrypted
                        End If

                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ms0, UserPass)
                        Dim paramsBytes = ms0.ToArray

                        Dim ms1 As New System.IO.MemoryStream()
                        Dim InternalPacket As New FENREVELPacket
                        InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        InternalPacket.CommandNumber = 28

                        InternalPacket.DataAsBytes = paramsBytes
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                        Dim ParametersBytes() As Byte = ms1.ToArray

                        Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser.User, NetworkUser.PasswordEncrypted, False)
                        Dim Response1 As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(New System.IO.MemoryStream(SecFENREVELBytes))
                        ReDim SecEngineValues(1)
                        SecEngineValues(0) = Response1.Result
                        If Response1.Nodes Is Nothing Then
                            Dim Names As String()
                            ReDim Names(-1)
                            SecEngineValues(1) = Names
                        Else
                            SecEngineValues(1) = Response1.Nodes
                        End If
                    Else

                        ' The host-routed legacy layout matches the version probe: [2, 1, host,
                        ' "", command name, parameter array]. The parameter array holds the user,
                        ' the encrypted password and the requested object name.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim SecFENREVELParams(5) As Object
                            SecFENREVELParams(0) = 2
                            SecFENREVELParams(1) = 1
                            SecFENREVELParams(2) = m_RemoteSCADAHostNameSelected
                            SecFENREVELParams(3) = ""

                            SecFENREVELParams(4) = "SecureGetWelreZoObject"

                            Dim param(3) As Object
                            param(0) = 1
                            param(1) = NetworkUser.User
                            param(2) = NetworkUser.PasswordEncrypted
                            param(3) = "RemoteSCADAHostingNodesThatAreTrying"

                            SecFENREVELParams(5) = param

                            SecEngineValues = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SecFENREVELParams)))

                        Else

                            Dim ObjectSec(2) As Object

                            ObjectSec(0) = 1
                            ObjectSec(1) = "SecureGetWelreZoObject"

                            Dim param(3) As Object
                            param(0) = 1
                            param(1) = NetworkUser.User
                            param(2) = NetworkUser.PasswordEncrypted
                            param(3) = "RemoteSCADAHostingNodesThatAreTrying"

                            ObjectSec(2) = param


                            SecEngineValues = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ObjectSec)))


                        End If


                    End If
                End If
                ' A reply is required here. Without one the method exits before the final list is
                ' restored from m_LocalFinalLDCNodeList.
                If SecEngineValues Is Nothing Then

                    MessageBox.Show("Cannot Retrieve LDC Nodes Trying to Host On Selected Network Node", "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                    Exit Sub

                End If
                ' A reply whose element 0 is not "Success" is silently ignored, and execution
                ' continues to restore the final selections.
                If Not SecEngineValues Is Nothing AndAlso SecEngineValues(0).ToString = "Success" Then

                    Dim SecEngineNames = DirectCast(SecEngineValues(1), String())

                    ' Names are compared case-insensitively with entries already listed and stored
                    ' uppercased. For example, "plant1" and "PLANT1" in one reply produce a single
                    ' entry "PLANT1".
                    If SecEngineNames.GetLength(0) > 0 Then

                        For Each HostingName In SecEngineNames
                            Dim FoundName As Boolean = False
                            For Each ListedNode As ClassLDCNode In LDCNodesListView.Items
                                If ListedNode.LDCNode.ToUpper = HostingName.ToUpper Then
                                    FoundName = True
                                    Exit For
                                End If
                            Next
                            If Not FoundName Then

                                Dim item As ClassLDCNode = New ClassLDCNode(HostingName.ToUpper)
                                LDCNodesListView.Items.Add(item)
                                m_LocalLDCNodeList.Add(item)
                            End If

                        Next


                    Else

                        ' An empty name list ends the method here, so earlier final selections are
                        ' not re-added to the final list view.
                        MessageBox.Show("There are no Remote SCADA Hosting Nodes trying to connect", "No Remote SCADA Hosting Names Available", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If

            Catch ex As Exception
                ' Any failure while listing resets the version to 0 and forgets the node, so the
                ' next Select Node click starts from scratch.
                ButtonSelectNode.Background = Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                m_LastSelectedWelreZoVersion = 0


                Dim FormError As New FormServiceConnectError

                FormError.ShowDialog()

                m_NetworkNode = ""
                Exit Sub
            End Try

        Catch ex As Exception
            ' Errors outside the inner Try close the connection and try to reconnect to the same
            ' node. On success, execution falls through to restoring the final list without
            ' listing nodes.
            Try
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing

            Catch ex1 As Exception

            End Try
            m_LastSelectedWelreZoVersion = 0
            ButtonSelectNode.Background = Brushes.Firebrick

            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            m_LastSelectedWelreZoVersion = 0
            If GetWelreZoService(m_NetworkNode) = False Then

                Dim FormError As New FormServiceConnectError

                FormError.ShowDialog()

                Exit Sub
            End If


        End Try

        ' Restores selections kept in m_LocalFinalLDCNodeList, skipping items the final list view
        ' already contains; errors are ignored.
        Try
            For Each LDC In m_LocalFinalLDCNodeList

                If Not LDCNodesListViewFinal.Items.Contains(LDC) Then
                    LDCNodesListViewFinal.Items.Add(LDC)
                End If
            Next
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Sender is used late-bound: its Content must expose an LDCNode property. The node is added to
    ''' the final list only if no entry has exactly the same LDCNode text, a case-sensitive
    ''' comparison unlike RefreshNodes.
    ''' </summary>
    Private Sub AddItemDoubleClick(Sender As Object, e As MouseButtonEventArgs)


        For Each ListedNode As ClassLDCNode In LDCNodesListViewFinal.Items
            If ListedNode.LDCNode = Sender.Content.LDCNode Then Exit Sub
        Next
        LDCNodesListViewFinal.Items.Add(Sender.content)


    End Sub

    ''' <summary>
    ''' Only the list view changes here; m_LocalFinalLDCNodeList is resynchronized later by OK or
    ''' Remove.
    ''' </summary>
    Private Sub RemoveItemDoubleClick(Sender As Object, e As MouseButtonEventArgs)
        LDCNodesListViewFinal.Items.Remove(Sender.content)


    End Sub

    ''' <summary>
    ''' Prepares the window, fills the node combo box, preselects m_LastSelectedService when it is
    ''' present, and runs a first direct refresh. m_LoadedOnce is set only after that refresh.
    ''' </summary>
    Private Sub LDCNodeBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_IsLDCNodeList Then
            lblMessage.Visibility = Visibility.Visible
            GridSplit.Width = New GridLength(5, GridUnitType.Pixel)
            GridListViewSelected.Width = New GridLength(143, GridUnitType.Star)
        End If


        ' Settings names are merged into m_NetworkNodesList without duplicates, so reopening the
        ' window does not repeat entries.
        If Settings_NodeList.Count > 0 Then
            For Each SettingsNode In Settings_NodeList
                If Not m_NetworkNodesList.Contains(SettingsNode) Then
                    m_NetworkNodesList.Add(SettingsNode)
                End If
            Next
        End If

        ComboBoxNetworkNodes.ItemsSource = m_NetworkNodesList

        For Each NetworkNodeItem In ComboBoxNetworkNodes.Items
            If NetworkNodeItem = m_LastSelectedService Then
                ComboBoxNetworkNodes.SelectedItem = NetworkNodeItem
                Exit For
            End If
        Next

        ' The live data cloud row is collapsed and the ports row given 28 pixels, so only the port
        ' fields are shown.
        RowLiveDataCloud.Height = New GridLength(0, GridUnitType.Pixel)
        RowPorts.Height = New GridLength(28, GridUnitType.Pixel)


        ' If no combo box item matched the last service, Text may be empty, and the first refresh
        ' then works with an empty node name.
        m_NetworkNode = ComboBoxNetworkNodes.Text
        m_RemoteSCADAHostNameSelected = ""

        RefreshNodes()
        m_LoadedOnce = True

    End Sub
    ''' <summary>
    ''' Returns True when m_OPCWCF is usable for NetworkNode. It reuses the open connection when the
    ''' node equals ServiceNodeRetrieved; otherwise it closes the old one, parses host and port,
    ''' requires an IPv4 address, picks a transport through CheckPreferredNetwork, connects, and
    ''' reads the version. If the primary TCP probe fails it can fall back to the backup port.
    ''' </summary>
    Private Function GetWelreZoService(NetworkNode As String) As Boolean
        If Not m_OPCWCF Is Nothing And (NetworkNode = ServiceNodeRetrieved) Then
            Return True
        End If

        ButtonSelectNode.Background = Brushes.Firebrick
        ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        m_RemoteSCADAHostNameSelected = ""
        ' Cleared before anything else, so a failure part-way through cannot leave a node recorded
        ' for a closed connection.
        ServiceNodeRetrieved = ""

        Dim Failed As Boolean = False


        Try


            ' Errors while closing the old connection are ignored; the field is cleared either
            ' way.
            CloseService(m_OPCWCF)
            m_OPCWCF = Nothing
        Catch ex As Exception

        End Try


        Try

            ProgressRing.Visibility = Visibility.Visible
            ProgressRing.IsActive = True


            ' These defaults apply whenever the text boxes cannot be converted.
            Dim BackupPortNumber As Integer = 58737

            Dim PortNumber As Integer = 58727
            ' The backup port is converted first, so if its text fails, the primary conversion is
            ' skipped too and both keep their defaults. For example, backup "x" with primary
            ' "6000" still connects on 58727.
            Try
                BackupPortNumber = Convert.ToInt32(TextBoxBackupPort.Text)
                PortNumber = Convert.ToInt32(TextBoxTCPPort.Text)
            Catch
            End Try

            Dim Host As String = NetworkNode
            Dim iPort As Integer = PortNumber
            Dim iBackUpPort As Integer = BackupPortNumber
            Dim Port As String
            ' A trailing ":port" overrides the primary port box. With two colons, such as
            ' "node1:5000:6000", the second split makes "5000" the port and "node1" the host. A
            ' non-numeric port leaves the text box value in use.
            Dim nI As Integer = NetworkNode.LastIndexOf(":")

            If nI > -1 Then
                Port = NetworkNode.Remove(0, nI + 1)
                Host = NetworkNode.Remove(nI)
                nI = Host.LastIndexOf(":")
                If nI > -1 Then
                    Port = Host.Remove(0, nI + 1)
                    Host = Host.Remove(nI)
                End If
                Try
                    iPort = Convert.ToInt32(Port)

                Catch

                End Try
            End If


            ' An unresolvable host throws here, and the outer Catch returns False.
            Dim IPAddressList As System.Net.IPAddress() = System.Net.Dns.GetHostAddresses(Host)

            Dim gotAnIPv4 As Boolean = False

            For Each address As System.Net.IPAddress In IPAddressList
                If address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then gotAnIPv4 = True : Exit For
            Next

            ' Only IPv4 addresses are accepted; a host that resolves to IPv6 addresses alone is
            ' rejected.
            If gotAnIPv4 = False Then
                ButtonSelectNode.Background = Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                m_OPCWCF = Nothing
                Return False

            End If


            ' The final argument is False on the first choice and True when re-choosing after the
            ' TCP probe fails. A TryNone result greys both transport checkboxes and fails the
            ' call.
            Dim PreferredNetwork As Integer = CheckPreferredNetwork(Host, iPort, iBackUpPort, False)

            If PreferredNetwork = ENextConnectionType.NextConnectionType_TryNone Then
                CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))

                ButtonSelectNode.Background = Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                m_OPCWCF = Nothing

                ProgressRing.Visibility = Visibility.Hidden
                ProgressRing.IsActive = False
                Return False
            End If

            ' The LimeGreen checkbox shows which transport is active; the other is reset to grey.
            Select Case PreferredNetwork
                Case ENextConnectionType.NextConnectionType_UseTCP
                    CheckBoxUseTCP.Foreground = Brushes.LimeGreen
                    CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                    Dim OASTCPClient1 = New OASTCP.OASTCPClient
                    OASTCPClient1.Connect(Host, iPort)
                    m_OPCWCF = OASTCPClient1


                Case ENextConnectionType.NextConnectionType_UseBackup
                    CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                    CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                    Dim OASTCPClient1 = New OASTCP.OASTCPClient
                    OASTCPClient1.Connect(Host, iBackUpPort)
                    m_OPCWCF = OASTCPClient1

                Case ENextConnectionType.NextConnectionType_UseWCF
                    CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                    CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))


                    ' The WCF transport ignores both port fields and always uses port 58724 with
                    ' the fixed net.tcp path.
                    Dim EnginePort As String = Host & ":58724"
                    Dim NetTcpWelreZoAddress As String = "net.tcp://" & EnginePort & "/WelreZoService/OPCWCF/"
                    Dim endpt As New System.ServiceModel.EndpointAddress(New Uri(NetTcpWelreZoAddress), New System.ServiceModel.Channels.AddressHeader() {})
                    Dim myBinding As New System.ServiceModel.NetTcpBinding


                    myBinding.Security.Mode = System.ServiceModel.SecurityMode.None
                    ' The message size and reader quotas are raised to Int32 maxima so large
                    ' replies are not rejected by the binding's defaults.
                    myBinding.MaxReceivedMessageSize = 2147483647
                    Dim myReaderQuotas As System.Xml.XmlDictionaryReaderQuotas = New System.Xml.XmlDictionaryReaderQuotas
                    myReaderQuotas.MaxArrayLength = Int32.MaxValue
                    myReaderQuotas.MaxBytesPerRead = Int32.MaxValue
                    myReaderQuotas.MaxDepth = Int32.MaxValue
                    ' ReaderQuotas is assigned through reflection, which replaces the whole quota
                    ' object on the binding.
                    myBinding.GetType().GetProperty("ReaderQuotas").SetValue(myBinding, myReaderQuotas, Nothing)
                    myBinding.Security.Mode = System.ServiceModel.SecurityMode.None
                    Dim myChannelFactory As System.ServiceModel.ChannelFactory(Of IOPCWCF) = New System.ServiceModel.ChannelFactory(Of IOPCWCF)(myBinding, endpt)
                    m_OPCWCF = myChannelFactory.CreateChannel()
                    ' The one-hour operation timeout is applied only when the factory already
                    ' reports the Opened state.
                    If myChannelFactory.State = ServiceModel.CommunicationState.Opened Then
                        DirectCast(m_OPCWCF, ServiceModel.IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                    End If
            End Select

            ' The version is read with the stored credentials for the node as typed, including any
            ' ":port" suffix.
            Dim NetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)

            Dim GetVersionFailure As Boolean = False

            Try
                Dim ms0 As New System.IO.MemoryStream()
                Dim Type As Integer = 6
                ProtoBuf.Serializer.Serialize(Of Integer)(ms0, Type)
                Dim paramsBytes = ms0.ToArray

                Dim ms1 As New System.IO.MemoryStream()
                Dim InternalPacket As New FENREVELPacket
                InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                ' NoLDC and the V1 plugin mean this probe always goes to the node's own service,
                ' never through a remote host.
                InternalPacket.LDCMode = LDCBrowseModeEnum.NoLDC
                InternalPacket.CommandNumber = command.GetFENREVELVersion
                InternalPacket.DataAsBytes = paramsBytes


                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                Dim ParametersBytes() As Byte = ms1.ToArray


                Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser.User, NetworkUser.PasswordEncrypted, False)
                Dim Response0 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(SecFENREVELBytes))
                m_LastSelectedWelreZoVersion = Response0.FENREVELVersion


            Catch ex As Exception
                GetVersionFailure = True
            End Try
            ' If the protobuf probe throws, the legacy GetVersion request is tried. If that also
            ' throws on the primary TCP transport, CheckPreferredNetwork is asked again, and a
            ' backup result reconnects on the backup port and repeats the protobuf probe.
            If GetVersionFailure Then

                Try
                    Dim ObjectSec(2) As Object
                    ObjectSec(0) = 1
                    ObjectSec(1) = "GetVersion"

                    Dim param(0) As Object
                    param(0) = 6
                    ObjectSec(2) = param
                    Dim SecEngineValues As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ObjectSec)))


                    m_LastSelectedWelreZoVersion = SecEngineValues(0)
                Catch ex As Exception
                    ' For any other transport, or a non-backup result, execution continues to the
                    ' success path below without a new version being read.
                    If PreferredNetwork = ENextConnectionType.NextConnectionType_UseTCP Then

                        PreferredNetwork = CheckPreferredNetwork(Host, iPort, iBackUpPort, True)

                        If PreferredNetwork = ENextConnectionType.NextConnectionType_UseBackup Then
                            CheckBoxUseBackup.Foreground = Brushes.LimeGreen
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                            CloseService(m_OPCWCF)
                            Dim OASTCPClient1 = New OASTCP.OASTCPClient
                            OASTCPClient1.Connect(Host, iBackUpPort)
                            m_OPCWCF = OASTCPClient1
                            Dim ms0 As New System.IO.MemoryStream()
                            Dim Type As Integer = 6
                            ProtoBuf.Serializer.Serialize(Of Integer)(ms0, Type)
                            Dim paramsBytes = ms0.ToArray

                            Dim ms1 As New System.IO.MemoryStream()
                            Dim InternalPacket As New FENREVELPacket
                            InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            InternalPacket.LDCMode = LDCBrowseModeEnum.NoLDC
                            InternalPacket.CommandNumber = command.GetFENREVELVersion
                            InternalPacket.DataAsBytes = paramsBytes


                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                            Dim ParametersBytes() As Byte = ms1.ToArray


                            Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser.User, NetworkUser.PasswordEncrypted, False)
                            Dim Response0 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(SecFENREVELBytes))
                            m_LastSelectedWelreZoVersion = Response0.FENREVELVersion
                        Else
                            CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                            CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
                        End If

                    End If

                End Try
            End If

        Catch ex As Exception

            ' Any unhandled failure, including one in the backup-port probe, closes the
            ' connection, clears the remote host, and reports False.
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            CloseService(m_OPCWCF)
            m_OPCWCF = Nothing

            ProgressRing.Visibility = Visibility.Hidden
            ProgressRing.IsActive = False
            Return False
        End Try

        ' Recording the node only here makes the reuse check at the top succeed on later calls
        ' with the same node.
        ServiceNodeRetrieved = NetworkNode


        ProgressRing.Visibility = Visibility.Hidden
        ProgressRing.IsActive = False
        Return True


    End Function

    ''' <summary>
    ''' Routes the button click to SelectRemoteSCADANode, which does all the work.
    ''' </summary>
    Private Sub ButtonSelectRemoteSCADANode_Click(sender As Object, e As EventArgs) Handles ButtonSelectRemoteSCADANode.Click
        SelectRemoteSCADANode()

    End Sub

    ''' <summary>
    ''' Checks that the chosen remote SCADA host supports hosting (version 140 or more) by probing
    ''' its version through the node's service. Only then does it remember the host and refresh,
    ''' which routes the listing's version probe through that host.
    ''' </summary>
    Private Sub SelectRemoteSCADANode()


        ButtonSelectRemoteSCADANode.Background = Brushes.Gray
        m_RemoteSCADAHostNameSelected = ""
        ' The host is cleared before validation, so a failed or cancelled selection always falls
        ' back to direct browsing.
        If ComboBoxRemoteSCADANodes.SelectedItem Is Nothing Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        Dim RemoteSCADAHostName As String = ComboBoxRemoteSCADANodes.SelectedItem.ToString

        If RemoteSCADAHostName = "" Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Try

            Dim Failed2 As Boolean = False
            Dim NetworkUser2 As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)

            ' The node's own version chooses the protocol, while the version returned through the
            ' host is stored separately in m_LastSelectedWelreZoVersionBaseOrRemoteSCADA.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Try
                    Dim ms0 As New System.IO.MemoryStream()
                    Dim Type As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(ms0, Type)
                    Dim paramsBytes = ms0.ToArray

                    Dim ms1 As New System.IO.MemoryStream()
                    Dim InternalPacket As New FENREVELPacket
                    ' RemoteSCADAHostName cannot be empty here because of the check above, so the
                    ' V2 remote host branch is always taken.
                    If RemoteSCADAHostName <> "" Then
                        InternalPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        InternalPacket.LDCMode = LDCBrowseModeEnum.LDCMode
                        InternalPacket.LDCHost = RemoteSCADAHostName
                    Else
                        InternalPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin

                    End If


                    InternalPacket.CommandNumber = command.GetFENREVELVersion
                    InternalPacket.DataAsBytes = paramsBytes

                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms1, InternalPacket)
                    Dim ParametersBytes() As Byte = ms1.ToArray


                    Dim SecFENREVELBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ParametersBytes, NetworkUser2.User, NetworkUser2.PasswordEncrypted, RemoteSCADAHostName <> "")
                    Dim Response0 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New System.IO.MemoryStream(SecFENREVELBytes))
                    ' As in RefreshNodes, a version below 1 falls back to the legacy request.
                    If Response0.FENREVELVersion < 1 Then
                        Failed2 = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Response0.FENREVELVersion

                    End If

                Catch ex As Exception
                    Failed2 = True

                End Try

            Else
                Failed2 = True
            End If
            ' The legacy fallback always uses the six-element host-routed layout, with GetVersion
            ' and the parameter 6.
            If Failed2 Then

                Dim SecFENREVELParams(5) As Object
                SecFENREVELParams(0) = 2
                SecFENREVELParams(1) = 1
                SecFENREVELParams(2) = RemoteSCADAHostName
                SecFENREVELParams(3) = ""
                SecFENREVELParams(4) = "GetVersion"
                Dim GetWelreZoParams(0) As Object
                GetWelreZoParams(0) = 6
                SecFENREVELParams(5) = GetWelreZoParams


                Dim SecEngineValues As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SecFENREVELParams)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = SecEngineValues(0)


            End If
            ' Hosts reporting below 140, including a failed read that leaves 0, are refused with
            ' an upgrade message and the remote host stays cleared.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                ButtonSelectRemoteSCADANode.Background = Brushes.Green
                m_RemoteSCADAHostNameSelected = RemoteSCADAHostName

                RefreshNodes()
            Else
                ButtonSelectRemoteSCADANode.Background = Brushes.Gray
                m_RemoteSCADAHostNameSelected = ""
                MessageBox.Show("Upgrade Network SCADA Service to support Remote SCADA Hosting", OEM_Engine_Service & " selected does not support Remote SCADA Hosting", MessageBoxButton.OK, MessageBoxImage.Error)

            End If
        Catch ex As Exception
            ' On any error the connection is closed and set to Nothing, so the next
            ' GetWelreZoService call reconnects instead of reusing it.
            ButtonSelectNode.Background = Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Brushes.Gray
            m_RemoteSCADAHostNameSelected = ""
            Try
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing

            Catch ex1 As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' After the first load, choosing another node turns the select button green;
    ''' ButtonSelectNode_Click turns it red again until its refresh succeeds.
    ''' </summary>
    Private Sub ComboBoxNetworkNodes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxNetworkNodes.SelectionChanged
        If m_LoadedOnce Then ButtonSelectNode.Background = Brushes.Green
    End Sub


    ''' <summary>
    ''' The result list is rebuilt from the final list view, so double-click additions and removals
    ''' take effect only through OK or Remove.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        m_LocalFinalLDCNodeList.Clear()

        For Each fldc In LDCNodesListViewFinal.Items
            m_LocalFinalLDCNodeList.Add(fldc)
        Next

        ' DialogResult is set only here; Cancel and the window's close box leave it unset.
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing through Cancel still runs SaveSettings in the Closing handler, but
    ''' m_LocalFinalLDCNodeList keeps whatever it last held.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Removes the selected final entry and immediately resynchronizes m_LocalFinalLDCNodeList, so
    ''' the change persists even when the dialog is later cancelled.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        If LDCNodesListViewFinal.SelectedItem IsNot Nothing Then
            LDCNodesListViewFinal.Items.Remove(LDCNodesListViewFinal.SelectedItem)
        End If
        m_LocalFinalLDCNodeList.Clear()
        For Each fldc As ClassLDCNode In LDCNodesListViewFinal.Items
            m_LocalFinalLDCNodeList.Add(fldc)


        Next
        ' The button stays disabled until the next selection change in the final list re-enables
        ' it.
        btnRemove.IsEnabled = False

    End Sub

    Private Sub lvAvailable_LostFocus(sender As Object, e As RoutedEventArgs) Handles LDCNodesListView.LostFocus
    End Sub
    ''' <summary>
    ''' This handles LDCNodesListViewFinal, so any selection change in the final list, even one that
    ''' clears the selection, re-enables Remove.
    ''' </summary>
    Private Sub lvAvailable_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LDCNodesListViewFinal.SelectionChanged
        btnRemove.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Settings are saved on every close, whether through OK, Cancel or the window frame.
    ''' </summary>
    Private Sub LDCNodesBrowser_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        SaveSettings()

    End Sub
    ''' <summary>
    ''' The same rule as in the constructor: any primary port other than 58727 is highlighted red
    ''' once the field loses focus.
    ''' </summary>
    Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
        If TextBoxTCPPort.Text <> "58727" Then

            TextBoxTCPPort.Background = Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Brushes.Transparent
        End If
    End Sub
End Class
