' Handles the property form's tag and driver actions: deleting the tags listed in a CSV file,
' deleting the whole tag configuration, opening the watch window on a tag or group, and adding or
' removing driver interfaces. The engine requests follow one path. Network credentials come from
' GetNetworkUserAndPassword, and remote host credentials go into a protobuf payload in a form
' chosen by the engine version. That payload is wrapped in a FENREVELPacket addressed either to
' the local engine or to m_RemoteSCADAHostNameSelected, and sent through m_OPCWCF. The reply is a
' string array: "Success" or another marker in element 0, and a message in element 1. Engines
' without protobuf support get an object-array request through SecureWelreZo, and any exception
' during the exchange calls SetAsOffline.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports FENREVEL_DriverLibrary
Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits Control

#Region "Variables"

    'Property to know whether changes have been made

#End Region

#Region "Delete"
    ''' <summary>
    ''' Reads tag names from a chosen CSV file with ReadTagsFromFile and sends them all in one
    ''' protobuf request with command 47. It needs an engine at version 301 or above with protobuf
    ''' support. On "Success" it shows the engine's message and reloads the local node or the remote
    ''' host, so the tag view reflects what the engine removed.
    ''' </summary>
    Private Sub DeletewithCSV()
        ' Import a tag for editing/creating
        If m_OPCWCF Is Nothing Then
            ' With no engine connection there is nothing to send to, so it returns before any
            ' confirmation or file dialog.
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", OEM_Engine_Service & " Not Selected", MessageBoxButton.OK, MessageBoxImage.Hand)
            Exit Sub
        End If

        If Xceed.Wpf.Toolkit.MessageBox.Show("Delete tags with CSV import?" & vbCrLf & vbCrLf & "*** Warning – this will delete all of the tags listed in the CSV file. ***", "Delete Tags listed in CSV File", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

            Dim openFileDialog As OpenFileDialog = New OpenFileDialog()
            openFileDialog.Filter = "Text documents (.csv)|*.csv"
            ' ShowDialog returns a nullable Boolean, so a cancelled dialog, whether False or
            ' Nothing, skips the whole delete.
            If openFileDialog.ShowDialog() Then
                If openFileDialog.FileName = "" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to delete tags", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    Dim filename As String = openFileDialog.FileName
                    ' Each element of this array becomes one entry of StringValues in the payload,
                    ' sent unchanged to the engine.
                    Dim strTags As String() = ReadTagsFromFile(filename)
                    Dim strResult As String()
                    Dim FENREVELUserNamePw As ClassUserAndPassword
                    ' A file with no tag rows sends nothing, and no message is shown here.
                    If strTags.Length > 0 Then
                        ' The pending-change flags are cleared before the request, so the reload
                        ' after success starts with no unsaved edit recorded.
                        m_NameChanged = False
                        m_ApplyChanges = False
                        ' These node credentials go to the transport call itself, apart from the
                        ' remote host credentials carried inside the payload.
                        FENREVELUserNamePw = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                        ' Engines below 301 send nothing and get the update message in the final
                        ' Else instead.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 301 Then
                            Dim RSCADAUserNamePW As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                            Try
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                                    Dim ms As New MemoryStream
                                    Dim UserOPCSystemPw As New Ver_User_Pass_Strings
                                    UserOPCSystemPw.Version = 1
                                    ' The credential form depends on the version and on the host.
                                    ' Below 311, the raw user and encrypted password are sent. At
                                    ' 311 or above with a host selected, the user is empty and the
                                    ' password field holds ComputeABAsString of both. At 311 or
                                    ' above with no host, neither field is set. For example,
                                    ' version 305 sends the raw pair, while version 320 with host
                                    ' "H1" sends the computed value.
                                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                        UserOPCSystemPw.UserName = RSCADAUserNamePW.User
                                        UserOPCSystemPw.EncryptedPassword = RSCADAUserNamePW.PasswordEncrypted
                                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                        UserOPCSystemPw.UserName = ""
                                        UserOPCSystemPw.EncryptedPassword = ComputeABAsString(RSCADAUserNamePW.User, RSCADAUserNamePW.PasswordEncrypted)
                                    End If

                                    UserOPCSystemPw.StringValues = strTags
                                    ' The payload is serialized on its own first, and its bytes
                                    ' are then embedded in the packet's DataAsBytes, so the engine
                                    ' decodes two protobuf layers.
                                    Serializer.Serialize(Of Ver_User_Pass_Strings)(ms, UserOPCSystemPw)

                                    Dim UserOPCSystemPwByte As Byte() = ms.ToArray
                                    Dim msp As New MemoryStream
                                    Dim pac As New FENREVELPacket
                                    ' Packet version 2 with LDCMode 1 and LDCHost routes the
                                    ' command through the selected remote host, and version 1 goes
                                    ' to the local engine. The last argument of
                                    ' SecureFENREVELProtobuf is true exactly when a host is
                                    ' selected, so it must stay in step with the packet version.
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        pac.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                        pac.LDCMode = LDC_Handling_Modes.Remote_Request
                                        pac.LDCHost = m_RemoteSCADAHostNameSelected
                                    Else
                                        pac.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                    End If
                                    pac.CommandNumber = 47
                                    pac.DataAsBytes = UserOPCSystemPwByte
                                    Serializer.Serialize(Of FENREVELPacket)(msp, pac)
                                    Dim CommandByte As Byte() = msp.ToArray
                                    Dim binResponse As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandByte, FENREVELUserNamePw.User, FENREVELUserNamePw.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                    ' The reply bytes decode to a String array whose element 0 is
                                    ' compared with "Success" below and whose element 1 holds the
                                    ' message shown.
                                    strResult = Serializer.Deserialize(Of String())(New IO.MemoryStream(binResponse))

                                Else
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Update FENREVEL Engine to support Tag delete with CSV file.", "Unable to delete tags", MessageBoxButton.OK, MessageBoxImage.Error)
                                End If

                            Catch ex As Exception
                                ' After an exception, or when protobuf isn't supported, strResult
                                ' stays Nothing, so the generic error message below is shown.
                                SetAsOffline()
                            End Try

                            If strResult Is Nothing Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Error Deleting All Tags", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            ElseIf strResult(0) = "Success" Then
                                Xceed.Wpf.Toolkit.MessageBox.Show(strResult(1), "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                                ' An empty host name means the command went to the local engine,
                                ' so that node is reselected; otherwise the remote host is
                                ' reloaded.
                                If m_RemoteSCADAHostNameSelected = "" Then
                                    SelectNetworkNode(False, False, "", "")
                                Else
                                    SelectRemoteSCADAHost()
                                End If
                            Else
                                Xceed.Wpf.Toolkit.MessageBox.Show(strResult(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        Else
                            Xceed.Wpf.Toolkit.MessageBox.Show("Update FENREVEL Engine to support Tag delete with CSV file.", "Unable to delete tags", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every tag and group after two separate confirmations. It picks one of three
    ''' transports by engine version, protobuf support and host selection. On "Success" it rebuilds
    ''' the tree with only the root group node. The update timer is switched off once both
    ''' confirmations are given, whatever the result.
    ''' </summary>
    Private Sub DeleteAll()
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim strResult As String()
            Dim FENREVELUserNamePw As ClassUserAndPassword

            'Ask to delete all tags in the configuration 
            If Xceed.Wpf.Toolkit.MessageBox.Show("Delete all tags and all groups?" & vbCrLf & vbCrLf & "*** Warning – this will delete all of the tags. ***", "Delete Entire Tag Configuration", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                'Confirm once more
                If Xceed.Wpf.Toolkit.MessageBox.Show("Are you sure you want to delete all tags?" & vbCrLf & vbCrLf & "This will remove all tags from the configuration.", "Confirm to Delete All Tags", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                    m_NameChanged = False
                    m_ApplyChanges = False
                    FENREVELUserNamePw = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    ' Below 128 no request is made, strResult stays Nothing, and the error message
                    ' is shown.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim RSCADAUserNamePW As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Dim ms As MemoryStream

                        Try
                            ' The protobuf form sends Ver_User_Pass, which holds only credentials
                            ' and no tag list, as command 71. Credentials are chosen by the same
                            ' version and host rules as in the CSV delete.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                                ms = New MemoryStream
                                Dim UserOPCSystemPw As New Ver_User_Pass
                                UserOPCSystemPw.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    UserOPCSystemPw.UserName = RSCADAUserNamePW.User
                                    UserOPCSystemPw.EncryptedPassword = RSCADAUserNamePW.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    UserOPCSystemPw.UserName = ""
                                    UserOPCSystemPw.EncryptedPassword = ComputeABAsString(RSCADAUserNamePW.User, RSCADAUserNamePW.PasswordEncrypted)
                                End If
                                Serializer.Serialize(Of Ver_User_Pass)(ms, UserOPCSystemPw)

                                Dim ByteData As Byte() = ms.ToArray
                                Dim msp As New MemoryStream
                                Dim pac As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    pac.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    pac.LDCMode = LDC_Handling_Modes.Remote_Request
                                    pac.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    pac.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                pac.CommandNumber = 71
                                pac.DataAsBytes = ByteData

                                Serializer.Serialize(Of FENREVELPacket)(msp, pac)
                                Dim CommandByte As Byte() = msp.ToArray
                                Dim binResponse As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandByte, FENREVELUserNamePw.User, FENREVELUserNamePw.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                strResult = Serializer.Deserialize(Of String())(New IO.MemoryStream(binResponse))
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                Dim pa(5) As Object '0 = Command to run , 1 = computer name, 2 = function name, 3 space for returned value, 4 = string array containing everything else 0 = version number 1 = username 2 = encrypted password 
                                pa(0) = 2
                                pa(1) = 1
                                pa(2) = m_RemoteSCADAHostNameSelected
                                pa(3) = ""
                                pa(4) = "SecureDeleteAllTags"
                                Dim tarray(2) As Object
                                tarray(0) = 1
                                tarray(1) = RSCADAUserNamePW.User
                                tarray(2) = RSCADAUserNamePW.PasswordEncrypted
                                pa(5) = tarray
                                Dim bTagStatuses As Byte()
                                bTagStatuses = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(pa))
                                ' DirectCast throws if the decoded reply is not a String array,
                                ' and that exception is caught below and takes the form offline.
                                strResult = DirectCast(ClassByteConvert.FromByte(bTagStatuses), String())
                            Else
                                ' The older local form has no host slots, only the command code,
                                ' the function name and the credential array.
                                Dim pa(2) As Object '0 = Command to run , 1 = function name, 2 = string array containing everything else 0 = version number 1 = username 2 = encrypted password 
                                pa(0) = 1
                                pa(1) = "SecureDeleteAllTags"
                                Dim tarray(2) As Object
                                tarray(0) = 1
                                tarray(1) = RSCADAUserNamePW.User
                                tarray(2) = RSCADAUserNamePW.PasswordEncrypted
                                pa(2) = tarray
                                Dim bTagStatuses As Byte()
                                bTagStatuses = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(pa))
                                strResult = DirectCast(ClassByteConvert.FromByte(bTagStatuses), String())
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If

                    If strResult Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error Deleting All Tags", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    ElseIf strResult(0) = "Success" Then
                        ' The old tree and its lookup dictionary are discarded. A single root item
                        ' is then built with a theme-dependent label style and
                        ' RootGroupContextMenu, and registered in m_TagTreeViewItems under
                        ' m_RootNameGroup, so later lookups by group name still find the root.
                        TV.Items.Clear()
                        m_TagTreeViewItems = New Dictionary(Of String, FrameworkElement)
                        Dim TopL As Label = New Label
                        If DarkTheme Then
                            TopL.Style = Me.FindResource("LabelStyleDarkRoot")
                        Else
                            TopL.Style = Me.FindResource("LabelStyleLightRoot")
                        End If
                        TopL.Content = "Tags"
                        TopL.Tag = "Tags"
                        TopL.ContextMenu = RootGroupContextMenu
                        Dim TopTVI As TreeViewItem = New TreeViewItem()
                        TopTVI.Margin = New Thickness(0, 0, 0, 0)
                        TopTVI.Header = TopL
                        TopL.ToolTip = m_RootNameGroup
                        TopTVI.Header = TopL
                        TopTVI.Tag = m_RootNameGroup
                        TV.Items.Add(TopTVI)
                        m_TagTreeViewItems.Clear()
                        m_TagTreeViewItems.Add(m_RootNameGroup, TopTVI)
                        ' Selecting the new root and calling GroupSelected makes it the current
                        ' group straight away, so the form does not keep showing a deleted item.
                        TopTVI.IsSelected = True
                        GroupSelected()
                        TopTVI.Focus()
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(strResult(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    ' The timer is disabled after success or failure alike, once both
                    ' confirmations were answered Yes.
                    m_UpdateValueTimer.Enabled = False
                End If
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Opens the watch window on either the remembered tag or the tree's current selection. It
    ''' reuses a loaded watch window and passes the node, host and ports from this form.
    ''' </summary>
    Private Sub AddToWatch()
        ' A remembered tag name or a tree selection is required; with neither, only the message is
        ' shown.
        If m_TreeViewLastSelectedTag = "" AndAlso TV.SelectedItem Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please select an item first", "Error", MessageBoxButton.OK, MessageBoxImage.Information)
        Else


            Dim IsNotGroup As Boolean = False
            ' A remembered tag name takes precedence and always counts as a tag. Otherwise the
            ' selected item counts as a tag only when its runtime type's full name equals
            ' m_TagControlType, and anything else is treated as a group.
            If m_TreeViewLastSelectedTag <> "" Then
                IsNotGroup = True
            Else
                IsNotGroup = TV.SelectedItem.GetType.FullName = m_TagControlType
            End If

            Dim FENREVELTagName As String
            If IsNotGroup Then
                If m_TreeViewLastSelectedTag <> "" Then
                    FENREVELTagName = m_TreeViewLastSelectedTag
                Else
                    FENREVELTagName = CType(TV.SelectedItem, ContentControl).Tag
                End If
            Else
                FENREVELTagName = TV.SelectedItem.Tag
                ' Group tags have the root group name stripped. With root "Tags", "Tags.Area1"
                ' becomes "Area1" and the root itself becomes an empty string. Only the leading
                ' root prefix is removed.
                If FENREVELTagName.StartsWith(m_RootNameGroup & ".", StringComparison.Ordinal) Then
                    FENREVELTagName = FENREVELTagName.Substring(m_RootNameGroup.Length + 1)
                ElseIf FENREVELTagName = m_RootNameGroup Then
                    FENREVELTagName = ""
                End If
            End If
            ' A window that was closed is no longer loaded and can't be shown again, so a new one
            ' replaces it. A loaded one is reused.
            If WatchWindow Is Nothing Then
                WatchWindow = New WindowWatch
            ElseIf WatchWindow.IsLoaded = False Then
                WatchWindow = New WindowWatch
            End If
            ' The connection and version fields are set on every call, so a reused window follows
            ' the node currently selected in this form.
            WatchWindow.m_OPCWCF = m_OPCWCFForWatchWindow
            WatchWindow.m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersion
            WatchWindow.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA

            WatchWindow.Show()

            ' The defaults remain when a port box doesn't parse. Convert.ToInt32 throws on empty,
            ' non-numeric or overflowing text, and the empty Catch keeps the preset value. For
            ' example, "abc" in tbTCPPort leaves PortPrimary at 58727.
            Dim PortBackup As Integer = 58737, PortPrimary As Integer = 58727
            Try
                PortBackup = Convert.ToInt32(tbBackupPort.Text)
            Catch
            End Try
            Try
                PortPrimary = Convert.ToInt32(tbTCPPort.Text)
            Catch
            End Try
            ' The second argument is True for a group, the inverse of IsNotGroup.
            WatchWindow.AddToWatch(FENREVELTagName, Not IsNotGroup, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, PortPrimary, PortBackup)

        End If
    End Sub

    ''' <summary>
    ''' Creates a driver from the Name control and returns True only when every step passes.
    ''' SetProperties runs with the name, the defaults are reloaded and the property grid rebuilt,
    ''' and the driver list is refreshed. The new driver is then selected in the tree or the list.
    ''' </summary>
    Private Function AddDriver() As Boolean

        m_controls("Name").GetProp()
        Dim DriverName As String = m_controls("Name").GetTextBoxText()

        ' An empty name returns False before any flag is cleared or anything is sent.
        If DriverName = "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please Enter a Driver Name", "Add Driver", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        m_NameChanged = False
        m_ApplyChanges = False

        ' When SetProperties fails, False is returned and the defaults and grid below are not
        ' reloaded.
        If Not SetProperties(m_controls("Name").Prop.PropValue, True) Then
            Return False
        End If

        ' The property set is reset to the defaults for an empty name and the grid is rebuilt from
        ' it. A Nothing result ends with False after the grid has been cleared.
        m_Props.Clear() 'Load all defaults and masks
        m_Props = GetDefaultProperties("")

        GridProps.Children.Clear()
        SetUpUIProps()
        If m_Props Is Nothing Then
            Return False
        End If


        'Add the click event handler if the driver is new
        btnAddTag.IsEnabled = True

        ' The flag makes sure the two Click handlers are attached only once. Each AddHandler adds
        ' another subscription, so repeating it would run the handler more than once per click.
        If m_TagHandlersAdded = False Then

            AddHandler btnAddTag.Click, AddressOf AddDriver

            AddHandler btnAddGroup.Click, AddressOf DeleteDriver
            m_TagHandlersAdded = True
        End If

        ' The driver list is refreshed from the engine before the search below, so the new driver
        ' can be found.
        SecureGetDriverInterfaceNamesAndTypes()


        ' In groups mode each top-level node is searched with SearchNode, and the first match is
        ' brought into view and selected. In list mode the row whose Tag equals the name is
        ' selected, and LVItemSelected runs for it.
        If m_IsGroupsMode = True Then
            For Each TVI As TreeViewItem In TV.Items
                If TVI IsNot Nothing Then
                    Dim tvList As New List(Of TreeViewItem)
                    SearchNode(TVI, DriverName, tvList)
                    If tvList.Count > 0 Then
                        BringRootIntoView(tvList(0))
                        tvList(0).IsSelected = True
                        Exit For
                    End If
                End If
            Next

        Else
            For Each LVI As ListViewItem In LV.Items
                If LVI.Tag = DriverName Then
                    LV.SelectedItem = LVI
                    Exit For
                End If
            Next

            LV.Focus()
            LVItemSelected()
        End If

        btnAddGroup.IsEnabled = True

        ' The change flags are cleared again after the selection, and Apply Changes is disabled,
        ' so the new driver doesn't start with a pending edit.
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False


        Return True
    End Function

    ''' <summary>
    ''' Removes the selected driver interface from the engine and then from the tree or list. It
    ''' checks the selection, asks before discarding pending edits and before deleting, and only
    ''' then sends the request. The UI entry is removed only after the engine reports "Success", or
    ''' directly on engines below 195.
    ''' </summary>
    Private Sub DeleteDriver()

        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' In groups mode a tree item must be selected, and an item tagged "@#+Folder" is rejected
        ' as not a driver interface. In list mode at least one row must be selected.
        If m_IsGroupsMode = True Then
            If TV.SelectedItem Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Driver Interface to Delete", "No Driver Interface Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                If CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Driver Interface to Delete", "No Driver Interface Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        Else
            If LV.SelectedItems.Count < 1 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Driver Interface to Delete", "No Driver Interface Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If


        Dim strResult As String()
        ' OrElse skips the discard prompt when Apply Changes is disabled. With edits pending, the
        ' user must agree to abort them before the delete prompt appears.
        If Not btnApplyChanges.IsEnabled OrElse Xceed.Wpf.Toolkit.MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then

            m_NameChanged = False
            m_ApplyChanges = False
            btnApplyChanges.IsEnabled = False

            'Ask to delete the driver interface
            If Xceed.Wpf.Toolkit.MessageBox.Show("Delete Driver Interface", "Delete Selected Driver Interface", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                'Get name of the driver interface

                Dim DriverInterfaceName As String
                ' The tree item's Tag supplies the name in groups mode. In list mode the row's
                ' displayed content is used with one leading underscore removed, so "_Modbus1"
                ' becomes "Modbus1".
                If m_IsGroupsMode = True Then
                    DriverInterfaceName = CType(TV.SelectedItem, TreeViewItem).Tag
                Else
                    Dim LVI As New ListViewItem
                    Dim DriverInterfaceNameWrongCase As String
                    DriverInterfaceNameWrongCase = CType(LV.SelectedItem, ListViewItem).Content.Content
                    If DriverInterfaceNameWrongCase.StartsWith("_") Then
                        DriverInterfaceNameWrongCase = DriverInterfaceNameWrongCase.Remove(0, 1)
                    End If
                    DriverInterfaceName = DriverInterfaceNameWrongCase
                End If

                Dim FENREVELUserNamePw As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                ' Engines below 195 send no removal request and go straight to removing the item
                ' from the UI.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim RSCADAUserNamePW As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Dim ms As MemoryStream
                        Try
                            ' The protobuf request carries the name in StringValue, under command
                            ' FENREVELCommands.RemoveDriver. Credentials are chosen by the same
                            ' version and host rules as the tag deletes.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() Then
                                ms = New MemoryStream
                                Dim UserOPCSystemPw As New Ver_User_Pass_String
                                UserOPCSystemPw.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    UserOPCSystemPw.UserName = RSCADAUserNamePW.User
                                    UserOPCSystemPw.EncryptedPassword = RSCADAUserNamePW.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    UserOPCSystemPw.UserName = ""
                                    UserOPCSystemPw.EncryptedPassword = ComputeABAsString(RSCADAUserNamePW.User, RSCADAUserNamePW.PasswordEncrypted)
                                End If
                                UserOPCSystemPw.StringValue = DriverInterfaceName
                                Serializer.Serialize(Of Ver_User_Pass_String)(ms, UserOPCSystemPw)
                                Dim ByteData As Byte() = ms.ToArray
                                Dim msp As New MemoryStream
                                Dim pac As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    pac.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    pac.LDCMode = LDC_Handling_Modes.Remote_Request
                                    pac.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    pac.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                pac.CommandNumber = FENREVELCommands.RemoveDriver
                                pac.DataAsBytes = ByteData

                                Serializer.Serialize(Of FENREVELPacket)(msp, pac)
                                Dim CommandByte As Byte() = msp.ToArray
                                Dim binResponse As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandByte, FENREVELUserNamePw.User, FENREVELUserNamePw.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                strResult = Serializer.Deserialize(Of String())(New IO.MemoryStream(binResponse))

                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                ' The older form calls SecureSetWelreZoObject. Its inner array
                                ' names the operation "RemoveDriverInterface" in slot 3 and the
                                ' driver name in slot 4, after the version and credentials.
                                Dim pa(5) As Object '0 = Command to run , 1 = computer name, 2 = function name, 3 space for returned value, 4 = string array containing everything else 0 = version number 1 = username 2 = encrypted password 
                                pa(0) = 2
                                pa(1) = 1
                                pa(2) = m_RemoteSCADAHostNameSelected
                                pa(3) = ""
                                pa(4) = "SecureSetWelreZoObject"
                                Dim tarray(4) As Object
                                tarray(0) = 1
                                tarray(1) = RSCADAUserNamePW.User
                                tarray(2) = RSCADAUserNamePW.PasswordEncrypted
                                tarray(3) = "RemoveDriverInterface"
                                tarray(4) = DriverInterfaceName
                                pa(5) = tarray
                                Dim bTagStatuses() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(pa))
                                ' The decoded reply is converted to a String array at run time. A
                                ' reply of another type throws and is caught below, which takes
                                ' the form offline.
                                strResult = ClassByteConvert.FromByte(bTagStatuses)
                            Else
                                Dim pa(2) As Object '0 = Command to run , 1 = function name, 2 = string array containing everything else 0 = version number 1 = username 2 = encrypted password 
                                pa(0) = 1
                                pa(1) = "SecureSetWelreZoObject"
                                Dim tarray(4) As Object
                                tarray(0) = 1
                                tarray(1) = RSCADAUserNamePW.User
                                tarray(2) = RSCADAUserNamePW.PasswordEncrypted
                                tarray(3) = "RemoveDriverInterface"
                                tarray(4) = DriverInterfaceName
                                pa(2) = tarray
                                Dim bTagStatuses() As Byte = m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(pa))
                                strResult = ClassByteConvert.FromByte(bTagStatuses)
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If

                    ' A missing reply or a non-Success result returns before the UI is changed, so
                    ' the tree or list keeps the driver the engine still has.
                    If strResult Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Driver Interface", "Driver Interface Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    ElseIf strResult(0) <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(strResult(1), "Driver Interface Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If

                'Delete the driver interface's update driver GUI
                If m_IsGroupsMode = True Then
                    ' An item directly under the TreeView is removed from TV.Items. Otherwise it
                    ' is removed from its parent, and the loop climbs upward removing each
                    ' ancestor left empty, up to a top-level one. For example, with folder A
                    ' holding folder B holding driver X, deleting X empties B, so B is removed
                    ' from A. A is then empty and top-level, so it is removed from TV.
                    Dim DeletedItem As TreeViewItem = CType(TV.SelectedItem, TreeViewItem)

                    'NOTE: Be cautious of this code. It works and may be helpful.
                    If DeletedItem.Parent Is Nothing Then
                        'Shouldn't happen
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Driver Interface from List", "Driver Interface Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else
                        If DeletedItem.Parent.GetType Is GetType(TreeView) Then
                            TV.Items.Remove(TV.SelectedItem)
                        Else
                            Dim ParentTVI As TreeViewItem = CType(DeletedItem.Parent, TreeViewItem)
                            ParentTVI.Items.Remove(TV.SelectedItem)
                            While ParentTVI.Items.Count = 0 'Remove Empty Paths
                                Dim TempTVI As TreeViewItem = ParentTVI
                                If ParentTVI.Parent.GetType Is GetType(TreeView) Then
                                    TV.Items.Remove(TempTVI)
                                    Exit While
                                Else
                                    ParentTVI = ParentTVI.Parent
                                    ParentTVI.Items.Remove(TempTVI)
                                End If
                            End While
                        End If

                    End If

                    ' The name is also dropped from m_ListOfGroups, so that list matches the tree
                    ' after the removal.
                    If m_ListOfGroups.Contains(DriverInterfaceName) Then
                        m_ListOfGroups.Remove(DriverInterfaceName)
                    End If
                Else
                    ' In list mode the selected row is removed by its index.
                    LV.Items.RemoveAt(LV.SelectedIndex)
                End If

                ' Setting this flag records that the configuration changed and should be offered
                ' for saving.
                PromptForSaveChanges = True

                ' btnAddGroup's Click runs DeleteDriver once AddDriver has attached the handlers,
                ' and it is disabled after the removal.
                btnAddGroup.IsEnabled = False

            End If

        End If
    End Sub

End Class
