' Drives the tag browser's choice of a remote host node and its drill-down into direct OPC servers
' and branches. SelectRemoteSCADANode checks the service version and may run a retrying login
' (command 383). It then asks the remote host for its version, falling back to a legacy call. On
' success it stores m_RemoteSCADAHostNameSelected and reloads the tag tree. OPCServerSelected
' later reads that host name and m_LastSelectedWelreZoVersionBaseOrRemoteSCADA to choose between
' protobuf and legacy branch requests, so remote browsing depends on a prior successful selection.
' Tree items carry a '!'-joined path in Tag, and flags checked at the top of the expansion
' handlers let a pass skip re-listing.
Option Explicit On

Imports System.IO
Imports System.ServiceModel
Imports System.Windows.Threading
Imports ABCommands
Imports Newtonsoft.Json
Imports BeldaTo
Imports QuameFen.Controls
Imports QuameFen.FENREVEL_DriverLibrary
Imports ProtoBuf
Imports Xceed.Wpf.Toolkit

Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Any edit to the access path rebuilds the composed tag shown to the user.
    ''' </summary>
    Private Sub TextBoxDirectOPCAccessPath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxDirectOPCAccessPath.TextChanged
        UpdateFinalTag()
    End Sub

    Private Sub CheckBoxKeepOnScan_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxKeepOnScan.Click
        UpdateFinalTag()
    End Sub

    ''' <summary>
    ''' One-shot timer: it disables itself and then re-enables tree selection handling, so clicks
    ''' that arrive before it fires are not treated as selections.
    ''' </summary>
    Private Sub TimerSetLastTagNode_Tick(sender As Object, e As EventArgs) Handles TimerSetLastTagNode.Tick
        TimerSetLastTagNode.Enabled = False
        m_EnableTreeViewSelection = True
        m_FirstTimeInClick = True
    End Sub

    Private Sub ComboBoxNetworkNodes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxNetworkNodes.SelectionChanged
        If m_LoadedOnce Then

        End If
    End Sub

    Private Sub ButtonSelectRemoteSCADANode_Click(sender As Object, e As EventArgs) Handles ButtonSelectRemoteSCADANode.Click
        SelectRemoteSCADANode()
    End Sub

    ''' <summary>
    ''' Protobuf packets take the node credentials as transport credentials. The host login is a
    ''' separate step and runs only when CheckForLDCUser reports no user for this host.
    ''' </summary>
    Friend Sub SelectRemoteSCADANode()
        If ComboBoxRemoteSCADANodes.Text = "" Then
            MessageBox.Show("Select Live Data Cloud Node", "LDC Node Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ButtonSelectRemoteSCADANode.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 43, 43, 43))
        Dim rsHostName As String
        ' The host name is cleared before any network call, so a failed selection leaves no host
        ' selected and later requests fall back to the local form.
        m_RemoteSCADAHostNameSelected = ""
        rsHostName = ComboBoxRemoteSCADANodes.Text
        ' Reset to 0 so that the threshold checks below fail unless a version query actually
        ' succeeds.
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
        ButtonSelectRemoteSCADANode.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 43, 43, 43))
        Dim userandpassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        If m_LastSelectedWelreZoVersion >= 140 Then
            Try
                Dim useGetVer As Boolean
                If rsHostName <> "" Then
                    If CheckForLDCUser(m_NetworkNode, rsHostName) = False Then
                        Dim newFENREVELRemoteSCADALogin As New dlgLogin
                        newFENREVELRemoteSCADALogin.Owner = Me
                        newFENREVELRemoteSCADALogin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                        newFENREVELRemoteSCADALogin.cbNetworkNode.Visibility = Visibility.Hidden
                        Dim leHostName As String = rsHostName
                        ' WPF label text treats the first underscore as an access-key marker.
                        ' Prefixing one, for example "a_b" becomes "_a_b", lets that marker be
                        ' consumed so the host's own underscore is displayed.
                        If leHostName.Contains("_") Then
                            leHostName = "_" & leHostName
                        End If
                        newFENREVELRemoteSCADALogin.labelnetwork.Content = leHostName
                        ' Collapsing this row to zero height hides that part of the login form.
                        newFENREVELRemoteSCADALogin.row2.Height = New System.Windows.GridLength(0)
                        newFENREVELRemoteSCADALogin.Title = "Log Into LDC Node"
                        If newFENREVELRemoteSCADALogin.ShowDialog = True Then
                            ' The login exchange only happens for versions of 302 or higher with
                            ' protobuf enabled. Otherwise the dialog result is not sent anywhere.
                            If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf Then
                                Dim username As String = newFENREVELRemoteSCADALogin.tbUser.Text
                                Dim clearpassword As String = newFENREVELRemoteSCADALogin.tbPassword.Password
                                Dim password As String = ""
                                ' An empty clear password is sent as an empty string rather than
                                ' being encrypted.
                                If clearpassword <> "" Then
                                    Dim encrypt As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
                                    password = encrypt.EncryptData(clearpassword)
                                End If
                                Dim keepTrying As Boolean = True
                                Dim attempts As Integer = 0
                                ' Each pass rebuilds and resends the login packet with the latest
                                ' credentials. The loop ends on success, when the retry dialog is
                                ' cancelled, or once attempts exceeds 5.
                                While keepTrying
                                    Dim ver_user_pass As New Ver_User_Pass
                                    ver_user_pass.Version = 1
                                    ' Below version 311 the user name and encrypted password
                                    ' travel as separate fields. From 311 the user name is blank
                                    ' and ComputeABAsString of both values is sent instead.
                                    If m_LastSelectedWelreZoVersion < 311 Then
                                        ver_user_pass.UserName = username
                                        ver_user_pass.EncryptedPassword = password
                                    Else
                                        If rsHostName <> "" Then
                                            ver_user_pass.UserName = ""
                                            ver_user_pass.EncryptedPassword = ComputeABAsString(username, password)
                                        End If

                                    End If
                                    Dim stream7 As New System.IO.MemoryStream()
                                    Serializer.Serialize(stream7, ver_user_pass)
                                    Dim sendLogInData As Byte() = stream7.ToArray()

                                    ' The serialized login message is wrapped as the body of an
                                    ' outer packet. A non-empty host marks it as a remote request
                                    ' addressed to that host.
                                    Dim stream4 As New System.IO.MemoryStream()
                                    Dim fenreVelPacket As New FENREVELPacket
                                    If rsHostName <> "" Then
                                        fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                        fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                        fenreVelPacket.LDCHost = rsHostName
                                    Else
                                        fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                    End If
                                    fenreVelPacket.CommandNumber = 383
                                    fenreVelPacket.DataAsBytes = sendLogInData
                                    Serializer.Serialize(stream4, fenreVelPacket)
                                    Dim vFENREVELPacket As Byte() = stream4.ToArray()

                                    ' The last argument tells the transport whether this is a
                                    ' remote-host call. It is true here because rsHostName was
                                    ' checked to be non-empty.
                                    Dim tmpArray() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vFENREVELPacket, userandpassword.User, userandpassword.PasswordEncrypted, rsHostName <> "")

                                    Dim stream6 As New System.IO.MemoryStream(tmpArray)
                                    ' The reply is a string array: element 0 is "Success" on
                                    ' success, and otherwise element 1 carries the message shown
                                    ' to the user.
                                    Dim result() As String = Serializer.Deserialize(Of String())(stream6)
                                    If result(0) <> "Success" Then
                                        ' attempts starts at 0 and grows by one per retry, so up
                                        ' to seven requests are sent (the first plus six retries)
                                        ' before "Too many attemps" ends the loop.
                                        If attempts > 5 Then
                                            keepTrying = False
                                            MessageBox.Show(result(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Else
                                            Dim newFENREVELRemoteSCADALogin_Try2 As New dlgLogin
                                            newFENREVELRemoteSCADALogin_Try2.Owner = Me
                                            newFENREVELRemoteSCADALogin_Try2.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                                            newFENREVELRemoteSCADALogin_Try2.cbNetworkNode.Visibility = Visibility.Hidden
                                            ' The server's failure message replaces the host
                                            ' label, shown in yellow, so the user sees why the
                                            ' previous try failed.
                                            newFENREVELRemoteSCADALogin_Try2.labelnetwork.Content = result(1)
                                            newFENREVELRemoteSCADALogin_Try2.labelnetwork.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Yellow)
                                            newFENREVELRemoteSCADALogin_Try2.row2.Height = New System.Windows.GridLength(0)
                                            newFENREVELRemoteSCADALogin_Try2.Title = "Authentication Failure"
                                            If newFENREVELRemoteSCADALogin_Try2.ShowDialog = True Then
                                                username = newFENREVELRemoteSCADALogin_Try2.tbUser.Text
                                                clearpassword = newFENREVELRemoteSCADALogin_Try2.tbPassword.Password
                                                If clearpassword <> "" Then
                                                    Dim encrypt As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
                                                    password = encrypt.EncryptData(clearpassword)
                                                Else
                                                    password = ""
                                                End If
                                            Else
                                                keepTrying = False
                                            End If
                                            attempts = attempts + 1
                                        End If
                                    Else
                                        ' On success the clear password, not the encrypted one, is
                                        ' handed to LogInLDC, and the main window's login label
                                        ' switches to a log-off caption.
                                        LogInLDC(username, clearpassword, m_NetworkNode, rsHostName)
                                        parentMainWindow.lblLogin.Content() = "Log Off - " & GetLogOffName()
                                        keepTrying = False

                                    End If
                                End While
                            End If
                        End If
                    End If
                End If
                useGetVer = False
                ' The protobuf version query is tried first. A result below 1, or any
                ' exception, falls back to the legacy GetVersion call through
                ' SecureWelreZo.
                If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                    Try
                        Dim stream2 As New System.IO.MemoryStream()
                        Dim s As Integer = 6
                        Serializer.Serialize(stream2, s)
                        Dim sData As Byte() = stream2.ToArray()

                        Dim stream3 As New System.IO.MemoryStream()
                        Dim fenreVelPacket As New FENREVELPacket
                        ' The version query is always sent as a remote request to rsHostName,
                        ' regardless of whether a login step ran.
                        fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        fenreVelPacket.LDCHost = rsHostName
                        fenreVelPacket.CommandNumber = 300
                        fenreVelPacket.DataAsBytes = sData
                        Serializer.Serialize(stream3, fenreVelPacket)
                        Dim vFENREVELPacket As Byte() = stream3.ToArray()

                        Dim tmpArray() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vFENREVELPacket, userandpassword.User, userandpassword.PasswordEncrypted, rsHostName <> "")

                        Dim stream6 As New System.IO.MemoryStream(tmpArray)

                        Dim retVal As Integer = (Serializer.Deserialize(Of Response_GetVersion_6)(stream6)).FENREVELVersion
                        ' A version below 1 is treated as no answer and triggers the legacy
                        ' fallback.
                        If retVal < 1 Then
                            useGetVer = True
                        Else
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = retVal
                        End If
                    Catch ex As Exception
                        useGetVer = True

                    End Try
                Else
                    useGetVer = True
                End If
                If useGetVer = True Then

                    ' The legacy call packs the host name into an object array. If result(0)
                    ' cannot be converted by CInt, the exception reaches the outer Catch and the
                    ' node is set offline.
                    Dim result() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, rsHostName, "", "GetVersion", New Object() {1}})))

                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = CInt(result(0))
                End If
                ' The remote host also needs a version of at least 140. For example, a reply of
                ' 139 sets the node offline and shows the upgrade message without reloading tags.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                    ButtonSelectRemoteSCADANode.Background = Brushes.Green
                    m_RemoteSCADAHostNameSelected = rsHostName
                    ' The host name is stored before GetParameterStrings runs, so that call and
                    ' later requests see the selected host.
                    GetParameterStrings()
                Else
                    SetAsOffline()
                    MessageBox.Show("Upgrade Network SCADA Service to support Remote SCADA Hosting", OEM_Engine_Service & " selected does not support Remote SCADA Hosting", MessageBoxButton.OK, MessageBoxImage.Hand)
                    Exit Sub

                End If

            Catch ex As Exception
                SetAsOffline()
                Exit Sub

            End Try
        Else
            MessageBox.Show("Upgrade Service to support Remote SCADA Hosting", OEM_Engine_Service & " selected does not support Remote SCADA Hosting", MessageBoxButton.OK, MessageBoxImage.Hand)
            Exit Sub
        End If
        Dim remTreeViewItem As TreeViewItem = Nothing
        ' The tree is reloaded from the root (empty path) only after a successful selection,
        ' because every failure path above exits the method first.
        ShowTags(m_NetworkNode, "", remTreeViewItem)
        If m_RemoteSCADAHostNameSelected <> "" Then
            Me.Title = "Browse Tags - " & m_NetworkNode & " - " & m_RemoteSCADAHostNameSelected
        End If
    End Sub

    ''' <summary>
    ''' The variable list is refilled from the parameters of the chosen tag and the first entry is
    ''' preselected. If ShowParameters returns Nothing, the list stays empty and the final tag is
    ''' not rebuilt.
    ''' </summary>
    Private Sub TagSelected(ByVal FullTagPath As String)
        Dim parameters() As String
        Dim remTreeViewItem As TreeViewItem = Nothing
        parameters = ShowParameters(m_NetworkNode, FullTagPath, remTreeViewItem)
        ListViewVariables.Items.Clear()
        If Not parameters Is Nothing Then
            For Each sPar As String In parameters
                ListViewVariables.Items.Add(sPar)
            Next
            ListViewVariables.SelectedIndex = 0
            UpdateFinalTag()
        End If
    End Sub

    ''' <summary>
    ''' Switches the browser into direct OPC mode by hiding group controls and forcing both check
    ''' boxes on, then lists the node's OPC servers as child items.
    ''' </summary>
    Private Sub DirectOPCSelected(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.btnAddMultiple.Visibility = Visibility.Hidden
        Me.TextBoxGroup.Visibility = Visibility.Hidden
        Me.CheckBoxDirectOPC.IsChecked = True
        Me.CheckBoxKeepOnScan.IsChecked = True
        ' OPCServerSelected sets this flag when a server item expands. The next pass here only
        ' clears it, so the server list is not rebuilt over the branches just loaded.
        If (m_OPCServerSelected) Then
            m_OPCServerSelected = False
        Else
            Dim items() As String
            Dim remTreeViewItem As TreeViewItem = Nothing

            items = ShowOPCServers(m_NetworkNode, remTreeViewItem)
            If Not items Is Nothing Then
                ' Old children, including the placeholder, are removed before the fresh server
                ' list is added.
                sender.Items.clear()
                For Each item As String In items

                    Dim newText As New TextBlock
                    newText.Text = item
                    Dim newItem As New TreeViewItem
                    AddHandler newItem.Expanded, AddressOf Me.OPCServerSelected
                    ' Tags accumulate a path. For example, a parent Tag of "Node" and a server
                    ' "Srv" give "Node!Srv", and branches then extend it in the same way.
                    newItem.Tag = sender.Tag & "!" & item
                    newItem.Header = newText
                    sender.Items.Add(newItem)
                    sender.IsExpanded = True
                    newItem.Items.Add(New TreeViewItem)
                Next
                Me.TextBoxTag.Text = ""
                Me.TextBoxOPCItem.Text = ""
                ' Marking the event handled stops it from reaching ancestor items.
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub OPCServerSelected(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.btnAddMultiple.Visibility = Visibility.Hidden
        Me.TextBoxGroup.Visibility = Visibility.Hidden
        m_OPCServerSelected = True
        Me.CheckBoxDirectOPC.IsChecked = True
        If m_BranchSelected Then
            m_BranchSelected = False
            Return
        End If
        ' The server name comes from the TextBlock header, with a single leading underscore
        ' removed before it is sent.
        Dim sServer As String = CStr(sender.Header.Text)
        If (sServer.StartsWith("_")) Then
            sServer = sServer.Remove(0, 1)
        End If
        Dim sNode As String = ""
        Dim sendAppGUID As String
        ' The GUID is prefixed "L" when sNode is empty and "R" otherwise.
        If sNode = "" Then
            sendAppGUID = "L" & GetInstanceGUID()
        Else
            sendAppGUID = "R" & GetInstanceGUID()
        End If

        Me.TextBoxTag.Text = ""
        Me.TextBoxOPCItem.Text = ""
        Dim referencePath As String
        Dim result() As String
        ' userandpassword authenticates the transport call, while userandpassword2, looked up for
        ' the selected host, goes inside the request body.
        Dim userandpassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        ' Below version 128 no request is made and result stays Nothing, which leads to the "Error
        ' Returning OPC Branches" message.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            Dim userandpassword2 As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim stream8 As New System.IO.MemoryStream()
                    Dim getOPCBranches4_2 As New Get_OPCBranches_4
                    getOPCBranches4_2.Version = 1
                    ' The same version split as the login applies: separate user and password
                    ' fields below 311, and a blank user with ComputeABAsString from 311 when a
                    ' host is selected.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        getOPCBranches4_2.UserName = userandpassword2.User
                        getOPCBranches4_2.EncryptedPassword = userandpassword2.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            getOPCBranches4_2.UserName = ""
                            getOPCBranches4_2.EncryptedPassword = ComputeABAsString(userandpassword2.User, userandpassword2.PasswordEncrypted)
                        End If

                    End If

                    getOPCBranches4_2.NodeName = sNode
                    getOPCBranches4_2.SendAppGUID = sendAppGUID
                    getOPCBranches4_2.ServerName = sServer
                    getOPCBranches4_2.ReferencePath = referencePath

                    Serializer.Serialize(stream8, getOPCBranches4_2)
                    Dim getOpcbranches4 As Byte() = stream8.ToArray()


                    Dim stream4 As New System.IO.MemoryStream()
                    Dim fenreVelPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' The branch query is sent as command 284, framed in the same way as the login
                    ' packet: a remote request when a host is selected, otherwise the main plugin
                    ' version.
                    fenreVelPacket.CommandNumber = 284
                    fenreVelPacket.DataAsBytes = getOpcbranches4
                    Serializer.Serialize(stream4, fenreVelPacket)
                    Dim vFENREVELPacket As Byte() = stream4.ToArray()

                    Dim tmpArray() As Byte = m_OPCWCF.SecureFENREVELProtobuf(vFENREVELPacket, userandpassword.User, userandpassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim errorMessage As Boolean = False
                    ' From version 311 the reply must pass through ConfigUnPack first. Its
                    ' instance argument is the computed string for a remote host, or
                    ' BaseInstanceID for the base service.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim inst As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            inst = ComputeABAsString(userandpassword2.User, userandpassword2.PasswordEncrypted)
                        Else
                            inst = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            tmpArray = ConfigUnPack(ComputeABAsString(userandpassword2.User, userandpassword2.PasswordEncrypted), inst, tmpArray)
                        Catch ex As Exception
                            ReDim result(1)
                            result(0) = "Error"
                            result(1) = "Invalid security access."
                            errorMessage = True
                        End Try
                    End If
                    If errorMessage = False Then
                        Dim stream6 As New System.IO.MemoryStream(tmpArray)
                        result = (Serializer.Deserialize(Of String())(stream6))
                    End If
                Else

                    ' The legacy form includes the host name and routing values only when a host
                    ' is selected. The local form sends the same argument list directly.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetOPCBranches4", New Object() {1, userandpassword2.User, userandpassword2.PasswordEncrypted, sNode, sendAppGUID, sServer, referencePath}})))
                    Else

                        result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetOPCBranches4", New Object() {1, userandpassword2.User, userandpassword2.PasswordEncrypted, sNode, sendAppGUID, sServer, referencePath}})))
                    End If
                End If
            Catch ex As Exception
                ' After an exception result may still be Nothing, which the check below reports.
                SetAsOffline()
            End Try
        End If
        If result Is Nothing Then
            MessageBox.Show("Error Returning OPC Branches", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim Items() As String
        ' A successful reply drops its status element. For example, {"Success","a","b","c"} sizes
        ' Items with ReDim Items(2) and fills it with "a","b","c".
        If result(0) = "Success" Then
            ReDim Items(result.GetLength(0) - 2)
            For i As Integer = 1 To result.GetLength(0) - 1
                Items(i - 1) = result(i)
            Next
        Else
            MessageBox.Show(result(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not Items Is Nothing Then
            ' A second "Error" marker can also appear inside the payload itself. It is only
            ' checked when at least two items exist.
            If Items.GetLength(0) > 1 Then
                If Items(0) = "Error" Then
                    MessageBox.Show(Items(1), "Error Returning Branches", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            End If
            sender.Items.Clear()
            ' Only odd positions become branch items. For example, Items {"x0","x1","x2","x3"}
            ' creates branches "x1" and "x3".
            For i As Integer = 1 To Items.GetLength(0) - 1 Step 2


                Dim newText As New TextBlock
                newText.Text = Items(i)
                Dim newItem As New TreeViewItem
                ' Each branch expands through OPCBranchSelected and gets its own placeholder child
                ' so it shows an expander.
                AddHandler newItem.Expanded, AddressOf Me.OPCBranchSelected
                newItem.Tag = sender.Tag & "!" & Items(i)
                newItem.Header = newText
                sender.Items.Add(newItem)
                newItem.Items.Add(New TreeViewItem)
            Next
        End If
    End Sub

End Class
