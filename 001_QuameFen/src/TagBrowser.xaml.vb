' Window for picking a network node and browsing its tags. The Loaded handler fills the data-type
' list, hides the alias and direct-OPC controls in group-browse modes, and restores the saved node
' list and the last browsed node. Init shows the last used TCP port once. SelectNetworkNode checks
' both ports, connects to the node, runs a protobuf logon loop when the node still needs a user,
' saves the node choice and then calls ShowTags to fill the tree. m_NetworkNode carries the chosen
' node between these steps.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports MahApps.Metro.Controls
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Linq
Imports System.Windows
Imports Xceed.Wpf.Toolkit


Partial Public Class TagBrowser

    Inherits MahApps.Metro.Controls.MetroWindow

    Private m_BaseGroup As String
    Private m_NetworkNode As String
    Private m_TreeViewLoaded As Boolean
    Friend parentMainWindow As MainWindow
    Private m_Props() As String
    Private m_Loaded As Boolean = False
    Private m_TagTreeViewItems As New Dictionary(Of String, FrameworkElement)
    Private m_ElementSeleted As Boolean
    Private m_OPCServerSelected As Boolean
    Private m_BranchSelected As Boolean
    Private EnableBrowseSelection As Boolean

    Private m_OPCWCF As IOPCWCF

    Private m_Tags() As Object

    Private m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    Private m_LastSelectedWelreZoVersion As Integer

    Private ServiceNodeRetrieved As String

    Private EnableTagSelection As Boolean

    Dim ParameterTypesArray() As String

    Friend LastNodeSelected As TreeViewItem

    Private mLastUsedOPCWCF As IOPCWCF


    Friend m_NetworkNodesList As New ObservableCollection(Of String)

    ''' <summary>
    ''' Set to the node name each time m_NetworkNode is read from the combo box, both in
    ''' SelectNetworkNode and in the Loaded handler.
    ''' </summary>
    Friend LastServiceNodeForDirectOPCTextUpdate As String = ""
    Private m_LoadedOnce As Boolean = False
    Friend WithEvents TimerSetLastTagNode As Windows.Forms.Timer
    Private m_EnableTreeViewSelection As Boolean
    Friend BrowseValuesOnly As Boolean = False
    Friend BrowseGroupsOnly As Boolean = False
    Private m_EnableAddMultipleTags As Boolean = False

    Friend ReferenceGroupSelected As String = ""
    Friend BrowseGroupsOnlyRemoteSCADAHost As String = ""
    Friend BrowseGroupsOnlySerivceNodeSelected As String = ""
    Private m_FirstTimeInClick As Boolean = False

    Public m_NetworkNodeNameSelected As String = ""
    Private m_LastUsedNetworkNodeSelected As String = ""
    ''' <summary>
    ''' Cleared to "" whenever a network node is chosen, so a node selection never keeps an earlier
    ''' remote SCADA host.
    ''' </summary>
    Public m_RemoteSCADAHostNameSelected As String = ""
    Private m_LastUsedRemoteSCADAHostNameSelected As String = ""

    Friend UpdateFinalTagImmediately As Boolean = False

    Private m_IncludeVariableInMultipleTagAdd As Boolean = False


    ''' <summary>
    ''' Shows or collapses the add-multiple button and the group text box together. IncludeVariables
    ''' is only stored here, in m_IncludeVariableInMultipleTagAdd.
    ''' </summary>
    Friend Sub EnableAddMultipleTags(ByVal AddMult As Boolean, ByVal IncludeVariables As Boolean)
        m_EnableAddMultipleTags = AddMult
        If m_EnableAddMultipleTags Then
            btnAddMultiple.Visibility = Windows.Visibility.Visible
            TextBoxGroup.Visibility = Windows.Visibility.Visible
        Else
            btnAddMultiple.Visibility = Windows.Visibility.Collapsed
            TextBoxGroup.Visibility = Windows.Visibility.Collapsed
        End If
        m_IncludeVariableInMultipleTagAdd = IncludeVariables
    End Sub

    Friend Done As Boolean = False
    Friend OKSelected As Boolean = False
    Friend UseGroup As Boolean = False

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Turns on virtualization with container recycling, so WPF creates item containers only
        ' for visible tree rows and reuses them while scrolling.
        TreeViewTags.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
        TreeViewTags.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, System.Windows.Controls.VirtualizationMode.Recycling)

    End Sub

    ''' <summary>
    ''' Declaring these with an upper bound of -1 gives zero-length arrays rather than Nothing, so
    ''' Length reads 0 before any bulk add.
    ''' </summary>
    Friend BulkTagNames(-1) As String
    Friend BulkRawTagNames(-1) As String
    Friend BulkDataTypes(-1) As String

    Friend ForKeysAndTags As Boolean = False
    Friend ForTagAndId As Boolean = False
    Friend ForTagAndTopic As Boolean = False

    Private InitCompleted As Boolean = False
    Private m_TagControlType As String = "System.Windows.Controls.ContentControl"

    ''' <summary>
    ''' InitCompleted makes this run once per window. An exception reading LastUsedTCPPort is
    ''' swallowed and the box keeps its current text, but the colour check still runs.
    ''' </summary>
    Friend Sub Init()
        If InitCompleted = False Then
            InitCompleted = True
            Try
                TextBoxTCPPort.Text = ModuleNetworkConnect.LastUsedTCPPort
            Catch ex As Exception
            End Try
            ' Any port text other than 58727 gets a firebrick background as a warning. For
            ' example, a last used port of 58727 leaves it transparent and 8080 turns it red.
            If TextBoxTCPPort.Text <> "58727" Then
                TextBoxTCPPort.Background = Brushes.Firebrick
            Else
                TextBoxTCPPort.Background = Brushes.Transparent
            End If
        End If
    End Sub

    Private Sub ButtonSelectNode_Click(sender As Object, e As EventArgs) Handles ButtonSelectNode.Click
        SelectNetworkNode()
    End Sub

    Friend Sub SelectNetworkNode()

        ' IsNumeric also accepts text such as "1.5", so this only rejects text that is not a
        ' number at all.
        If Not IsNumeric(TextBoxTCPPort.Text) Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Primary Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Not IsNumeric(TextBoxBackupPort.Text) Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Backup Port Number is invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The node comes from the combo box text, so a typed name that is not in the list is used
        ' as it stands.
        m_NetworkNode = ComboBoxNetworkNodes.Text
        LastServiceNodeForDirectOPCTextUpdate = m_NetworkNode

        m_RemoteSCADAHostNameSelected = ""

        ' On failure the method returns before any login, settings save or tree refresh, so the
        ' saved last node changes only after a connection succeeds.
        If GetWelreZoService(m_NetworkNode) = False Then
            Dim frmError As New FormServiceConnectError
            frmError.ShowDialog()
            Exit Sub
        End If

        If CheckForNetworkUser(m_NetworkNode) = False Then

            Dim fm As New dlgLogin
            fm.Owner = Me
            fm.WindowStartupLocation = WindowStartupLocation.CenterOwner
            fm.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
            Dim tNode As String = m_NetworkNode
            ' In a WPF label a single underscore marks an access key and is hidden. The added
            ' leading underscore takes that role, so a name like "Plant_A" becomes "_Plant_A" and
            ' still shows as "Plant_A".
            If tNode.Contains("_") Then
                tNode = "_" & tNode
            End If
            fm.labelnetwork.Content = tNode
            ' A zero row height hides that row of the login dialog.
            fm.row2.Height = New GridLength(0)
            fm.Title = "Log Into Network Node"

            ' If the dialog is cancelled, the logon is skipped but browsing below still goes
            ' ahead.
            Dim bool As Boolean = fm.ShowDialog.Value
            If bool = True Then
                ' Protobuf logon happens only when the version is at least 302 and UseProtobuf is
                ' set. VB's And evaluates both sides, so m_OPCWCF must be assigned even when the
                ' version is lower.
                If m_LastSelectedWelreZoVersion >= 302 And m_OPCWCF.UseProtobuf = True Then
                    Dim UserName As String = fm.tbUser.Text
                    Dim Password As String = fm.tbPassword.Password
                    Dim Encryptedpassword As String = ""
                    ' An empty password is sent as an empty string and is not encrypted.
                    If Password <> "" Then
                        Dim encrypt As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                        Encryptedpassword = encrypt.EncryptData(Password)
                    End If

                    Dim RetryLogIn As Boolean = True
                    Dim FailedAttempts As Integer = 0
                    ' Attempt count: a failure prompts again while FailedAttempts is 0 to 5, so there
                    ' are at most 7 tries, the first plus 6 re-entries. Cancelling any prompt ends
                    ' the loop with no message.
                    While RetryLogIn

                        Dim Ver_User_PassData As New Ver_User_Pass
                        Ver_User_PassData.Version = 1
                        ' From version 311 the inner payload carries only Version. The credentials
                        ' then travel only as arguments to SecureFENREVELProtobuf.
                        If m_LastSelectedWelreZoVersion < 311 Then
                            Ver_User_PassData.UserName = UserName
                            Ver_User_PassData.EncryptedPassword = Encryptedpassword
                        End If


                        ' The payload is nested. Ver_User_Pass is serialized into DataAsBytes of a
                        ' FENREVELPacket, and the packet is serialized again before sending.
                        Dim VerUserPassStream As New MemoryStream()
                        ProtoBuf.Serializer.Serialize(VerUserPassStream, Ver_User_PassData)
                        Dim protodata2() As Byte = VerUserPassStream.ToArray

                        Dim PacketStream As New MemoryStream()
                        Dim tOP As New FENREVELPacket
                        tOP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        tOP.CommandNumber = Commands.SecurityLogon
                        tOP.DataAsBytes = protodata2
                        ProtoBuf.Serializer.Serialize(PacketStream, tOP)
                        Dim Secureprotodata() As Byte = PacketStream.ToArray

                        Dim ReplyBytes() As Byte
                        ' The serialized packet goes out along with the user name and the
                        ' encrypted password.
                        ReplyBytes = Me.m_OPCWCF.SecureFENREVELProtobuf(Secureprotodata, UserName, Encryptedpassword, False)

                        Dim ms3 As New MemoryStream(ReplyBytes)
                        ' The reply is a protobuf string array. Element 0 is "Success" on a good
                        ' logon. On failure element 1 holds the message shown to the user, so a
                        ' failure reply needs at least two elements.
                        Dim value() As String = ProtoBuf.Serializer.Deserialize(Of String())(ms3)

                        If value(0) <> "Success" Then
                            ' Once the retries are used up, the last server message is shown and
                            ' the loop ends.
                            If FailedAttempts > 5 Then
                                RetryLogIn = False
                                Xceed.Wpf.Toolkit.MessageBox.Show(value(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                            Else

                                Dim flogin As New dlgLogin
                                flogin.Owner = Me
                                flogin.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                flogin.cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                                ' The failure message takes the place of the node name in the
                                ' re-prompt and is coloured yellow so it stands out.
                                flogin.labelnetwork.Content = value(1)
                                flogin.labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                flogin.row2.Height = New GridLength(0)
                                flogin.Title = "Authentication Failure"

                                Dim tbool As Boolean = flogin.ShowDialog.Value
                                If tbool = True Then
                                    UserName = flogin.tbUser.Text
                                    Password = flogin.tbPassword.Password
                                    If Password <> "" Then
                                        Dim encrypt2 As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        Encryptedpassword = encrypt2.EncryptData(Password)
                                    Else
                                        Encryptedpassword = ""
                                    End If
                                Else
                                    RetryLogIn = False
                                End If
                                ' The count also rises when the user cancels, but RetryLogIn is
                                ' already False then, so the loop ends anyway.
                                FailedAttempts += 1
                            End If
                        Else
                            ' LogIn receives the plain password, not the encrypted one.
                            ' parentMainWindow must be set, because its login label is updated
                            ' next.
                            LogIn(UserName, Password, m_NetworkNode)
                            parentMainWindow.lblLogin.Content = "Log Off - " & ModuleNetworkConnect.GetLogOffName()
                            RetryLogIn = False
                        End If

                    End While

                End If

            End If

        End If
        ' Reached whatever the logon outcome. It resets the remote SCADA button to dark grey (ARGB
        ' 255,43,43,43) because the remote host was cleared above.
        ButtonSelectRemoteSCADANode.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))

        Dim bSettingsChanged As Boolean = False
        ' Settings are written only when the node actually changed, so picking the same node again
        ' causes no save.
        If Settings_LastSelectedBrowseTagNode <> m_NetworkNode Then
            bSettingsChanged = True
        End If
        Settings_LastSelectedBrowseTagNode = m_NetworkNode
        If bSettingsChanged = True Then
            SaveSettings()
        End If
        Dim networknode As String = m_NetworkNode
        Dim RemoteSCADA As String = ""

        Dim rootNode As TreeViewItem = Nothing
        ShowTags(networknode, RemoteSCADA, rootNode)
        Me.Title = "Browse Tags - " & m_NetworkNode

    End Sub

    Friend FENREVELEngineNetworkNode As String = ""
    Friend FENREVELEngineRemoteSCADAHost As String = ""
    Private Sub TagBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim fo As ItemCollection = ComboBoxDirectOPCDataType.Items
        fo.Add("Double Float")
        fo.Add("Single Float")
        fo.Add("Signed Byte")
        fo.Add("Unsigned Byte")
        fo.Add("Short Integer")
        fo.Add("Unsigned Short Integer")
        fo.Add("Integer")
        fo.Add("Unsigned Integer")
        fo.Add("Long Integer")
        fo.Add("Unsigned Long Integer")
        fo.Add("Boolean")
        fo.Add("String")
        fo.Add("Array Double")
        fo.Add("Array Integer")
        fo.Add("Array String")
        fo.Add("Array Single")
        fo.Add("Array Byte")
        fo.Add("Array Bool")
        fo.Add("Object Type")

        m_EnableTreeViewSelection = False
        ' In the value-only and group-only modes, the direct OPC check box, the array message and
        ' the alias box are hidden and the label reads Group.
        If BrowseValuesOnly = True Or BrowseGroupsOnly = True Then
            CheckBoxDirectOPC.Visibility = Windows.Visibility.Collapsed
            LabelArrayMessage.Visibility = Windows.Visibility.Collapsed
            LabelTag.Content = "Group"
            TextBoxAlias.Visibility = Windows.Visibility.Collapsed
            Me.Title = "Group Browse"
        End If

        ' On the first load, tree selection is enabled and the update rate defaults to 1.0, since
        ' 1.0 formatted with "0.0" gives "1.0". On later loads, selection stays disabled from
        ' above and TimerSetLastTagNode is started instead.
        If m_LoadedOnce = False Then
            m_EnableTreeViewSelection = True
            Dim refreshrate As Double = 1.0
            TextBoxDirectOPCUpdateRate.Text = refreshrate.ToString("0.0")

        Else
            TimerSetLastTagNode.Enabled = True
        End If

        ' Contains skips names already in the list, so a saved node appears only once even across
        ' repeated loads.
        If Settings_NodeList.Count > 0 Then
            For Each no As Object In Settings_NodeList
                If Not m_NetworkNodesList.Contains(CStr(no)) Then
                    m_NetworkNodesList.Add(CStr(no))
                End If
            Next
        End If
        ComboBoxNetworkNodes.ItemsSource = m_NetworkNodesList
        For Each item As Object In ComboBoxNetworkNodes.Items
            ' With Option Strict Off, the Object item is compared with the string by late binding.
            ' If no item matches, nothing is selected.
            If item = Settings_LastSelectedBrowseTagNode Then
                ComboBoxNetworkNodes.SelectedItem = item
                Exit For
            End If
        Next

        ' m_NetworkNode is filled only when it is empty, so a node chosen earlier is kept when the
        ' window loads again.
        If m_NetworkNode = "" Then
            m_NetworkNode = ComboBoxNetworkNodes.Text
            LastServiceNodeForDirectOPCTextUpdate = m_NetworkNode
            m_RemoteSCADAHostNameSelected = ""
        End If

        m_LoadedOnce = True
        ' Moves keyboard focus to the first focusable element in the window.
        Me.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))
    End Sub

    ''' <summary>
    ''' Adds each host name returned by ReturnHosts to RootNode as a plain string item. RootNode
    ''' must not be Nothing when hosts are found.
    ''' </summary>
    Private Sub RefreshNetworkNodeServices(ByRef RootNode As TreeViewItem)
        Dim hosts() As String = Nothing
        Dim networkNodeItem As TreeViewItem
        Dim host As String
        Try
            ' ReturnHosts is called up to three times: once, again if the first call throws, and
            ' once more if the result is Nothing or empty. A final failure leaves hosts as Nothing
            ' and adds nothing.
            hosts = ReturnHosts()
        Catch ex As Exception
            Try
                hosts = ReturnHosts()
            Catch ex2 As Exception
            End Try
        End Try
        ' For example, a first call that returns a zero-length array triggers the third call, and
        ' its result is used whatever it holds.
        If hosts Is Nothing OrElse hosts.GetLength(0) < 1 Then
            Try
                hosts = ReturnHosts()
            Catch ex As Exception
            End Try
        End If
        If hosts IsNot Nothing Then
            networkNodeItem = New TreeViewItem
            For Each host In hosts
                RootNode.Items.Add(host)
                networkNodeItem.Tag = "NetworkNode"
                networkNodeItem.Items.Add(host)
                networkNodeItem.Tag = "Empty"
            Next
        End If
    End Sub

End Class
