' Handles the network-node part of a WPF property form. It checks port text boxes when they lose
' focus, picks the network node to connect to, and opens the one-click data logging dialog. Each
' port box writes a numeric entry into its form field and turns firebrick for any value other than
' the fixed number it is compared with. Only the primary TCP port is also written to settings.
' AutoSelectNode runs once, may show a login dialog, and then passes the node and credentials to
' SelectNetworkNode. SelectNetworkNode settles pending edits, clears the views, records the node,
' connects through GetWelreZoService and loads the node's default properties.
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports FENREVEL_DriverLibrary
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.Panels
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Windows.Threading
Imports ScaleToolkit
Imports System.Reflection

Partial Public Class PropertyForm
    Inherits Control

#Region "Form Level Objects"


#End Region

    Private Sub BtnOneClickDataLog_Click()
        ' The dialog gets the current service connection, node, remote host and last base/remote
        ' choice. When it returns True, the database names are fetched again through
        ' SecureGetDBNames.
        Dim w As New WindowOneClickDataLogging With {.Props = GetDefaultProperties("One Click Data Logging"), .m_OPCWCF = m_OPCWCF,
                                                .m_NetworkNode = m_SelectedNetworkNode, .m_RemoteSCADAHost = m_RemoteSCADAHostNameSelected,
                                                 .m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA}
        If w.ShowDialog Then
            Call SecureGetDBNames()
        End If
    End Sub

    Private Sub WCFPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbBackupPort.LostFocus
        UpdateWCFPortNumber()
    End Sub
    Private Sub UpdateWCFPortNumber()
        ' Nothing happens unless the text differs from the stored value, so leaving an unchanged
        ' box shows no prompt.
        If tbBackupPort.Text <> m_BackupPortNumber.ToString Then
            If IsNumeric(tbBackupPort.Text) Then
                ' Choosing Yes stores the new value. Choosing No puts back the old text and clears
                ' the highlight. Unlike the primary TCP port, this value is not written to
                ' settings here.
                If MessageBox.Show("You are about to change the Default Backup Port Number." & vbNewLine &
                                "Changing this value can cause you to lose communications with the " & OEM_Engine_Service,
                                            "Are you sure?", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                    ' Update and save the current TCP or WCF Port Number 
                    m_BackupPortNumber = tbBackupPort.Text
                    ' For example, 58737 leaves the box transparent, while 58738 turns it
                    ' firebrick.
                    If m_BackupPortNumber <> 58737 Then
                        tbBackupPort.Background = Brushes.Firebrick
                    Else
                        tbBackupPort.Background = Brushes.Transparent
                    End If
                Else
                    tbBackupPort.Text = m_BackupPortNumber.ToString
                    tbBackupPort.Background = Brushes.Transparent
                End If
            Else
                ' Non-numeric text only shows this message. The field keeps its old value and the
                ' box keeps the rejected text.
                MessageBox.Show("Enter a numeric Value", "Backup Port Number", MessageBoxButton.OK,
                                                        MessageBoxImage.Information)
            End If
        End If
    End Sub
    Private Sub TCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbTCPPort.LostFocus
        UpdateTCPPortNumber()
    End Sub
    Private Sub UpdateTCPPortNumber()
        ' If assigning the text to the field or saving settings throws, the error is shown and the
        ' box goes back to the stored value.
        Try
            If tbTCPPort.Text <> m_TCPPortNumber.ToString Then
                If IsNumeric(tbTCPPort.Text) Then
                    m_TCPPortNumber = tbTCPPort.Text
                    If m_TCPPortNumber <> 58727 Then
                        tbTCPPort.Background = Brushes.Firebrick
                    Else
                        tbTCPPort.Background = Brushes.Transparent
                    End If
                Else
                    MessageBox.Show("Enter a numeric Value", "Primary Port Number", MessageBoxButton.OK,
                                                            MessageBoxImage.Information)
                End If

                ' This block also runs after a non-numeric entry. In that case m_TCPPortNumber is
                ' unchanged, so settings are saved only if they already differed from it.
                Dim DoSave As Boolean = False
                If Settings_LastSelectedTCPPort <> m_TCPPortNumber Then
                    DoSave = True
                End If
                Settings_LastSelectedTCPPort = m_TCPPortNumber
                ' LastUsedTCPPort holds a string copy of the saved port. It is updated even when
                ' no save follows.
                LastUsedTCPPort = Settings_LastSelectedTCPPort.ToString
                If DoSave Then
                    SaveSettings()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Primary Port Number", MessageBoxButton.OK, MessageBoxImage.Error)
            tbTCPPort.Text = m_TCPPortNumber.ToString
        End Try
    End Sub

    Private Sub tbTCPPortLicenseHost_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbTCPPortLicenseHost.LostFocus
        UpdateTCPPortNumberLicenseHost()
    End Sub
    ''' <summary>
    ''' Same pattern as the primary port, but with no confirmation and no settings save. Any value
    ''' other than 58729 is highlighted.
    ''' </summary>
    Private Sub UpdateTCPPortNumberLicenseHost()
        If tbTCPPortLicenseHost.Text <> m_TCPPortNumberLicenseHost.ToString Then
            If IsNumeric(tbTCPPortLicenseHost.Text) Then
                m_TCPPortNumberLicenseHost = tbTCPPortLicenseHost.Text
                If m_TCPPortNumberLicenseHost <> 58729 Then
                    tbTCPPortLicenseHost.Background = Brushes.Firebrick
                Else
                    tbTCPPortLicenseHost.Background = Brushes.Transparent
                End If
            Else
                MessageBox.Show("Enter a numeric Value", "TCP Port Number", MessageBoxButton.OK,
                                                        MessageBoxImage.Information)
            End If
        End If
    End Sub

    Friend Sub AutoSelectNode()     ' VB6
        ' once only
        If m_AutoLoadCalled Then
            Exit Sub
        End If
        m_AutoLoadCalled = True

        Dim LoggedOnToService As Boolean = False
        Dim UsernameForService As String = ""
        Dim PasswordForLogOnToService As String = ""

        Dim NodeToAutoSelect As String = Settings_LastSelectedNodeForAutoSelect
        ' With no remembered node, the form falls back to the local machine.
        If NodeToAutoSelect = "" Then
            NodeToAutoSelect = "localhost"
        End If

        ' The login dialog is skipped when m_DoNotShowLogIn is set or CheckForNetworkUser returns
        ' True for the node.
        If Not m_DoNotShowLogIn AndAlso CheckForNetworkUser(NodeToAutoSelect) = False Then
            Dim LogIn As New dlgLogin With {
                .Owner = parentMainWindow,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }

            ' Add currently selected service prior to logging on as a node to select
            Dim ServiceNodes As New ObservableCollection(Of String)
            ' Saved nodes are copied without duplicates. An empty list still offers "localhost" so
            ' the dialog always has a choice.
            For Each n In Settings_NodeList
                If Not ServiceNodes.Contains(n) Then
                    ServiceNodes.Add(n)
                End If
            Next
            If ServiceNodes.Count < 1 Then
                ServiceNodes.Add("localhost")
            End If

            LogIn.cbNetworkNode.ItemsSource = ServiceNodes  ' Add combobox Items For Networknode
            LogIn.cbNetworkNode.Text = NodeToAutoSelect
            If LogIn.ShowDialog Then
                ' A blank user name means no credentials are passed on, so LoggedOnToService stays
                ' False even though the dialog was accepted.
                If Not LogIn.tbUser.Text = "" Then
                    UsernameForService = LogIn.tbUser.Text
                    PasswordForLogOnToService = LogIn.tbPassword.Password
                    LoggedOnToService = True
                End If
                NodeToAutoSelect = LogIn.cbNetworkNode.Text     ' Update the service name after logging on as the selected node could be changed when logging on
            Else
                ' Cancelling the login stops here, so no node is selected and no service lookup is
                ' made.
                Exit Sub    ' clicked CANCEL on login dialog
            End If
        End If

        ' The node goes into the combobox because SelectNetworkNode reads the node to use from
        ' cbNetworkNode.Text.
        cbNetworkNode.Text = NodeToAutoSelect
        SelectNetworkNode(False, LoggedOnToService, UsernameForService, PasswordForLogOnToService)
    End Sub
    Private Sub btnEditNetworkNode_Click(sender As Object, e As RoutedEventArgs) Handles btnEditNetworkNode.Click
        ' After the browser dialog is accepted, the drop-down list is rebuilt from
        ' Settings_NodeList without duplicates. The previously typed node is then selected again.
        Dim n As New NetworkNodesBrowser(True)
        If n.ShowDialog Then
            Dim CurrentNetworkNode As String = cbNetworkNode.Text
            m_NetworkNodesList.Clear()  ' clear the list from the last node selected
            ' bring up the saved services for the drop down cbNetworkNodes
            For Each Service In Settings_NodeList
                If Not m_NetworkNodesList.Contains(Service) Then
                    m_NetworkNodesList.Add(Service)
                End If
            Next
            cbNetworkNode.ItemsSource = m_NetworkNodesList
            cbNetworkNode.SelectedItem = CurrentNetworkNode
        End If
    End Sub
    Private Sub UpdateNetworkNode_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        UpdateNetworkNode()
    End Sub
    Private Sub UpdateNetworkNode()
        ' save the new service IP address
        If cbNetworkNode.Text <> m_SelectedNetworkNode AndAlso Not Settings_NodeList.Contains(cbNetworkNode.Text) Then
            If Not m_NetworkNodesList.Contains(cbNetworkNode.Text) Then
                m_NetworkNodesList.Add(cbNetworkNode.Text)
            End If
            m_SelectedNetworkNode = cbNetworkNode.Text
            m_LastSelectedService = m_SelectedNetworkNode
            cbNetworkNode.ItemsSource = m_NetworkNodesList

            Settings_NodeList.Add(m_SelectedNetworkNode)
            SaveSettings()
        End If
    End Sub
    Private Sub btnSelectNetworkNode_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectNetworkNode.Click
        SelectNetworkNode(False, False, "", "")
    End Sub
    ''' <summary>
    ''' FromSystemErrorLaunch keeps the current node and remote host and only re-selects them. The
    ''' other three arguments are passed to GetWelreZoService so it can verify a login.
    ''' </summary>
    Private Sub SelectNetworkNode(FromSystemErrorLaunch As Boolean, VerifyLogInUser As Boolean, UserToVerify As String, PasswordToVerify As String)
        ' Pending edits may be applied on request. The flags are cleared whatever the answer, so
        ' declined edits are dropped.
        If m_ApplyChanges Then
            Dim dlg As New dlgApplyChanges
            Dim Result = dlg.ShowDialog
            If Result = True Then
                ApplyChanges()
            End If
            btnApplyChanges.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
        End If
        m_TagSelected = False
        If cbNetworkNode.Text = "" Then
            cbNetworkNode.Text = "localhost"
        End If
        ' The save-to-file prompt appears only when switching to a different node, and the prompt
        ' flag is reset after that switch.
        If Not cbNetworkNode.Text = m_SelectedNetworkNode Then
            If PromptForSaveChanges Then
                If MessageBox.Show("Save Changes to File", "Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                    SaveConfiguration()
                End If
            End If
            PromptForSaveChanges = False
        End If
        ' The tree, list and group collections are emptied before connecting, so nothing from the
        ' previous node remains.
        TV.Items.Clear()
        LV.Items.Clear()
        m_ListOfGroups.Clear()
        If FromSystemErrorLaunch Then
            ' Select the item in the cbNetworkNodes
            For i = 0 To cbNetworkNode.Items.Count - 1
                If cbNetworkNode.Items(i).ToString = m_SelectedNetworkNode Then
                    cbNetworkNode.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
        ' Runs while m_SelectedNetworkNode still holds the old node, so its "differs from
        ' selected" check compares against the previous selection.
        UpdateNetworkNode()
        ' The status timer is stopped before the service lookup.
        TimerGetSystemStatus.Enabled = False
        If Not FromSystemErrorLaunch Then
            m_SelectedNetworkNode = cbNetworkNode.Text
            m_LastSelectedService = m_SelectedNetworkNode
            ' A normal selection starts with no remote SCADA host chosen.
            m_RemoteSCADAHostNameSelected = ""
        End If

        ' Reset the color so you know there are choices for LiveData Cloud
        btnSelectLiveDataCloud.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))

        If FromSystemErrorLaunch Then
            ' The previous remote host is cleared during the lookup and restored only if the
            ' lookup succeeds. The host is then re-selected in cbLiveDataCloud and
            ' SelectRemoteSCADAHost is called. On failure the host stays empty.
            Dim PreviousRemoteSCADAHostSelected As String = m_RemoteSCADAHostNameSelected
            m_RemoteSCADAHostNameSelected = ""
            If GetWelreZoService(m_SelectedNetworkNode, True, VerifyLogInUser, UserToVerify, PasswordToVerify) Then
                m_RemoteSCADAHostNameSelected = PreviousRemoteSCADAHostSelected
                If Not m_RemoteSCADAHostNameSelected = "" Then
                    ' Select the item in the cbLiveDataCloud
                    For i = 0 To cbLiveDataCloud.Items.Count - 1
                        If cbLiveDataCloud.Items(i).ToString = m_RemoteSCADAHostNameSelected Then
                            cbLiveDataCloud.SelectedIndex = i
                            Exit For
                        End If
                    Next
                    SelectRemoteSCADAHost()
                End If
            End If
        Else
            ' Not flagged as from a system error launch. This is the most common use of the 
            ' SelectNetworkNode() Sub
            If Not GetWelreZoService(m_SelectedNetworkNode, True, VerifyLogInUser, UserToVerify, PasswordToVerify) Then
                ' A failed lookup returns here, so the remembered node, the default properties and
                ' the browse-node setting are not updated.
                Exit Sub
            End If

            ' if we make it here, there was no error clicking Network Node Browse button and a Service was found on this NetworkNode
            ' Added 4/27/22
            Dim IniSettingsChanged As Boolean = False
            ' Settings are written only when the auto-select node actually changes.
            If Not Settings_LastSelectedNodeForAutoSelect = m_SelectedNetworkNode Then
                IniSettingsChanged = True
            End If
            Settings_LastSelectedNodeForAutoSelect = m_SelectedNetworkNode
            If IniSettingsChanged Then
                SaveSettings()
            End If
        End If

        GetDefaultPropertiesForNode()

        If FromSystemErrorLaunch = False Then
            ' Only the in-memory setting is updated here; no SaveSettings call follows.
            Settings_LastSelectedBrowseTagNode = m_SelectedNetworkNode      ' Save the last selected Node
        End If
    End Sub

    Private Sub btnSelectLiveDataCloud_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectLiveDataCloud.Click
        SelectRemoteSCADAHost()
    End Sub

End Class
