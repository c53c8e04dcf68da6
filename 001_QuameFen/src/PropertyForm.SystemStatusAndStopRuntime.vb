' Polls the selected network node on each TimerGetSystemStatus tick for runtime state, license
' text and system-error flags, and lets the user stop the runtime. The tick handler picks one of
' three request formats from the server version number and the protobuf setting. It writes the
' reply into the toolbars, the license label, the error indicator and, on the newest format, the
' tag tree colours. When a request fails it marks the form offline, stops polling and calls
' UpdateLabelWelreZoServiceStatus, which turns the text in lblRuntimeStatus.Tag into the status
' banner and the start/stop button look. StopRuntime sends the stop command, reports any error,
' then re-reads the running state into RuntimeStatus.
Imports System.IO
Imports System.Windows.Markup
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports QuameFen.ModuleNetworkConnect

Partial Public Class PropertyForm : Inherits Control

#Region "Properties Form Private Variables"
    ''' <summary>
    ''' Shared by every PropertyForm instance; it is protobuf-serialized as a string and sent as the
    ''' payload of command 401, so each form polls with the same value.
    ''' </summary>
    Private Shared m_GUID As String

    ''' <summary>
    ''' Re-entrancy guard for the tick handler: set on entry and cleared on every exit path,
    ''' including the early exits and after the outer Catch. Any new Exit Sub must clear it first,
    ''' or polling stops for good.
    ''' </summary>
    Private m_InTimerUpdateValue As Boolean


    ''' <summary>
    ''' Blink phase for the system-error indicator; flipped on each tick while an unread system
    ''' error is reported, so the fill alternates between Red and Goldenrod.
    ''' </summary>
    Private m_LastSystemErrorAlertImage As Boolean

    ''' <summary>
    ''' Runs one status poll per tick. The reply format depends on
    ''' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA: 305+ with protobuf and a Tags configuration
    ''' uses command 401 and also returns tag and group qualities; 300+ with protobuf uses command
    ''' 323; anything else uses the object-array SecureWelreZo call.
    ''' </summary>
    Private Sub TimerGetSystemStatus_Tick(sender As Object, e As EventArgs) Handles TimerGetSystemStatus.Tick

        ' A tick that arrives while the previous one is still running is dropped, not queued.
        If m_InTimerUpdateValue = True Then
            Exit Sub
        End If
        m_InTimerUpdateValue = True

        ' With no status proxy there is nothing to poll: the form is reset to not running and the
        ' properties view is closed.
        If m_OPCWCFForGetStatus Is Nothing = True Then
            lblLicense.Visibility = Visibility.Collapsed
            RuntimeStatus = False
            m_InTimerUpdateValue = False
            CloseProperties()
            Exit Sub
        End If

        ' Below 154 the server is not polled at all and the UI is left as it is.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 154 Then
            m_InTimerUpdateValue = False
            Exit Sub
        End If

        Dim bRuntime As Boolean
        ' These defaults are what the UI shows when a legacy reply is not "Success": not running,
        ' empty license, and both error flags False, which gives a green indicator.
        Dim sLicense As String = ""
        Dim bConnected As Boolean = True
        Dim bSystemErrorAcknowledged As Boolean
        Dim bSystemErrorExists As Boolean

        Try
            Dim netobj As ClassUserAndPassword
            ' Credentials for the selected node; they authenticate every request sent from this
            ' handler.
            netobj = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            Try

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 305 AndAlso m_OPCWCF.UseProtobuf AndAlso ConfigurationType = ConfigType.Tags Then

                    Dim mstream As New MemoryStream()
                    ' The GUID is serialized on its own first, and its bytes become DataAsBytes of
                    ' the outer packet.
                    ProtoBuf.Serializer.Serialize(mstream, m_GUID)
                    Dim arGuid() As Byte = mstream.ToArray()

                    Dim mstream1 As New MemoryStream()
                    Dim serverData As New FENREVELPacket
                    ' When a remote SCADA host is selected, the packet is Version 2 with LDCMode 1
                    ' and LDCHost set, and the last argument to SecureFENREVELProtobuf is True.
                    ' With no host it is Version 1 and False. Every packet built in this file
                    ' follows the same rule.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverData.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverData.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverData.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverData.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    serverData.CommandNumber = 401

                    serverData.DataAsBytes = arGuid
                    ProtoBuf.Serializer.Serialize(mstream1, serverData)

                    Dim arSend() As Byte = mstream1.ToArray()

                    Dim arReceived() As Byte = m_OPCWCF.SecureFENREVELProtobuf(arSend, netobj.User, netobj.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim objReceivedBytes As New MemoryStream(arReceived)
                    ' The reply carries the status flags plus optional lists of per-tag and
                    ' per-group quality.
                    Dim oStatus As Status_Error_And_TagNQs = ProtoBuf.Serializer.Deserialize(Of Status_Error_And_TagNQs)(objReceivedBytes)

                    bRuntime = oStatus.Runtime
                    sLicense = oStatus.LicenseString
                    ' Despite the local name, this holds SystemErrorHasOccurredAndNotRead; it
                    ' drives the blinking indicator below.
                    bSystemErrorAcknowledged = oStatus.SystemErrorHasOccurredAndNotRead
                    bSystemErrorExists = oStatus.SystemErrorExists

                    ' Tags are looked up by FullName in m_TagTreeViewItems; names not in the tree
                    ' are skipped. Good quality gives White in the dark theme and Black in the
                    ' light theme, and bad quality gives Red in both.
                    If oStatus.TagNQs IsNot Nothing AndAlso oStatus.TagNQs.Count > 0 Then
                        For Each oTagNQ As TagNQ In oStatus.TagNQs

                            If m_TagTreeViewItems.ContainsKey(oTagNQ.FullName) = True Then
                                Dim cc As ContentControl = m_TagTreeViewItems(oTagNQ.FullName)
                                If DarkTheme = True Then
                                    If oTagNQ.Quality = True Then
                                        cc.Foreground = New SolidColorBrush(Colors.White)
                                    Else
                                        cc.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                Else
                                    If oTagNQ.Quality = True Then
                                        cc.Foreground = New SolidColorBrush(Colors.Black)
                                    Else
                                        cc.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                End If
                            End If

                        Next
                    End If

                    If oStatus.GroupNQs IsNot Nothing AndAlso oStatus.GroupNQs.Count > 0 Then
                        For Each oGroupNQ As GroupNQ In oStatus.GroupNQs

                            ' Group entries are keyed as root name, dot, group name. For example,
                            ' root "Groups" and FullName "Area1" look up "Groups.Area1".
                            If m_TagTreeViewItems.ContainsKey(m_RootNameGroup & "." & oGroupNQ.FullName) = True Then
                                Dim TempObject1 As Label = CType(CType(m_TagTreeViewItems(m_RootNameGroup & "." & oGroupNQ.FullName), TreeViewItem).Header, Label)
                                If DarkTheme = True Then
                                    If oGroupNQ.Quality = True Then
                                        TempObject1.Foreground = New SolidColorBrush(Colors.White)
                                    Else
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                Else
                                    If oGroupNQ.Quality = True Then
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Black)
                                    Else
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                End If

                                Dim sTag As String
                                ' In a WPF Label the first underscore marks an access key and is
                                ' hidden, so prepending one makes the name's own underscore show
                                ' up in the text.
                                If TempObject1.Tag.Contains("_") Then
                                    sTag = "_" + TempObject1.Tag
                                Else
                                    sTag = TempObject1.Tag
                                End If

                                If oGroupNQ.Quality = False Then
                                    ' A bad group shows its bad-tag count after the name. For
                                    ' example, Tag "Pumps" with 3 bad tags becomes "Pumps - 3". A
                                    ' good group shows the bare name, so an earlier count is
                                    ' cleared.
                                    sTag = sTag & " - " & oGroupNQ.NumberOfBadTags.ToString("0")
                                End If
                                TempObject1.Content = sTag

                            ElseIf oGroupNQ.FullName = m_RootNameGroup AndAlso m_TagTreeViewItems.ContainsKey(m_RootNameGroup) = True Then

                                Dim TempObject1 As Label = CType(CType(m_TagTreeViewItems(m_RootNameGroup), TreeViewItem).Header, Label)
                                If DarkTheme = True Then
                                    If oGroupNQ.Quality = True Then
                                        TempObject1.Foreground = New SolidColorBrush(Colors.White)
                                    Else
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                Else
                                    If oGroupNQ.Quality = True Then
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Black)
                                    Else
                                        TempObject1.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                End If
                                Dim sTag As String = TempObject1.Tag
                                If oGroupNQ.Quality = False Then
                                    sTag = sTag & " - " & oGroupNQ.NumberOfBadTags.ToString("0")
                                End If
                                TempObject1.Content = sTag

                            End If

                        Next
                    End If


                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then

                    Dim mstream1 As New MemoryStream()
                    Dim serverData As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        serverData.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        serverData.LDCMode = LDC_Handling_Modes.Remote_Request
                        serverData.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        serverData.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    serverData.CommandNumber = 323

                    ProtoBuf.Serializer.Serialize(mstream1, serverData)

                    Dim arSend() As Byte = mstream1.ToArray()

                    Dim arReceived() As Byte = m_OPCWCF.SecureFENREVELProtobuf(arSend, netobj.User, netobj.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim objReceivedBytes As New MemoryStream(arReceived)
                    Dim oStatus As Service_Status_And_Error_Status = ProtoBuf.Serializer.Deserialize(Of Service_Status_And_Error_Status)(objReceivedBytes)

                    bRuntime = oStatus.Runtime
                    sLicense = oStatus.LicenseString
                    bSystemErrorAcknowledged = oStatus.SystemErrorHasOccurredAndNotRead
                    bSystemErrorExists = oStatus.SystemErrorExists
                Else
                    ' Legacy object-array protocol. A remote host wraps the call as {2, 1, host,
                    ' "", method, args}, and a local call is {1, method, args}. This path uses
                    ' m_OPCWCFForGetStatus, while the protobuf paths use m_OPCWCF.
                    Dim result() As Object

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        result = ClassByteConvert.FromByte(m_OPCWCFForGetStatus.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetServiceStatusAndErrorStatus", New Object() {1}})))
                    Else
                        result = ClassByteConvert.FromByte(m_OPCWCFForGetStatus.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetServiceStatusAndErrorStatus", New Object() {1}})))
                    End If

                    ' Reply layout: element 0 is "Success", followed by runtime, license,
                    ' unread-error and error-exists flags in that order.
                    If result(0) = "Success" Then
                        bRuntime = CBool(result(1))
                        sLicense = CStr(result(2))
                        bSystemErrorAcknowledged = CBool(result(3))
                        bSystemErrorExists = CBool(result(4))

                    End If
                End If

            Catch ex As Exception
                ' Any failure in the request or the decoding counts as a lost connection and sends
                ' the form to the offline branch below.
                bConnected = False
                SetAsOffline()
            End Try

            If bConnected Then
                ToolBar1.Visibility = Visibility.Visible
                ToolBar2.Visibility = Visibility.Visible
                lblLicense.Visibility = Visibility.Visible

                ' Unread error: the fill blinks Red/Goldenrod on each tick. Error present but
                ' read: steady Goldenrod. No error: Green.
                If bSystemErrorAcknowledged Then
                    If m_LastSystemErrorAlertImage Then
                        ShapeSystemError.Fill = Brushes.Red
                    Else
                        ShapeSystemError.Fill = Brushes.Goldenrod
                    End If
                    m_LastSystemErrorAlertImage = Not m_LastSystemErrorAlertImage
                ElseIf bSystemErrorExists Then
                    ShapeSystemError.Fill = Brushes.Goldenrod
                Else
                    ShapeSystemError.Fill = Brushes.Green
                End If

                LicenseStatus = sLicense
                RuntimeStatus = bRuntime

                ' When the runtime is not running the handler ends here, after the status
                ' properties have been updated.
                If bRuntime = False Then
                    m_InTimerUpdateValue = False
                    Exit Sub
                End If
            Else
                ' Offline: polling is switched off, so no further ticks poll until something
                ' enables TimerGetSystemStatus again.
                PromptForSaveChanges = False

                TimerGetSystemStatus.Enabled = False
                ToolBar1.Visibility = Visibility.Hidden
                ToolBar2.Visibility = Visibility.Hidden
                lblLicense.Visibility = Visibility.Hidden
                lblRuntimeStatus.Tag = Visibility.Hidden

                UpdateLabelWelreZoServiceStatus()

            End If
        Catch ex As Exception
            ' Reached for failures outside the inner Try, such as the credential lookup. Polling
            ' stops and the form shows not running, but SetAsOffline is not called here.
            TimerGetSystemStatus.Enabled = False
            ToolBar1.Visibility = Visibility.Hidden
            ToolBar2.Visibility = Visibility.Hidden
            lblLicense.Visibility = Visibility.Hidden
            RuntimeStatus = False
        End Try
        m_InTimerUpdateValue = False
    End Sub

    ''' <summary>
    ''' Rebuilds the banner only when the Tag text is non-empty and differs from m_PrevStatusTag, so
    ''' repeated calls with the same status do nothing. A Tag other than "Select", "Running" or
    ''' "Stopped" only updates m_PrevStatusTag.
    ''' </summary>
    Private Sub UpdateLabelWelreZoServiceStatus()
        Dim sText As String
        If lblRuntimeStatus.Tag <> "" AndAlso m_PrevStatusTag <> lblRuntimeStatus.Tag Then
            m_PrevStatusTag = CType(lblRuntimeStatus.Tag, String)
            Select Case lblRuntimeStatus.Tag
                Case "Select"
                    lblRuntimeStatus.Content = "SELECT Network Node"
                    lblRuntimeStatus.Background = Brushes.Firebrick
                Case "Running"

                    ' The button content is used late-bound: child 0 must accept an image Source
                    ' and child 1 must have text Content. The null check skips both when the
                    ' button has no content.
                    If btnStartRuntime.Content Is Nothing = False Then btnStartRuntime.Content.Children(1).Content = "Stop Runtime"

                    Dim TempObjectImage As BitmapImage
                    If DarkTheme = True Then
                        ' While the runtime is running the button offers Stop, so it shows the
                        ' pause icon from the theme's graphics folder.
                        TempObjectImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.control.pause.png"))
                    Else
                        TempObjectImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.control.pause.png"))
                    End If
                    If btnStartRuntime.Content Is Nothing = False Then btnStartRuntime.Content.Children(0).Source = TempObjectImage

                    lblRuntimeStatus.Background = Brushes.Green

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' For example, node "PLANT1" with remote host "HMI" gives "PLANT1.HMI Is
                        ' Running", and with no host it gives "PLANT1 Is Running".
                        sText = m_SelectedNetworkNode & "." & m_RemoteSCADAHostNameSelected & " Is Running"
                    Else
                        sText = m_SelectedNetworkNode & " Is Running"

                    End If
                    ' Same access-key rule as the group labels. "Node_A Is Running" becomes
                    ' "_Node_A Is Running", so the underscore stays visible.
                    If sText.Contains("_") = True Then sText = "_" & sText
                    lblRuntimeStatus.Content = sText
                Case "Stopped"

                    If btnStartRuntime.Content Is Nothing = False Then btnStartRuntime.Content.Children(1).Content = "Start Runtime"
                    Dim TempObjectImage As BitmapImage
                    If DarkTheme = True Then
                        ' While the runtime is stopped the button offers Start, so it shows the
                        ' play icon.
                        TempObjectImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.control.play.png"))
                    Else
                        TempObjectImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.control.play.png"))
                    End If
                    If btnStartRuntime.Content Is Nothing = False Then btnStartRuntime.Content.Children(0).Source = TempObjectImage

                    lblRuntimeStatus.Background = Brushes.Firebrick

                    If m_RemoteSCADAHostNameSelected <> "" Then
                        sText = m_SelectedNetworkNode & "." & m_RemoteSCADAHostNameSelected & " Is Stopped"
                    Else
                        sText = m_SelectedNetworkNode & " Is Stopped"
                    End If
                    If sText.Contains("_") = True Then sText = "_" & sText

                    lblRuntimeStatus.Content = sText
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, sends the stop command with the user credentials, shows any error
    ''' reply, then reads whether the runtime is still running and stores the result in
    ''' RuntimeStatus. Two credential sets are used: netobj authenticates the transport and oup is
    ''' carried inside the stop command.
    ''' </summary>
    Public Sub StopRuntime()

        If MessageBox.Show("Stop " & ModuleNetworkConnect.OEM_Engine_Service & " Runtime?", OEM_Short_Product_Name & " Runtime", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Dim thesystemnames() As String
            ' Requires an active main proxy; without it the user only gets the "not selected"
            ' warning.
            If m_OPCWCF Is Nothing = False Then
                Try
                    Dim netobj As ClassUserAndPassword
                    netobj = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    ' At versions below 128 no stop request is sent. thesystemnames then stays
                    ' Nothing and the generic error box is shown.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                        Dim oup As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                                Dim userCredentials As New Ver_User_Pass
                                userCredentials.Version = 1
                                ' Below 311 the plain user name and encrypted password are sent.
                                ' At 311 or later with a remote host, UserName is empty and
                                ' EncryptedPassword holds ComputeABAsString of both. At 311 or
                                ' later with no remote host, both fields are left unset.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    userCredentials.UserName = oup.User
                                    userCredentials.EncryptedPassword = oup.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        userCredentials.UserName = ""
                                        userCredentials.EncryptedPassword = ABFunctions.ComputeABAsString(oup.User, oup.PasswordEncrypted)
                                    End If
                                End If

                                Dim mstream As New MemoryStream()
                                ProtoBuf.Serializer.Serialize(mstream, userCredentials)
                                Dim arUserCredentials() As Byte = mstream.ToArray()

                                Dim mstream1 As New MemoryStream()
                                Dim serverData As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    serverData.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    serverData.LDCMode = LDC_Handling_Modes.Remote_Request
                                    serverData.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    serverData.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 377 carries the serialized credentials, and its reply is
                                ' decoded as a string array.
                                serverData.CommandNumber = 377
                                serverData.DataAsBytes = arUserCredentials
                                ProtoBuf.Serializer.Serialize(mstream1, serverData)
                                Dim arSend() As Byte = mstream1.ToArray()

                                Dim arReceived() As Byte = m_OPCWCF.SecureFENREVELProtobuf(arSend, netobj.User, netobj.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                                Dim objReceivedBytes As New MemoryStream(arReceived)
                                thesystemnames = ProtoBuf.Serializer.Deserialize(Of String())(objReceivedBytes)
                            Else

                                Dim result() As Object

                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' Legacy call to SecureSetWelreZoObject with the argument list
                                    ' {1, user, password, "StopRuntime", True}, wrapped for a
                                    ' remote host in the same way as the status request.
                                    result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, oup.User, oup.PasswordEncrypted, "StopRuntime", True}})))
                                Else
                                    result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, oup.User, oup.PasswordEncrypted, "StopRuntime", True}})))
                                End If

                                thesystemnames = CType(result, String())
                            End If
                        Catch ex As Exception
                            ' A failed stop request marks the form offline, and thesystemnames
                            ' stays Nothing.
                            SetAsOffline()
                        End Try
                    End If

                    If thesystemnames Is Nothing Then
                        MessageBox.Show("Error Stopping Runtime", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        ' The expression compares (element 0 = "Success") with False. Any other
                        ' first element shows element 1 as the error text.
                        If thesystemnames(0) = "Success" = False Then
                            MessageBox.Show(thesystemnames(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If

                    ' Stays False when the version is below 128 or the running-state query throws,
                    ' so the form then shows not running.
                    Dim bRunning As Boolean
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                                Dim mstream1 As New MemoryStream()
                                Dim serverData As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    serverData.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    serverData.LDCMode = LDC_Handling_Modes.Remote_Request
                                    serverData.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    serverData.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 375 has no payload; its reply is a single
                                ' protobuf-encoded Boolean.
                                serverData.CommandNumber = 375
                                ProtoBuf.Serializer.Serialize(mstream1, serverData)
                                Dim arSend() As Byte = mstream1.ToArray()

                                Dim arReceived() As Byte = m_OPCWCF.SecureFENREVELProtobuf(arSend, netobj.User, netobj.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                                Dim objReceivedBytes As New MemoryStream(arReceived)
                                bRunning = ProtoBuf.Serializer.Deserialize(Of Boolean)(objReceivedBytes)
                            Else

                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' Legacy "InRuntime" query; the running flag is the first
                                    ' element of the decoded reply.
                                    bRunning = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "InRuntime", New Object() {1}})))(0), Boolean)
                                Else
                                    bRunning = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "InRuntime", New Object() {1}})))(0), Boolean)
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If

                    RuntimeStatus = bRunning

                Catch ex As Exception
                    ' Any exception not caught by the inner handlers ends here, including failures
                    ' of the credential lookups. RuntimeStatus is then left unchanged.
                    MessageBox.Show("Select " & ModuleNetworkConnect.OEM_Engine_Service, "Error Accessing " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                MessageBox.Show("Select " & ModuleNetworkConnect.OEM_Engine_Service, ModuleNetworkConnect.OEM_Engine_Service & " Not Selected", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        End If

    End Sub

#End Region

End Class
