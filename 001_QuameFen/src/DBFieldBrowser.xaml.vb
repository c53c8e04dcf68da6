Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows

Imports MahApps.Metro.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

''' <summary>
''' Modal window that lets the user pick a network node, optionally a remote SCADA host reached
''' through it, then a data logging group and one of that group's fields, producing "group.field" in
''' TextBoxField. One service connection held in m_OPCWCF is shared by every request:
''' GetWelreZoService opens or reuses it, RefreshGroups fills the group list, and
''' DBListView_SelectionChanged fills the field list. Each request is sent either as a nested
''' protobuf packet or, for lower service versions, as a serialized object array, chosen from the
''' version last read from the target.
''' </summary>
Public Class DBFieldBrowser
    Inherits MetroWindow

    Private m_BaseGroup As String
    Private m_NetworkNode As String
    Private m_TreeViewLoaded As Boolean
    ''' <summary>
    ''' Used only to update its lblLogin label after a successful login, so the caller must set it
    ''' before SelectNetworkNode or SelectRemoteSCADANode can complete a login.
    ''' </summary>
    Friend parentMainWindow As MainWindow
    Private m_Props() As String
    Private m_Loaded As Boolean = False
    Private EnableBrowseSelection As Boolean
    ''' <summary>
    ''' The open connection used by every request in this window. It is set to Nothing after a
    ''' failed connect or request, and it is paired with ServiceNodeRetrieved to decide whether a
    ''' reconnect is needed.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Version reported by whichever target requests currently go to: the remote host when one is
    ''' selected, otherwise the base node. It is 0 after a failure. It gates protobuf use (300 and
    ''' up), the credential layout (below 311), listing remote hosts (140 and up) and listing groups
    ''' (128 and up).
    ''' </summary>
    Private m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    ''' <summary>
    ''' Version of the network node itself, read on each fresh connection in GetWelreZoService. The
    ''' login exchanges require 302 or higher, and it is reset to 0 when a refresh fails.
    ''' </summary>
    Private m_LastSelectedWelreZoVersion As Integer
    ''' <summary>
    ''' Node name the current m_OPCWCF was opened for. It is set only at the very end of a
    ''' successful connect and cleared at the start of a reconnect, so a half-finished connect is
    ''' never reused.
    ''' </summary>
    Private ServiceNodeRetrieved As String
    Private EnableTagSelection As Boolean
    Private ParametersArray() As String
    Private ParameterTypesArray() As String
    Private mLastUsedOPCWCF As IOPCWCF
    ''' <summary>
    ''' Items bound to ComboBoxNetworkNodes: the saved node list merged with names typed and
    ''' successfully selected in this session, kept free of duplicates.
    ''' </summary>
    Friend m_NetworkNodesList As New ObservableCollection(Of String)
    ''' <summary>
    ''' Set only after the first load has finished, so selection changes made while the window is
    ''' loading do not clear the lists.
    ''' </summary>
    Private m_LoadedOnce As Boolean = False
    ''' <summary>
    ''' An empty string means requests go to the base node. Otherwise it holds the host name that
    ''' packets are routed to. It is cleared whenever the connection is reopened or a request fails,
    ''' and it is set only after the host's version check passes.
    ''' </summary>
    Public m_RemoteSCADAHostNameSelected As String = ""
    Private m_LastUsedRemoteSCADAHostNameSelected As String = ""
    ''' <summary>
    ''' Set by OK, by Cancel and by closing the window, so a caller can tell that the user has
    ''' finished with it.
    ''' </summary>
    Friend Done As Boolean = False
    ''' <summary>
    ''' True only when the OK button ended the dialog. Cancel and closing leave it False, which is
    ''' how a caller tells the two outcomes apart.
    ''' </summary>
    Friend OKSelected As Boolean = False
    Private InitCompleted As Boolean = False
    ''' <summary>
    ''' Runs its body once per window instance. It restores the last used TCP port; any failure
    ''' during that assignment is ignored, so the box keeps its markup value.
    ''' </summary>
    Friend Sub Init()
        If Not InitCompleted Then
            InitCompleted = True
            Try
                TextBoxTCPPort.Text = LastUsedTCPPort
            Catch ex As Exception
            End Try
            ' A port other than the default 58727 is painted red as a warning.
            ' TextBoxTCPPort_LostFocus applies the same rule when the user edits the box.
            If TextBoxTCPPort.Text <> "58727" Then
                TextBoxTCPPort.Background = Windows.Media.Brushes.Firebrick
            Else
                TextBoxTCPPort.Background = Windows.Media.Brushes.Transparent
            End If
        End If
    End Sub
    Private Sub ButtonSelectNode_Click(sender As Object, e As EventArgs) Handles ButtonSelectNode.Click
        SelectNetworkNode()
    End Sub
    ''' <summary>
    ''' Validates both port boxes, connects to the node typed in the combo box, asks for a login
    ''' when CheckForNetworkUser returns False, remembers the node in settings and then lists its
    ''' data logging groups.
    ''' </summary>
    Friend Sub SelectNetworkNode()
        ' The numeric checks run before connecting because GetWelreZoService quietly falls back to
        ' default ports when the text does not convert.
        If Not IsNumeric(TextBoxTCPPort.Text) Then
            MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If Not IsNumeric(TextBoxBackupPort.Text) Then
            MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        Me.m_NetworkNode = ComboBoxNetworkNodes.Text
        ' Clearing the remote host before connecting makes the following refresh query the base
        ' node and rebuild the remote host list.
        Me.m_RemoteSCADAHostNameSelected = ""
        ' If the node is already connected, this returns True at once. Otherwise it opens a new
        ' connection and stores the node version in m_LastSelectedWelreZoVersion, which the login
        ' branch below depends on.
        If Not GetWelreZoService(Me.m_NetworkNode) Then
            Dim dlg As New FormServiceConnectError
            dlg.ShowDialog()
            Exit Sub
        End If
        ' The login dialog hides its node selector and second row because the node is already
        ' fixed by the combo box.
        If Not CheckForNetworkUser(m_NetworkNode) Then
            Dim dlgx As New dlgLogin
            dlgx.Owner = Me
            dlgx.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dlgx.cbNetworkNode.Visibility = Visibility.Collapsed
            Dim nodex As String = m_NetworkNode
            ' A WPF label treats the first underscore in its text as an access-key marker. The
            ' leading underscore added here absorbs that, so an underscore inside the node name is
            ' still displayed.
            If nodex.Contains("_") Then
                nodex = "_" & nodex
            End If
            dlgx.labelnetwork.Content = nodex
            dlgx.row2.Height = New GridLength(0)
            dlgx.Title = "Log Into Network Node"
            If dlgx.ShowDialog().Value Then
                ' The verify exchange only runs with node version 302 or higher over protobuf.
                ' Below that, confirming the dialog sends nothing from this method.
                If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                    ' attempt new login
                    Dim UserName As String
                    Dim Password As String
                    Dim EncryptedPassword As String = ""
                    UserName = dlgx.tbUser.Text
                    Password = dlgx.tbPassword.Password
                    ' An empty password is sent as an empty string and is not encrypted.
                    If Password <> "" Then
                        Dim cse As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                        EncryptedPassword = cse.EncryptData(Password)
                    End If

                    Dim LoginSuccess As Boolean = True
                    Dim Attempts As Integer = 0
                    ' Each pass sends one verify request. The loop ends on success, when the user
                    ' cancels the retry dialog, or after too many failures. Attempts goes from 0
                    ' to 6 across six retry dialogs, so at most seven verify requests are sent
                    ' before the "Too many attempts" message.
                    While LoginSuccess
                        Dim ver_user_pass As New Ver_User_Pass
                        ver_user_pass.Version = 1
                        ' Below version 311, the credentials also travel inside the payload. From
                        ' 311 on, the payload fields stay unset and only the credentials passed to
                        ' SecureFENREVELProtobuf are used.
                        If m_LastSelectedWelreZoVersion < 311 Then
                            ver_user_pass.UserName = UserName
                            ver_user_pass.EncryptedPassword = EncryptedPassword
                        End If


                        Dim s11a As New MemoryStream
                        ' Two-layer packing: Ver_User_Pass is serialized to bytes, those bytes
                        ' become DataAsBytes of a FENREVELPacket, and the packet is serialized
                        ' again before it is sent.
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(s11a, ver_user_pass)
                        Dim bytearray11 As Byte() = s11a.ToArray()
                        Dim s11 As New MemoryStream
                        Dim FENREVELPacket As New FENREVELPacket
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        FENREVELPacket.CommandNumber = command.Ver_Vefiry_User_Pass
                        FENREVELPacket.DataAsBytes = bytearray11
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s11, FENREVELPacket)
                        Dim bytearray11a As Byte() = s11.ToArray()

                        ' The credentials passed here are the ones just typed, not stored ones.
                        ' False keeps the request on the node itself rather than routing it to a
                        ' remote host.
                        Dim bytearray11b As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray11a, UserName, EncryptedPassword, False)
                        Dim ss11 As New MemoryStream(bytearray11b)
                        ' The reply is a string array. Element 0 is "Success" on acceptance;
                        ' otherwise element 1 carries the server's message, which is shown in the
                        ' retry dialog or the final error.
                        Dim de11 As String() = ProtoBuf.Serializer.Deserialize(Of String())(ss11)

                        If de11(0) <> "Success" Then
                            If Attempts > 5 Then
                                LoginSuccess = False
                                MessageBox.Show(de11(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                            Else
                                Dim dlg As New dlgLogin
                                dlg.Owner = Me
                                dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                dlg.cbNetworkNode.Visibility = Visibility.Collapsed
                                dlg.labelnetwork.Content = de11(1)
                                dlg.labelnetwork.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Yellow)
                                dlg.row2.Height = New GridLength(0)
                                dlg.Title = "Authentication Failure"
                                If dlg.ShowDialog.Value Then
                                    UserName = dlg.tbUser.Text
                                    Password = dlg.tbPassword.Password

                                    If Password <> "" Then
                                        Dim cse As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        EncryptedPassword = cse.EncryptData(Password)
                                    Else
                                        EncryptedPassword = ""
                                    End If
                                Else
                                    LoginSuccess = False
                                End If
                                Attempts += 1
                            End If
                        Else
                            ' The plain password and the node are handed to LogIn. The main
                            ' window's login label then switches to the log-off text, and the loop
                            ' ends.
                            LogIn(UserName, Password, m_NetworkNode)
                            parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()
                            LoginSuccess = False
                        End If
                    End While
                End If
            End If
        End If

        ' Settings are written only when the remembered node actually changes, so reselecting the
        ' same node does no disk write.
        Dim changed As Boolean = False
        If Settings_LastSelectedAlarmGroupBrowse <> Me.m_NetworkNode Then
            changed = True
        End If
        Settings_LastSelectedAlarmGroupBrowse = Me.m_NetworkNode
        If changed Then
            SaveSettings()
        End If
        ' This reuses the connection opened above, because ServiceNodeRetrieved now matches
        ' m_NetworkNode.
        Call RefreshGroups()
        ' RefreshGroups clears m_NetworkNode when it fails, so this comparison then fails and a
        ' node that could not be browsed is not added to the list.
        If ComboBoxNetworkNodes.Text = Me.m_NetworkNode Then
            If Not Settings_NodeList.Contains(ComboBoxNetworkNodes.Text) Then
                If Not Me.m_NetworkNodesList.Contains(ComboBoxNetworkNodes.Text) Then
                    Me.m_NetworkNodesList.Add(ComboBoxNetworkNodes.Text)
                End If
                ' ItemsSource is reassigned after adding so the combo box shows the new entry.
                Me.ComboBoxNetworkNodes.ItemsSource = m_NetworkNodesList
                If EnableBrowseSelection Then
                    DBListView.Items.Clear()
                    FieldListView.Items.Clear()
                    Me.Title = "Browse DB Fields - " & Me.m_NetworkNode
                    If Not GetWelreZoService(Me.m_NetworkNode) Then
                        Dim dlgx As New FormServiceConnectError
                        dlgx.ShowDialog()
                        Me.m_NetworkNode = ""
                        Me.Title = "Browse DB Fields"
                        Exit Sub
                    End If

                    changed = False
                    If Settings_LastSelectedAlarmGroupBrowse <> Me.m_NetworkNode Then
                        changed = True
                    End If
                    Settings_LastSelectedAlarmGroupBrowse = Me.m_NetworkNode
                    If changed Then
                        SaveSettings()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears both lists and confirms the target's version, optionally routed to the selected
    ''' remote host. When the base node is the target, it lists the remote hosts reachable through
    ''' it. Finally it asks for the data logging group names and puts them in DBListView.
    ''' </summary>
    Private Sub RefreshGroups()
        Dim DB_Tag_Field_Names() As String
        DBListView.Items.Clear()
        FieldListView.Items.Clear()
        ' The indicators stay red and gray until the version query below succeeds and turns the
        ' node button green.
        If Me.m_RemoteSCADAHostNameSelected = "" Then
            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
        End If

        If Not GetWelreZoService(Me.m_NetworkNode) Then
            Dim dlg As New FormServiceConnectError
            dlg.ShowDialog()
            Exit Sub
        End If
        ' These node-level credentials accompany every packet sent over the connection, even when
        ' the payload inside is meant for a remote host.
        Dim DBNode_User_And_Password As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_NetworkNode)
        Try
            ' get base version of FENREVEL Configuration and check for remote scadahosting supported if main version is supported.
            Dim Use_FENREVEL_V_300_Commands As Boolean = False
            ' With a protobuf-capable node of version 300 or higher, the version is asked for in
            ' packet form first. Otherwise, or if that fails, the object-array GetVersion call
            ' below is used.
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Try
                    Dim s1 As New MemoryStream
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(s1, VersionRequest)
                    Dim bytearray1 As Byte() = s1.ToArray()

                    Dim s2 As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    ' Routing rule used throughout: when a remote host is selected, the packet is
                    ' V2 with Remote_Request and LDCHost set to that host, and the last argument
                    ' of SecureFENREVELProtobuf is True. Otherwise a V1 packet goes to the node
                    ' itself.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    FENREVELPacket.CommandNumber = command.GetFENREVELVersion
                    FENREVELPacket.DataAsBytes = bytearray1
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                    Dim bytearray2 As Byte() = s2.ToArray()

                    Dim bytearray3 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray2, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ss As New MemoryStream(bytearray3)
                    Dim de As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(ss)

                    ' A version below 1 is treated as no usable answer in packet form and triggers
                    ' the object-array fallback.
                    If de.FENREVELVersion < 1 Then
                        Use_FENREVEL_V_300_Commands = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = de.FENREVELVersion
                    End If
                Catch ex As Exception
                    Use_FENREVEL_V_300_Commands = True
                End Try
            Else
                Use_FENREVEL_V_300_Commands = True
            End If

            ' Object-array request layouts: the base-node form is {1, method, parameters}, and the
            ' remote form is {2, 1, host, "", method, parameters}. The first returned element is
            ' read as the version.
            If Use_FENREVEL_V_300_Commands Then
                Dim m_Inputs(2) As Object
                Dim m_Parameters(0) As Object
                m_Parameters(0) = 6
                If m_RemoteSCADAHostNameSelected <> "" Then
                    ReDim m_Inputs(5)
                    m_Inputs(0) = 2
                    m_Inputs(1) = 1
                    m_Inputs(2) = m_RemoteSCADAHostNameSelected
                    m_Inputs(3) = ""
                    m_Inputs(4) = "GetVersion"
                    m_Inputs(5) = m_Parameters
                Else
                    m_Inputs(0) = 1
                    m_Inputs(1) = "GetVersion"
                    m_Inputs(2) = m_Parameters
                End If
                ' ClassByteConvert turns the object array into bytes for SecureWelreZo and turns
                ' the reply bytes back into objects.
                Dim Returns() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Returns(0)
            End If

            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Green
        Catch exx As Exception
            ' On any failure the connection is dropped and the routing state is reset, so
            ' GetWelreZoService reconnects from scratch. The base-or-remote version stays 0, so
            ' the second stage below skips both lists and ends with the retrieval error message.
            Try
                CloseService(m_OPCWCF)
                m_OPCWCF = Nothing
            Catch
            End Try
            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
            Me.m_RemoteSCADAHostNameSelected = ""
            m_LastSelectedWelreZoVersion = 0
            If Not GetWelreZoService(Me.m_NetworkNode) Then
                Dim dlg As New FormServiceConnectError
                dlg.ShowDialog()
                Exit Sub
            End If
        End Try

        Try
            ' The credentials for the node plus the selected host go inside payloads. The outer
            ' transport call keeps using the node-level credentials fetched earlier.
            Dim DBNode_User_And_RemoteSCADANodePassword As ClassUserAndPassword = GetUserAndPassword(Me.m_NetworkNode, m_RemoteSCADAHostNameSelected)
            ' The remote host list is rebuilt only while the base node is the target. After a host
            ' is chosen, the combo box keeps its items so the user can switch hosts.
            If Me.m_RemoteSCADAHostNameSelected = "" Then
                ButtonSelectRemoteSCADANode.IsEnabled = False
                ComboBoxRemoteSCADANodes.IsEnabled = False
                ComboBoxRemoteSCADANodes.Items.Clear()
                ' Hosts are listed only when the version is 140 or higher. Below that, the remote
                ' controls stay disabled and empty.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                    Dim ReturnedStrings() As String
                    Dim r As Object()

                    Try
                        ' In packet form this uses the GetConnectedClients command. The reply is
                        ' repacked into the same two-element shape as the older call, result then
                        ' names, so one block below handles both.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim s1a As New MemoryStream
                            Dim ver_user_pass As New Ver_User_Pass
                            ver_user_pass.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                ver_user_pass.UserName = DBNode_User_And_RemoteSCADANodePassword.User
                                ver_user_pass.EncryptedPassword = DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted
                            End If
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(s1a, ver_user_pass)
                            Dim bytearray1a As Byte() = s1a.ToArray()

                            Dim s1 As New MemoryStream
                            Dim FENREVELPacket As New FENREVELPacket
                            FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            FENREVELPacket.CommandNumber = command.GetConnectedClients
                            FENREVELPacket.DataAsBytes = bytearray1a
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s1, FENREVELPacket)
                            Dim bytearray1 As Byte() = s1.ToArray()

                            Dim bytearray1b As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray1, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, False)
                            Dim ss1 As New MemoryStream(bytearray1b)
                            Dim de1 As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(ss1)

                            r = New Object(1) {}
                            r(0) = de1.Result
                            ' A missing Nodes array becomes an empty one, so the length check
                            ' below sees zero hosts instead of failing.
                            If de1.Nodes Is Nothing Then
                                Dim defaultNodesList(-1) As String
                                r(1) = defaultNodesList
                            Else
                                r(1) = de1.Nodes
                            End If

                        Else
                            ' The older call asks the node for the object named
                            ' "RemoteSCADAHostingNodesConnected". Its parameters are a version
                            ' number 1 followed by the user and the encrypted password.
                            Dim m_Inputs(2) As Object
                            m_Inputs(0) = 1
                            m_Inputs(1) = "SecureGetWelreZoObject"
                            Dim m_Parameters(3) As Object ' pass network user name and password
                            m_Parameters(0) = 1 ' use this version
                            m_Parameters(1) = DBNode_User_And_RemoteSCADANodePassword.User
                            m_Parameters(2) = DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted
                            m_Parameters(3) = "RemoteSCADAHostingNodesConnected"
                            m_Inputs(2) = m_Parameters
                            r = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                        End If
                    Catch
                        Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
                        ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                        Me.m_RemoteSCADAHostNameSelected = ""
                        CloseService(m_OPCWCF)
                        m_OPCWCF = Nothing
                    End Try

                    ' The host controls are enabled only when at least one name comes back, and
                    ' the first host is preselected. Routing still does not change until the user
                    ' presses the remote select button.
                    If r IsNot Nothing Then
                        If r(0).ToString = "Success" Then
                            ReturnedStrings = r(1)
                            If ReturnedStrings.GetLength(0) > 0 Then
                                Dim s As String
                                For Each s In ReturnedStrings
                                    ComboBoxRemoteSCADANodes.Items.Add(s)
                                Next
                                ButtonSelectRemoteSCADANode.IsEnabled = True
                                ComboBoxRemoteSCADANodes.IsEnabled = True
                                ComboBoxRemoteSCADANodes.SelectedIndex = 0
                            End If
                        End If
                    End If


                End If
            End If

            ' Group names are requested only at version 128 or higher. Below that,
            ' DB_Tag_Field_Names stays Nothing and the retrieval error below is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim s1 As New MemoryStream
                    Dim ver_user_pass As New Ver_User_Pass
                    ver_user_pass.Version = 1
                    ' Credential layout by version: below 311, the user and encrypted password go
                    ' in the payload. From 311 with a remote host, the user is empty and the
                    ' password field holds ComputeABAsString of the two. From 311 without a host,
                    ' both fields stay unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ver_user_pass.UserName = DBNode_User_And_RemoteSCADANodePassword.User
                        ver_user_pass.EncryptedPassword = DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ver_user_pass.UserName = ""
                            ver_user_pass.EncryptedPassword = ABFunctions.ComputeABAsString(DBNode_User_And_RemoteSCADANodePassword.User, DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted)
                        End If
                    End If
                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(s1, ver_user_pass)
                    Dim bytearray1a As Byte() = s1.ToArray()

                    Dim s2 As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command number 155 is sent as a raw number. Its reply is read as a string
                    ' array of group names, in the same Success-first shape as the older call.
                    FENREVELPacket.CommandNumber = 155
                    FENREVELPacket.DataAsBytes = bytearray1a
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                    Dim bytearray1 As Byte() = s2.ToArray()

                    Dim bytearray2 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray1, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ss1 As New MemoryStream(bytearray2)
                    DB_Tag_Field_Names = ProtoBuf.Serializer.Deserialize(Of String())(ss1)

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    Dim m_Inputs(5) As Object
                    m_Inputs(0) = 2
                    m_Inputs(1) = 1
                    m_Inputs(2) = m_RemoteSCADAHostNameSelected
                    m_Inputs(3) = ""
                    m_Inputs(4) = "SecureGetDBNames"
                    Dim m_Parameters(2) As Object ' pass network user name and password
                    m_Parameters(0) = 1 ' use this version
                    m_Parameters(1) = DBNode_User_And_RemoteSCADANodePassword.User
                    m_Parameters(2) = DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted
                    m_Inputs(5) = m_Parameters
                    DB_Tag_Field_Names = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                Else
                    Dim m_Inputs(2) As Object
                    m_Inputs(0) = 1
                    m_Inputs(1) = "SecureGetDBNames"
                    Dim m_Parameters(2) As Object ' pass network user name and password
                    m_Parameters(0) = 1 ' use this version
                    m_Parameters(1) = DBNode_User_And_RemoteSCADANodePassword.User
                    m_Parameters(2) = DBNode_User_And_RemoteSCADANodePassword.PasswordEncrypted
                    m_Inputs(2) = m_Parameters
                    DB_Tag_Field_Names = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                End If
            End If

            ' This is Nothing when the version was below 128, because no request was made.
            If DB_Tag_Field_Names Is Nothing Then
                MessageBox.Show("Cannot Retrieve Data Logging Groups On Selected Network Node", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' Element 0 is the status and is skipped by cnt. For example, {"Success","DB1","DB2"}
            ' lists DB1 and DB2, while any other status shows element 1 as the error text.
            If DB_Tag_Field_Names(0) = "Success" Then
                Dim cnt As Integer = 0
                Dim Str As String
                For Each Str In DB_Tag_Field_Names
                    If cnt > 0 Then
                        Me.DBListView.Items.Add(Str)
                    End If
                    cnt += 1
                Next
            Else
                MessageBox.Show(DB_Tag_Field_Names(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Any failure resets the indicators and the routing and clears m_NetworkNode. The
            ' caller's check against the combo box text then skips adding this node to the list.
            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
            Me.m_RemoteSCADAHostNameSelected = ""
            m_LastSelectedWelreZoVersion = 0
            Dim dlg As New FormServiceConnectError
            dlg.ShowDialog()
            Me.m_NetworkNode = ""

        End Try
    End Sub
    ''' <summary>
    ''' Merges the saved node list into the bound collection, selects the last browsed node if it is
    ''' present, and lists its groups straight away.
    ''' </summary>
    Private Sub AlarmGroupBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        If Settings_NodeList.Count > 0 Then
            For Each i As Object In Settings_NodeList
                If Not Me.m_NetworkNodesList.Contains(i) Then
                    Me.m_NetworkNodesList.Add(i)
                End If
            Next
        End If

        Me.ComboBoxNetworkNodes.ItemsSource = Me.m_NetworkNodesList

        For Each item In Me.ComboBoxNetworkNodes.Items
            ' Items are compared with the saved name by value. If none match, the combo box text
            ' stays as it was and that text is used as the node.
            If item = Settings_LastSelectedAlarmGroupBrowse Then
                Me.ComboBoxNetworkNodes.SelectedItem = item
                Exit For
            End If
        Next
        Me.m_NetworkNode = ComboBoxNetworkNodes.Text
        RefreshGroups()

        ' Set last so the selection change made just above does not clear the lists it has filled.
        Me.m_LoadedOnce = True
    End Sub
    ''' <summary>
    ''' Returns True when a working connection to NetworkNode exists. It reuses the cached one or
    ''' opens a new one through the route chosen by CheckPreferredNetwork, and on a fresh connection
    ''' it reads the node version into m_LastSelectedWelreZoVersion. On any failure it returns False
    ''' with m_OPCWCF set to Nothing.
    ''' </summary>
    Private Function GetWelreZoService(NetworkNode As String) As Boolean
        ' The cache hit needs both an open connection and the same node name. Any other name
        ' forces a full reconnect and resets the remote host selection.
        If Me.m_OPCWCF IsNot Nothing And NetworkNode = Me.ServiceNodeRetrieved Then
            'WCF already obtained, exit success
            Return True
        Else
            'WCF needs to be obtained
            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
            Me.m_RemoteSCADAHostNameSelected = ""
            Me.ServiceNodeRetrieved = ""
            ' The previous connection is closed before a new one is opened, so only one is held at
            ' a time.
            CloseService(Me.m_OPCWCF)
            Try
                Me.m_OPCWCF = Nothing
            Catch
            End Try
            Try
                ' These defaults apply when the text boxes do not convert. The backup box is read
                ' first, so a backup value that cannot be converted also leaves the primary port
                ' at 58727.
                Dim BackupPortNumber As Integer = 58737
                Dim PrimaryPortNumber As Integer = 58727
                Try
                    BackupPortNumber = Convert.ToInt32(Me.TextBoxBackupPort.Text)
                    PrimaryPortNumber = Convert.ToInt32(Me.TextBoxTCPPort.Text)
                Catch
                End Try
                Dim usePortNumber As Integer = PrimaryPortNumber
                Dim useBackupPortNumber As Integer = BackupPortNumber
                Dim useNodeName As String = NetworkNode
                Dim portnumberstring As String
                ' A port can follow the node name. For "host:5000", the node is "host" and the
                ' port 5000. For "host:5000:6000", both suffixes are stripped: 5000 becomes the
                ' primary port and 6000 is discarded, while the backup port still comes from its
                ' text box.
                Dim portNumberLocation As Integer = NetworkNode.LastIndexOf(":")
                If portNumberLocation > -1 Then
                    portnumberstring = NetworkNode.Remove(0, portNumberLocation + 1)
                    useNodeName = NetworkNode.Remove(portNumberLocation)
                    portNumberLocation = useNodeName.LastIndexOf(":")
                    If portNumberLocation > -1 Then
                        portnumberstring = useNodeName.Remove(0, portNumberLocation + 1)
                        useNodeName = useNodeName.Remove(portNumberLocation)
                    End If
                    Try
                        usePortNumber = Convert.ToInt32(portnumberstring)

                    Catch
                    End Try
                End If

                ' A name that does not resolve throws, which the outer catch turns into False.
                Dim addressList As Net.IPAddress() = System.Net.Dns.GetHostAddresses(useNodeName)
                Dim address As Net.IPAddress
                Dim hasIPV4 As Boolean = False
                For Each address In addressList
                    If address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        hasIPV4 = True
                        Exit For
                    End If
                Next
                ' At least one IPv4 address is required; a node that resolves only to other
                ' address families is refused.
                If Not hasIPV4 Then
                    Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
                    ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                    Me.m_RemoteSCADAHostNameSelected = ""
                    Me.m_OPCWCF = Nothing
                    Return False
                End If

                ' The last argument is False here and True in the retry below, where the primary
                ' TCP connection has already failed.
                Dim PreferredNetwork As Integer = ModuleNetworkConnect.CheckPreferredNetwork(useNodeName, usePortNumber, useBackupPortNumber, False)
                If PreferredNetwork = ENextConnectionType.NextConnectionType_TryNone Then
                    ' The checkbox colors show the route in use: lime green marks the active one
                    ' and grey marks inactive ones. With no usable route, both turn grey and the
                    ' connect fails.
                    CheckBoxUseTCP.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    CheckBoxUseBackup.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
                    ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                    Me.m_RemoteSCADAHostNameSelected = ""
                    Me.m_OPCWCF = Nothing
                    Return False
                ElseIf PreferredNetwork = ENextConnectionType.NextConnectionType_UseTCP Then
                    CheckBoxUseTCP.Foreground = Windows.Media.Brushes.LimeGreen
                    CheckBoxUseBackup.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    Dim i As New OASTCP.OASTCPClient
                    i.Connect(useNodeName, usePortNumber)
                    Me.m_OPCWCF = i
                ElseIf PreferredNetwork = ENextConnectionType.NextConnectionType_UseBackup Then

                    CheckBoxUseBackup.Foreground = Windows.Media.Brushes.LimeGreen
                    CheckBoxUseTCP.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    Dim i As New OASTCP.OASTCPClient
                    i.Connect(useNodeName, useBackupPortNumber)
                    Me.m_OPCWCF = i
                ElseIf PreferredNetwork = ENextConnectionType.NextConnectionType_UseWCF Then
                    CheckBoxUseTCP.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                    CheckBoxUseBackup.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))

                    ' The WCF route always uses port 58724 and ignores both port boxes and any
                    ' port given in the node name.
                    Dim url As String = useNodeName & ":58724"
                    Dim externalBaseAddress = "net.tcp://" & url & "/WelreZoService/OPCWCF/"

                    Dim remoteAddress = New System.ServiceModel.EndpointAddress(New Uri(externalBaseAddress))

                    Dim binding = New System.ServiceModel.NetTcpBinding
                    binding.Security.Mode = ServiceModel.SecurityMode.None
                    ' The maximum message size and reader quotas are raised to Int32.MaxValue so
                    ' large replies are not rejected by the binding.
                    binding.MaxReceivedMessageSize = 2147483647


                    Dim quotas As New System.Xml.XmlDictionaryReaderQuotas
                    quotas.MaxArrayLength = Int32.MaxValue
                    quotas.MaxBytesPerRead = Int32.MaxValue
                    quotas.MaxDepth = Int32.MaxValue
                    ' ReaderQuotas is assigned through reflection, which replaces the binding's
                    ' quota object with the one built above.
                    binding.GetType.GetProperty("ReaderQuotas").SetValue(binding, quotas, Nothing)

                    binding.Security.Mode = System.ServiceModel.SecurityMode.None


                    Dim channelFactory As New System.ServiceModel.ChannelFactory(Of IOPCWCF)(binding, remoteAddress)
                    Dim i As IOPCWCF = channelFactory.CreateChannel
                    ' The one-hour operation timeout is applied only when the factory reports
                    ' Opened.
                    If channelFactory.State = ServiceModel.CommunicationState.Opened Then
                        CType(i, ServiceModel.IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                    End If
                    Me.m_OPCWCF = i

                End If

                ' check for FENREVEL version
                Dim DBNode_User_And_Password As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_NetworkNode)

                Dim Use_FENREVEL_V_300_Commands As Boolean = False
                Try
                    Dim s1 As New MemoryStream
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(s1, VersionRequest)
                    Dim bytearray1 As Byte() = s1.ToArray()

                    Dim s2 As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    ' DoNotHandleLDC keeps this version query on the node itself.
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.DoNotHandleLDC
                    FENREVELPacket.CommandNumber = command.GetFENREVELVersion
                    FENREVELPacket.DataAsBytes = bytearray1
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                    Dim bytearray2 As Byte() = s2.ToArray()

                    Dim bytearray3 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray2, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, False)
                    Dim ss As New MemoryStream(bytearray3)
                    Dim de As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(ss)

                    If de.FENREVELVersion < 1 Then
                        Use_FENREVEL_V_300_Commands = True
                    Else
                        m_LastSelectedWelreZoVersion = de.FENREVELVersion
                    End If
                Catch ex As Exception
                    Use_FENREVEL_V_300_Commands = True
                End Try

                ' The object-array GetVersion call is the fallback. If it throws on a primary TCP
                ' connection, the backup port is tried.
                If Use_FENREVEL_V_300_Commands Then
                    Try
                        Dim m_Inputs(2) As Object
                        m_Inputs(0) = 1
                        m_Inputs(1) = "GetVersion"
                        Dim m_Parameters(0) As Object
                        m_Parameters(0) = 6
                        m_Inputs(2) = m_Parameters
                        Dim Returns() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                        m_LastSelectedWelreZoVersion = Returns(0)
                    Catch ex As Exception
                        ' the primary connection failed, try the backup port
                        If PreferredNetwork = ENextConnectionType.NextConnectionType_UseTCP Then
                            PreferredNetwork = ModuleNetworkConnect.CheckPreferredNetwork(useNodeName, usePortNumber, useBackupPortNumber, True)
                            If PreferredNetwork = ENextConnectionType.NextConnectionType_UseBackup Then
                                CheckBoxUseBackup.Foreground = Windows.Media.Brushes.LimeGreen
                                CheckBoxUseTCP.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))

                                CloseService(Me.m_OPCWCF)
                                Dim i As New OASTCP.OASTCPClient
                                i.Connect(useNodeName, useBackupPortNumber)
                                Me.m_OPCWCF = i

                                Dim s1 As New MemoryStream
                                Dim VersionRequest As Integer = 6
                                ProtoBuf.Serializer.Serialize(Of Integer)(s1, VersionRequest)
                                Dim bytearray1 As Byte() = s1.ToArray()

                                Dim s2 As New MemoryStream
                                Dim FENREVELPacket As New FENREVELPacket
                                FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                FENREVELPacket.LDCMode = LDC_Handling_Modes.DoNotHandleLDC
                                FENREVELPacket.CommandNumber = command.GetFENREVELVersion
                                FENREVELPacket.DataAsBytes = bytearray1
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                                Dim bytearray2 As Byte() = s2.ToArray()

                                Dim bytearray3 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray2, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, False)
                                Dim ss As New MemoryStream(bytearray3)
                                Dim de As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(ss)

                                If de.FENREVELVersion < 1 Then
                                    Use_FENREVEL_V_300_Commands = True
                                Else
                                    m_LastSelectedWelreZoVersion = de.FENREVELVersion
                                End If
                            Else
                                ' When the backup is not chosen, both routes show as inactive. The
                                ' method still goes on to cache the connection and return True.
                                CheckBoxUseTCP.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                                CheckBoxUseBackup.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 214, 214, 214))
                            End If
                        End If
                    End Try
                End If

            Catch ex As Exception
                ' Any failure in resolving, connecting or version checking leaves no connection
                ' and returns False, so callers show FormServiceConnectError.
                Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                Me.m_RemoteSCADAHostNameSelected = ""
                CloseService(Me.m_OPCWCF)
                Me.m_OPCWCF = Nothing
                Return False
            End Try
            ' The node is cached only after every step has succeeded.
            Me.ServiceNodeRetrieved = NetworkNode
            Return True
        End If
    End Function
    ''' <summary>
    ''' After the first load, changing the node clears both lists. The groups shown belonged to the
    ''' previous node until the select button is pressed again.
    ''' </summary>
    Private Sub ComboBoxNetworkNodes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxNetworkNodes.SelectionChanged
        If Me.m_LoadedOnce Then
            DBListView.Items.Clear()
            FieldListView.Items.Clear()
        End If
    End Sub
    Private Sub ButtonSelectRemoteSCADANode_Click(sender As Object, e As EventArgs) Handles ButtonSelectRemoteSCADANode.Click
        SelectRemoteSCADANode()
    End Sub
    ''' <summary>
    ''' Checks the chosen remote host, logs in to it if needed, and confirms its version through the
    ''' base node connection. Only when the version is 140 or higher does it switch routing to the
    ''' host and refresh the groups.
    ''' </summary>
    Friend Sub SelectRemoteSCADANode()
        ' Routing is cleared first, so any early exit or failure leaves the base node as the
        ' target.
        Me.ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
        Me.m_RemoteSCADAHostNameSelected = ""
        If ComboBoxRemoteSCADANodes.SelectedItem Is Nothing Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim str As String = ComboBoxRemoteSCADANodes.SelectedItem.ToString
        If str = "" Then
            MessageBox.Show("Select Remote SCADA Hosting Name", "Remote SCADA Hosting Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Node-level credentials are used for the transport call. Host-level credentials come from
        ' the login stored by LogInLDC.
        Dim DBNode_User_And_Password As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_NetworkNode)

        Try
            If str <> "" Then
                ' When CheckForLDCUser returns False, a login dialog titled for the host is shown,
                ' with the same underscore handling as the node login.
                If Not CheckForLDCUser(m_NetworkNode, str) Then
                    Dim dlgx As New dlgLogin
                    dlgx.Owner = Me
                    dlgx.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    dlgx.cbNetworkNode.Visibility = Visibility.Collapsed
                    Dim nodex As String = str
                    If nodex.Contains("_") Then
                        nodex = "_" & nodex
                    End If
                    dlgx.labelnetwork.Content = nodex
                    dlgx.row2.Height = New GridLength(0)
                    dlgx.Title = "Log Into LDC Node"
                    If dlgx.ShowDialog().Value Then
                        ' The gate uses the node's own version, because the verify request travels
                        ' through the node to the host.
                        If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                            ' attempt new login
                            Dim UserName As String
                            Dim Password As String
                            Dim EncryptedPassword As String = ""
                            UserName = dlgx.tbUser.Text
                            Password = dlgx.tbPassword.Password
                            If Password <> "" Then
                                Dim cse As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                EncryptedPassword = cse.EncryptData(Password)
                            End If

                            Dim LoginSuccess As Boolean = True
                            Dim Attempts As Integer = 0
                            While LoginSuccess
                                Dim ver_user_pass As New Ver_User_Pass
                                ver_user_pass.Version = 1
                                If m_LastSelectedWelreZoVersion < 311 Then
                                    ver_user_pass.UserName = UserName
                                    ver_user_pass.EncryptedPassword = EncryptedPassword
                                Else
                                    ' With a host named, version 311 or higher sends an empty user
                                    ' and ComputeABAsString of the typed user and encrypted
                                    ' password instead of the plain fields.
                                    If str <> "" Then
                                        ver_user_pass.UserName = ""
                                        ver_user_pass.EncryptedPassword = ABFunctions.ComputeABAsString(UserName, EncryptedPassword)
                                    End If
                                End If

                                Dim s11a As New MemoryStream
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(s11a, ver_user_pass)
                                Dim bytearray11 As Byte() = s11a.ToArray()
                                Dim s11 As New MemoryStream
                                Dim FENREVELPacket As New FENREVELPacket
                                If str <> "" Then
                                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    FENREVELPacket.LDCHost = str
                                Else
                                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If

                                FENREVELPacket.CommandNumber = command.Ver_Vefiry_User_Pass
                                FENREVELPacket.DataAsBytes = bytearray11
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s11, FENREVELPacket)
                                Dim bytearray11a As Byte() = s11.ToArray()

                                ' True routes the verify request to the host named in LDCHost,
                                ' while the node credentials authenticate the transport.
                                Dim bytearray11b As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray11a, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, str <> "")
                                Dim ss11 As New MemoryStream(bytearray11b)
                                Dim de11 As String() = ProtoBuf.Serializer.Deserialize(Of String())(ss11)

                                If de11(0) <> "Success" Then
                                    If Attempts > 5 Then
                                        LoginSuccess = False
                                        MessageBox.Show(de11(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Else
                                        Dim dlg As New dlgLogin
                                        dlg.Owner = Me
                                        dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                        dlg.cbNetworkNode.Visibility = Visibility.Collapsed
                                        dlg.labelnetwork.Content = de11(1)
                                        dlg.labelnetwork.Foreground = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Yellow)
                                        dlg.row2.Height = New GridLength(0)
                                        dlg.Title = "Authentication Failure"
                                        If dlg.ShowDialog.Value Then
                                            UserName = dlg.tbUser.Text
                                            Password = dlg.tbPassword.Password

                                            If Password <> "" Then
                                                Dim cse As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                                EncryptedPassword = cse.EncryptData(Password)
                                            Else
                                                EncryptedPassword = ""
                                            End If
                                        Else
                                            LoginSuccess = False
                                        End If
                                        Attempts += 1
                                    End If
                                Else
                                    ' LogInLDC records the login against both the node and the
                                    ' host, and the main window label switches to the log-off
                                    ' text.
                                    LogInLDC(UserName, Password, m_NetworkNode, str)
                                    parentMainWindow.lblLogin.Content = "Log Off - " & GetLogOffName()
                                    LoginSuccess = False
                                End If
                            End While
                        End If
                    End If
                End If
            End If

            ' Asks the host, through the node, for its version: in packet form first, falling back
            ' to the remote object-array GetVersion call. The result goes into the base-or-remote
            ' version.
            Dim use_alt_version As Boolean = False
            If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Try
                    Dim s1 As New MemoryStream
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(s1, VersionRequest)
                    Dim bytearray1 As Byte() = s1.ToArray()

                    Dim s2 As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If str <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = str
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = command.GetFENREVELVersion
                    FENREVELPacket.DataAsBytes = bytearray1
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                    Dim bytearray2 As Byte() = s2.ToArray()

                    Dim bytearray3 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray2, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, str <> "")
                    Dim ss As New MemoryStream(bytearray3)
                    Dim de As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(ss)
                    If de.FENREVELVersion < 1 Then
                        use_alt_version = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = de.FENREVELVersion
                    End If

                Catch ex As Exception
                    use_alt_version = True
                End Try
            Else
                use_alt_version = True
            End If

            ' The fallback always uses the six-slot remote layout, because str is known to be
            ' non-empty here.
            If use_alt_version Then
                Dim m_Inputs(5) As Object
                m_Inputs(0) = 2
                m_Inputs(1) = 1
                m_Inputs(2) = str
                m_Inputs(3) = ""
                m_Inputs(4) = "GetVersion"
                Dim m_Parameters(0) As Object
                m_Parameters(0) = 6
                m_Inputs(5) = m_Parameters

                Dim Returns() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Returns(0)
            End If
            ' The host name must be stored before RefreshGroups runs, because RefreshGroups routes
            ' every request by m_RemoteSCADAHostNameSelected.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Green
                Me.m_RemoteSCADAHostNameSelected = str
                RefreshGroups()
            Else
                ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                Me.m_RemoteSCADAHostNameSelected = ""
                ' OEM_Engine_Service supplies the service name in the caption.
                MessageBox.Show("Upgrade Network SCADA Service to support Remote SCADA Hosting", OEM_Engine_Service & " selected does not support Remote SCADA Hosting", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Any failure resets the indicators, drops the connection and leaves the base node as
            ' the target, so the next action reconnects.
            Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
            ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
            Me.m_RemoteSCADAHostNameSelected = ""
            Try
                CloseService(Me.m_OPCWCF)
                Me.m_OPCWCF = Nothing
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' OKSelected marks the accepted outcome. Callers read TextBoxField for the chosen
    ''' "group.field".
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        OKSelected = True
        Me.DialogResult = True
        Done = True
    End Sub

    ''' <summary>
    ''' OKSelected is left False, which distinguishes Cancel from OK even though both set
    ''' DialogResult.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = True
        Done = True
    End Sub

    ''' <summary>
    ''' Builds the result only when both a group and a field are selected. For example, group DB1
    ''' and field Temp give "DB1.Temp".
    ''' </summary>
    Private Sub FieldListView_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles FieldListView.SelectionChanged
        If FieldListView.SelectedItem IsNot Nothing AndAlso DBListView.SelectedItem IsNot Nothing Then
            TextBoxField.Text = DBListView.SelectedItem.ToString & "." & FieldListView.SelectedItem.ToString
        End If
    End Sub

    ''' <summary>
    ''' Fetches the fields of the selected group through the current route. The same Success-first
    ''' reply shape as the group list is used, with element 0 dropped.
    ''' </summary>
    Private Sub DBListView_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles DBListView.SelectionChanged
        If DBListView.SelectedItem IsNot Nothing Then
            Dim sel As String = DBListView.SelectedItem.ToString
            FieldListView.Items.Clear()
            Dim DB_Tag_Field_Names() As String
            Try

                ' The host-aware credentials go in the payload and the node credentials go in the
                ' transport call, as in RefreshGroups.
                Dim RemoteSCADANode_User_And_Password As ClassUserAndPassword = GetUserAndPassword(Me.m_NetworkNode, m_RemoteSCADAHostNameSelected)
                Dim DBNode_User_And_Password As ClassUserAndPassword = GetNetworkUserAndPassword(Me.m_NetworkNode)
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim s1 As New MemoryStream
                    Dim ver_user_pass_string As New Ver_User_Pass_String
                    ver_user_pass_string.Version = 1
                    ' Same version-dependent credential layout as the group request: plain fields
                    ' below 311, and from 311 an empty user with ComputeABAsString only when a
                    ' host is selected.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        ver_user_pass_string.UserName = RemoteSCADANode_User_And_Password.User
                        ver_user_pass_string.EncryptedPassword = RemoteSCADANode_User_And_Password.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ver_user_pass_string.UserName = ""
                            ver_user_pass_string.EncryptedPassword = ABFunctions.ComputeABAsString(RemoteSCADANode_User_And_Password.User, RemoteSCADANode_User_And_Password.PasswordEncrypted)
                        End If
                    End If

                    ' StringValue carries the selected group name, which the service needs to know
                    ' whose fields to return.
                    ver_user_pass_string.StringValue = sel
                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(s1, ver_user_pass_string)
                    Dim bytearray1 As Byte() = s1.ToArray()

                    Dim s2 As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command number 166 is sent as a raw number, and its reply is read as the
                    ' string array of field names.
                    FENREVELPacket.CommandNumber = 166
                    FENREVELPacket.DataAsBytes = bytearray1
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(s2, FENREVELPacket)
                    Dim bytearray2 As Byte() = s2.ToArray()
                    Dim bytearray3 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytearray2, DBNode_User_And_Password.User, DBNode_User_And_Password.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim ss1 As New MemoryStream(bytearray3)
                    DB_Tag_Field_Names = ProtoBuf.Serializer.Deserialize(Of String())(ss1)
                Else
                    ' The older calls pass the group name as the fourth parameter of
                    ' SecureGetHistoryTagNames, using the six-slot layout when a host is selected.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        Dim m_Inputs(5) As Object
                        m_Inputs(0) = 2
                        m_Inputs(1) = 1
                        m_Inputs(2) = m_RemoteSCADAHostNameSelected
                        m_Inputs(3) = ""
                        m_Inputs(4) = "SecureGetHistoryTagNames"

                        Dim m_Parameters(3) As Object ' pass network user name and password
                        m_Parameters(0) = 1 ' use this version
                        m_Parameters(1) = RemoteSCADANode_User_And_Password.User
                        m_Parameters(2) = RemoteSCADANode_User_And_Password.PasswordEncrypted
                        m_Parameters(3) = sel

                        m_Inputs(5) = m_Parameters

                        DB_Tag_Field_Names = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                    Else
                        Dim m_Inputs(2) As Object
                        m_Inputs(0) = 1
                        m_Inputs(1) = "SecureGetHistoryTagNames"
                        Dim m_Parameters(3) As Object ' pass network user name and password
                        m_Parameters(0) = 1 ' use this version
                        m_Parameters(1) = RemoteSCADANode_User_And_Password.User
                        m_Parameters(2) = RemoteSCADANode_User_And_Password.PasswordEncrypted
                        m_Parameters(3) = sel
                        m_Inputs(2) = m_Parameters

                        DB_Tag_Field_Names = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(m_Inputs)))
                    End If
                End If
                If DB_Tag_Field_Names Is Nothing Then
                    MessageBox.Show("Cannot Retrieve Data Logging Group Fields On Selected Network Node", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' For example, {"Success","Temp","Flow"} lists Temp and Flow. Any other status
                ' shows element 1 as the error.
                If DB_Tag_Field_Names(0) = "Success" Then
                    Dim cnt As Integer = 0
                    Dim Str As String
                    For Each Str In DB_Tag_Field_Names
                        If cnt > 0 Then
                            Me.FieldListView.Items.Add(Str)
                        End If
                        cnt += 1
                    Next
                Else
                    MessageBox.Show(DB_Tag_Field_Names(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Catch ex As Exception
                ' A failure clears the routing and the node, so the user must select the node
                ' again before browsing further.
                Me.ButtonSelectNode.Background = Windows.Media.Brushes.Firebrick
                ButtonSelectRemoteSCADANode.Background = Windows.Media.Brushes.Gray
                Me.m_RemoteSCADAHostNameSelected = ""
                m_LastSelectedWelreZoVersion = 0
                Dim dlg As New FormServiceConnectError
                dlg.ShowDialog()
                Me.m_NetworkNode = ""
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the window is only hidden, so the same instance with its connection
    ''' and state can be shown again. Done still signals that the user has finished.
    ''' </summary>
    Private Sub DBFieldBrowser_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Visibility = Visibility.Hidden
        Done = True
    End Sub

    Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
        ' Repeats the warning color rule from Init each time the port box loses focus.
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Windows.Media.Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Windows.Media.Brushes.Transparent
        End If
    End Sub
End Class
