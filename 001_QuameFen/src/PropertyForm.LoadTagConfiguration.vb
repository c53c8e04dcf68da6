' Loads a tag or driver configuration file into the connected server in response to a form event.
' The single handler runs a fixed sequence. It confirms that pending edits may be dropped, asks
' the server whether it is in runtime mode, fetches the last used configuration path and lets the
' user pick a file. It then sends the load request and rebuilds the tree, property grid and timers
' according to ConfigurationType. Each server call has up to three wire forms, chosen by the
' version fields and UseProtobuf: a protobuf FENREVELPacket, or an object array sent through
' SecureWelreZo or AsyncByteConvert, each with a remote-host variant. Declining a confirmation or
' finding the server in runtime jumps to the Ending label and skips every later step.
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Runs as an Async Sub event handler, so the code that raises the event does not wait for it.
    ''' Only the object-array load request is awaited; the other server calls here are synchronous.
    ''' No form state changes until a file has been chosen.
    ''' </summary>
    Private Async Sub LoadTagConfiguration(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Every later step talks through m_OPCWCF, so without a selected service the handler only
        ' shows this error.
        If Me.m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            'get windows open dialog
            Dim fd As New Microsoft.Win32.OpenFileDialog()
            ' The local dialog is prepared here but shown only on the backward compatible path
            ' below, where FileName is replaced by the server's last used path.
            fd.FileName = ""
            fd.Filter = "Tag Files | *.Tags"

            ' There are two separate confirmations: m_ApplyChanges tracks edits not yet applied
            ' and PromptForSaveChanges tracks edits not yet saved. Any answer other than Yes to
            ' either one stops the load with nothing changed.
            If Me.m_ApplyChanges Then
                Dim res1 As MessageBoxResult
                res1 = MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If Not res1.Equals(MessageBoxResult.Yes) Then
                    GoTo Ending
                End If
            End If

            If Me.PromptForSaveChanges Then
                Dim res As MessageBoxResult
                res = MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)

                If Not res.Equals(MessageBoxResult.Yes) Then
                    GoTo Ending
                End If
            End If

            ' The unsaved flag is cleared only after the server reports that the file was loaded.

            Dim CurrentDirectory As String = ""
            Dim FilePath As String = ""
            Dim CurrentDirectoryABF As String()
            Dim InRuntime As Boolean

            ' UAP holds the network-level credentials that authenticate every protobuf call. The
            ' load request below builds a second credential set, User_Pass, from both the node and
            ' the remote host for its payload.
            Dim UAP As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_SelectedNetworkNode)

            ' Servers reporting a version below 128 are not asked about runtime or the last path
            ' at all. InRuntime then keeps its default False and CurrentDirectory stays as
            ' initialised.
            If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' Protobuf is used only when the version is at least 300 and UseProtobuf is
                    ' set. And evaluates both sides, so UseProtobuf is read even for older
                    ' versions. Example: version 299 with UseProtobuf True still takes the
                    ' object-array path.
                    If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                        Dim ms As New MemoryStream
                        Dim Packet As New FENREVELPacket

                        ' A non-empty remote host name switches the packet to the remote-host
                        ' plugin and routes it through that host. The same test is passed as the
                        ' last argument of SecureFENREVELProtobuf.
                        If Me.m_RemoteSCADAHostNameSelected <> "" Then
                            Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            Packet.LDCHost = Me.m_RemoteSCADAHostNameSelected
                        Else
                            Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        Packet.CommandNumber = 375 'isruntime
                        'get bytes for packet data and serialize
                        ProtoBuf.Serializer.Serialize(ms, Packet)
                        Dim message As Byte() = ms.ToArray

                        Dim response() As Byte = Me.m_OPCWCF.SecureFENREVELProtobuf(message, UAP.User, UAP.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")

                        Dim ms2 As MemoryStream = New MemoryStream(response)
                        ' The reply body for this command is a single protobuf-encoded Boolean.
                        InRuntime = ProtoBuf.Serializer.Deserialize(Of Boolean)(ms2)
                    Else
                        If Me.m_RemoteSCADAHostNameSelected <> "" Then
                            'remote SCADA
                            Dim res() As Object = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, Me.m_RemoteSCADAHostNameSelected, "", "InRuntime", New Object() {1}})))
                            InRuntime = CBool(res(0))
                        Else
                            'local SCADA
                            Dim res() As Object = ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "InRuntime", New Object() {1}})))
                            InRuntime = CBool(res(0))
                        End If
                    End If

                Catch ex As Exception
                    'not reachable
                    Me.SetAsOffline()
                End Try
            End If

            ' If the runtime query threw, the form was set offline and InRuntime is still False,
            ' so the flow continues past this check.
            If InRuntime Then
                MessageBox.Show("Cannot Load Configuration While In Runtime Mode", "In Runtime Mode, Configuration Not Loaded", MessageBoxButton.OK, MessageBoxImage.Error)
                GoTo Ending
            End If

            'gets the last used tag file for this node
            If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                ' Uses the same three-way dispatch as the runtime check, here to fetch the path
                ' that seeds the file dialogs. On failure CurrentDirectory keeps its initial
                ' value.
                Try
                    'fail in this code if offline
                    If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                        Dim ms As New MemoryStream
                        Dim Packet As New FENREVELPacket

                        If Me.m_RemoteSCADAHostNameSelected <> "" Then
                            Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            Packet.LDCHost = Me.m_RemoteSCADAHostNameSelected
                        Else
                            Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        Packet.CommandNumber = 118 'GetLastUsedTagConfigurationFilePath
                        'get bytes for packet data and serialize
                        ProtoBuf.Serializer.Serialize(ms, Packet)
                        Dim message As Byte() = ms.ToArray

                        Dim response() As Byte = Me.m_OPCWCF.SecureFENREVELProtobuf(message, UAP.User, UAP.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")

                        Dim ms2 As MemoryStream = New MemoryStream(response)
                        ' The reply is a single protobuf string holding the path.
                        CurrentDirectory = ProtoBuf.Serializer.Deserialize(Of String)(ms2)
                    Else
                        If Me.m_RemoteSCADAHostNameSelected <> "" Then
                            'remote SCADA
                            CurrentDirectory = CStr(ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, Me.m_RemoteSCADAHostNameSelected, "", "GetLastUsedTagConfigurationFilePath", New Object() {1}})))(0))
                        Else
                            'local SCADA
                            CurrentDirectory = CStr(ClassByteConvert.FromByte(Me.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetLastUsedTagConfigurationFilePath", New Object() {1}})))(0))
                        End If
                    End If

                Catch ex As Exception
                    'not reachable
                    Me.SetAsOffline()
                End Try
            End If


            Dim ok As Boolean = False
            ' The server-side browser is used for version 310 and up, or for 257 and up when the
            ' target is a remote host or a node other than localhost. Example: version 300 on
            ' localhost with no remote host fails both tests and falls back to the local
            ' OpenFileDialog.
            If Me.m_LastSelectedWelreZoVersion >= 310 Or (Me.m_LastSelectedWelreZoVersion >= 257 And (Me.m_RemoteSCADAHostNameSelected <> "" Or Me.m_SelectedNetworkNode <> "localhost")) Then
                Dim fb As New FormBrowseFile(Me.m_OPCWCF, Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected,
                                             Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, CurrentDirectory, {".Tags"}, False, Me.m_IsLinuxOS)

                If Me.m_LastSelectedWelreZoVersion >= 310 Then
                    'only allow files in relative directory
                    fb.BrowseFilesOnly()
                End If

                ' ok becomes True only on a confirmed selection. The path is read from the
                ' browser's file name text box, so it names the file as the server sees it.
                Dim res As Boolean? = fb.ShowDialog

                If res.Value Then
                    ok = True
                    FilePath = fb.TextBoxFileName.Text
                End If
            Else
                'backward compatible
                fd.FileName = CurrentDirectory
                ' On this path the file comes from the local file system, with the server's last
                ' used path proposed as the initial file name.
                Dim res As Boolean? = fd.ShowDialog()

                If res.Value Then
                    ok = True
                    FilePath = fd.FileName
                End If
            End If

            'load file 
            If ok Then
                ' The pending edits are dropped once a file is picked, because the view is reset
                ' below whatever the outcome.
                Me.m_NameChanged = False
                ' For Tags the timers are stopped so they do not touch the tree while it is
                ' cleared and rebuilt. Further down they are restarted with fixed intervals.
                Me.m_ApplyChanges = False
                If Me.ConfigurationType = ConfigType.Tags Then
                    Me.m_UpdateValueTimer.Enabled = False
                    Me.TimerGetSystemStatus.Enabled = False
                End If

                ' stringtype records which reply form to expect. True means CurrentDirectoryABF
                ' holds a string array; False means res holds an object array.
                Dim stringtype As Boolean = False
                Dim res() As Object
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' The ring is hidden again after the Try, which swallows failures, so it does
                    ' not stay visible after an exception.
                    Me.ProgressRing.Visibility = Windows.Visibility.Visible
                    Me.ProgressRing.IsActive = True

                    Dim User_Pass As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(Me.m_SelectedNetworkNode, Me.m_RemoteSCADAHostNameSelected)

                    Try
                        If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                            stringtype = True
                            Dim strings As New Ver_User_Pass_String
                            strings.Version = 1
                            ' The payload credentials depend on the version. Below 311 the plain
                            ' user and encrypted password are sent. At 311 and up with a remote
                            ' host, the user name is empty and both values are combined by
                            ' ComputeABAsString. At 311 and up without a remote host, both fields
                            ' are left unset.
                            If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                strings.UserName = User_Pass.User
                                strings.EncryptedPassword = User_Pass.PasswordEncrypted
                            ElseIf Me.m_RemoteSCADAHostNameSelected <> "" Then
                                strings.UserName = ""
                                strings.EncryptedPassword = ABFunctions.ComputeABAsString(User_Pass.User, User_Pass.PasswordEncrypted)
                            End If
                            ' The chosen path travels as StringValue inside Ver_User_Pass_String.
                            ' That message is serialized first and then nested as DataAsBytes in
                            ' the outer packet.
                            strings.StringValue = FilePath

                            Dim ms1 As New MemoryStream
                            ProtoBuf.Serializer.Serialize(ms1, strings)
                            Dim inter As Byte() = ms1.ToArray

                            Dim ms As New MemoryStream
                            Dim Packet As New FENREVELPacket

                            If Me.m_RemoteSCADAHostNameSelected <> "" Then
                                Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                Packet.LDCHost = Me.m_RemoteSCADAHostNameSelected
                            Else
                                Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            Packet.CommandNumber = 80
                            Packet.DataAsBytes = inter
                            'get bytes for packet data and serialize
                            ProtoBuf.Serializer.Serialize(ms, Packet)
                            Dim message As Byte() = ms.ToArray

                            ' The outer call still authenticates with UAP, independent of the
                            ' payload credentials above.
                            Dim response() As Byte = Me.m_OPCWCF.SecureFENREVELProtobuf(message, UAP.User, UAP.PasswordEncrypted, Me.m_RemoteSCADAHostNameSelected <> "")

                            Dim ms2 As MemoryStream = New MemoryStream(response)
                            ' The first element of the reply is the status (Success, Warning or
                            ' another value) and the second is the message shown to the user.
                            CurrentDirectoryABF = ProtoBuf.Serializer.Deserialize(Of String())(ms2)

                        ElseIf Me.m_RemoteSCADAHostNameSelected <> "" Then
                            'remote SCADA
                            res = Await Me.AsyncByteConvert(({2, 1, Me.m_RemoteSCADAHostNameSelected, "", "SecureLoadConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, FilePath}}))
                        Else
                            'local SCADA
                            res = Await Me.AsyncByteConvert(({1, "SecureLoadConfiguration", New Object() {1, User_Pass.User, User_Pass.PasswordEncrypted, FilePath}}))
                        End If
                    Catch ex As Exception
                        'not reachable
                        Me.SetAsOffline()
                    End Try

                    Me.ProgressRing.IsActive = False
                    Me.ProgressRing.Visibility = Windows.Visibility.Collapsed
                End If

                If Me.ConfigurationType = ConfigType.Tags Then
                    ' The tree and its lookup dictionary are emptied whatever the outcome.
                    ' ShowGroupTags below repopulates them whenever a reply arrived, even one with
                    ' an error status, but a missing reply leaves them empty.
                    Me.m_TagTreeViewItems = New Dictionary(Of String, FrameworkElement)
                    Me.TV.Items.Clear() 'clear all items
                End If

                If stringtype Then
                    ' Nothing here means no reply was deserialized, for instance because the
                    ' request threw and the form was set offline.
                    If CurrentDirectoryABF Is Nothing Then
                        MessageBox.Show("Error Loading Tag Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        If CurrentDirectoryABF(0) <> "Success" Then

                            If CurrentDirectoryABF(0) = "Warning" Then
                                MessageBox.Show(CurrentDirectoryABF(1), "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Else
                                MessageBox.Show(CurrentDirectoryABF(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        End If
                        ' Warning counts as loaded and clears the unsaved flag just like Success,
                        ' while any other status keeps the flag set so the next load still asks.
                        ' Example: a reply of Warning plus a message shows that message as a
                        ' warning, then clears PromptForSaveChanges.
                        If CurrentDirectoryABF(0) = "Success" OrElse CurrentDirectoryABF(0) = "Warning" Then Me.PromptForSaveChanges = False
                        If Me.ConfigurationType = ConfigType.Tags Then
                            Me.ShowGroupTags("", Nothing)
                        End If
                    End If
                Else
                    ' Object-array replies use the same status-then-message layout, read through
                    ' ToString.
                    If res Is Nothing Then
                        MessageBox.Show("Error Loading Tag Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        If res(0).ToString <> "Success" Then

                            If res(0).ToString = "Warning" Then
                                MessageBox.Show(res(1).ToString, "Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Else
                                MessageBox.Show(res(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        End If
                        If res(0).ToString = "Success" OrElse res(0).ToString = "Warning" Then Me.PromptForSaveChanges = False
                        If Me.ConfigurationType = ConfigType.Tags Then
                            Me.ShowGroupTags("", Nothing)
                        End If
                    End If
                End If


                ' Driver configurations are refreshed by re-running the selection of the current
                ' remote host or network node, as chosen by LDCIsSelected.
                If Me.ConfigurationType = ConfigType.Drivers Then
                    If Me.LDCIsSelected Then
                        Me.SelectRemoteSCADAHost()
                    Else
                        Me.SelectNetworkNode(False, False, "", "")
                    End If
                Else
                    'clear out group name
                    Me.m_Props = Me.GetDefaultProperties("")
                    Me.GridProps.Children.Clear()
                    Me.m_TagSelected = False

                End If


                If Me.ConfigurationType = ConfigType.Tags Then
                    ' The timers restart at 100 ms and 1000 ms whatever the load outcome, undoing
                    ' the stop made before the request.
                    Me.m_UpdateValueTimer.Interval = 100
                    Me.m_UpdateValueTimer.Enabled = True
                    Me.TimerGetSystemStatus.Interval = 1000
                    Me.TimerGetSystemStatus.Enabled = True

                    'make sure root is selected
                    'select root item
                    Dim RootItem As TreeViewItem = If(Me.TV.Items.Count > 0, DirectCast(Me.TV.Items(0), TreeViewItem), Nothing)
                    If RootItem IsNot Nothing Then
                        RootItem.Focus()
                        RootItem.IsSelected = True
                        RootItem.IsExpanded = True
                        ' The handler is chosen from the selected item itself. An item that is not
                        ' of the tag control type and whose header tooltip is Group or the root
                        ' group name counts as a group; anything else counts as a tag. Header and
                        ' ToolTip are resolved at run time on SelectedItem.
                        If Me.TV.SelectedItem.GetType.FullName <> Me.m_TagControlType AndAlso (Me.TV.SelectedItem.Header.ToolTip = "Group" Or Me.TV.SelectedItem.Header.ToolTip = Me.m_RootNameGroup) Then
                            Me.GroupSelected()
                        Else
                            Me.TagSelected()
                        End If
                    End If

                End If
            End If


' Declined confirmations and the runtime refusal land here before any flag, timer or view has been
' touched.
Ending:

        End If

    End Sub

End Class
