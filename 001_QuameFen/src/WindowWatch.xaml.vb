' Keeps a watch list of tags grouped by network node, polls their live values, and lets the user
' add, delete, search, load and save them. Tags come in through AddToWatch, the search dialog or a
' CSV load. Each tag is held as one TagStatus in both TagColection (the grid's source) and
' m_TagItemsHashtable, and its name is handed to the ClassClientNetworkNode kept for its node key
' in m_NetworkNodes. A 100 ms timer runs UpdateTagValues, which copies each client's values into
' the matching TagStatus. Version numbers learnt by GetGroupTags and SearchTag choose between
' protobuf requests through SecureFENREVELProtobuf and object-array requests through
' SecureWelreZo.
Imports System.Collections.ObjectModel
Imports MahApps.Metro.Controls
Imports Xceed.Wpf.Toolkit
Imports Microsoft.Win32

Public Class WindowWatch : Inherits MahApps.Metro.Controls.MetroWindow
    ''' <summary>
    ''' Bound to the grid in the Loaded handler. Every add or remove here is paired with the same
    ''' change in m_TagItemsHashtable, so the grid rows and the hashtable entries refer to the same
    ''' TagStatus objects.
    ''' </summary>
    Dim TagColection As New TagList
    ''' <summary>
    ''' Keyed by node key + "_Tag_" + tag name, for example "localhost._LDC_.hostA_Tag_Area.Temp". A
    ''' value is the same TagStatus object that sits in TagColection, so UpdateTagValues changes the
    ''' object the grid shows. The key also rejects a second copy of a tag on the same node.
    ''' </summary>
    Dim m_TagItemsHashtable As New Hashtable
    ''' <summary>
    ''' Keyed by the node name alone, or by node + "._LDC_." + remote host when a remote host is
    ''' set. Each value is the ClassClientNetworkNode for that key. AddToWatch, SearchTag and
    ''' UpdateTagValues rebuild this key form the same way, and Open_Click takes it straight from
    ''' the CSV text.
    ''' </summary>
    Dim m_NetworkNodes As New Hashtable
    ''' <summary>
    ''' Started in Loaded with a 100 ms interval and stopped first thing in Closing. Its Tick
    ''' handler drives UpdateTagValues.
    ''' </summary>
    Private WithEvents m_UpdateValueTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set while a Tick is inside UpdateTagValues, so a Tick that arrives before the previous one
    ''' has returned is dropped rather than nested.
    ''' </summary>
    Private m_InUpdateValueTimer As Boolean
    ''' <summary>
    ''' Written from the version replies in GetGroupTags and SearchTag and reset to 0 after a failed
    ''' request. The thresholds 128, 141, 300 and 311 tested against it pick the request format. A
    ''' value below 1 makes SearchTag report the service as offline.
    ''' </summary>
    Public m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Int32
    ''' <summary>
    ''' Within this class it is only compared and reset to 0. The protobuf paths need both it and
    ''' the field above at 300 or more. Below 300 on either field, AddToWatch prefixes group member
    ''' names with the group path.
    ''' </summary>
    Public m_LastSelectedWelreZoVersion As Int32
    Private m_LastSelectedReferenceGroup As String = ""
    ''' <summary>
    ''' Proxy used for every version and tag-name request. GetGroupTags sets it to Nothing after a
    ''' failure, and after that SearchTag shows the offline message instead of calling it.
    ''' </summary>
    Friend m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Node and remote host from the latest AddToWatch call. GetGroupTags and SearchTag read these
    ''' fields rather than taking parameters. An empty remote host selects V1 packets and the
    ''' shorter argument arrays.
    ''' </summary>
    Private m_LastNetworkNode As String = ""
    Private m_LastRemoteSCADAHost As String = ""
    ''' <summary>
    ''' Default ports, replaced on each AddToWatch call. SearchTag uses them only when it has to
    ''' create a client for a node key that isn't in m_NetworkNodes yet.
    ''' </summary>
    Private m_LastSelectedTCPPort As Int32 = 58727
    Private m_LastSelectedBackupPort As Int32 = 58737
    ''' <summary>
    ''' Node and remote host that the cached m_AllTagsFromService list belongs to. AddToWatch
    ''' compares against these to decide whether the cache is stale.
    ''' </summary>
    Private m_LastSearchNetworkNode As String = ""
    Private m_LastSearchRemoteSCADAHost As String = ""
    ''' <summary>
    ''' Toolbar1 displays this collection, so a control appended by AddTool appears without further
    ''' toolbar code.
    ''' </summary>
    Private m_Tools As New ObservableCollection(Of Control)
    Private btnLoad As New Button
    Private btnSave As New Button
    ''' <summary>
    ''' Cache of tag names from SecureGetCSVTagStrings. SearchTag fills it only when it is empty. It
    ''' is cleared when AddToWatch sees a different node or host and after failed requests, and
    ''' every access locks its SyncRoot.
    ''' </summary>
    Dim m_AllTagsFromService As New ArrayList

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Toolbar1.ItemsSource = m_Tools
        Toolbar1.Visibility = Windows.Visibility.Visible
        ' Runs once per window, after InitializeComponent, because it wires btnSearchTag, which is
        ' created by the XAML.
        AddToolBarControls()
    End Sub

    Private Sub WatchWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Binding happens before the timer starts, so the first Tick already updates objects that
        ' the grid shows.
        QuickWatch.ItemsSource = TagColection
        ' Interval in milliseconds, so values are polled about ten times a second.
        m_UpdateValueTimer.Interval = 100
        m_UpdateValueTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Builds the Load and Save buttons in code. Each button's caption goes in Content, its icon
    ''' goes in Tag as a BitmapImage, and its look comes from the ButtonImageStyle resource. Both
    ''' buttons join the toolbar through AddTool, and the Click handlers are attached at the end.
    ''' </summary>
    Public Sub AddToolBarControls()
        'External Load Button
        btnLoad.SetResourceReference(Control.StyleProperty, "ButtonImageStyle")
        btnLoad.Content = "Load"
        Dim _buttonImageUrl As String = "pack://application:,,/graphicsDark/appbar.folder.open.png"
        Dim _bitmapImage As New BitmapImage(New Uri(_buttonImageUrl))
        btnLoad.Tag = _bitmapImage
        ' The 30-unit left margin separates Load from the items before it; Save sits only 2 units
        ' after Load.
        btnLoad.Margin = New Thickness(30, 0, 0, 0)
        btnLoad.Background = Brushes.Transparent
        btnLoad.BorderBrush = Brushes.Transparent
        AddTool(btnLoad)

        'External Save Button
        btnSave.SetResourceReference(Control.StyleProperty, "ButtonImageStyle")
        btnSave.Content = "Save"
        Dim _buttonImageUrl2 As String = "pack://application:,,/graphicsDark/appbar.disk.png"
        Dim _bitmapImage2 As New BitmapImage(New Uri(_buttonImageUrl2))
        btnSave.Tag = _bitmapImage2
        btnSave.Margin = New Thickness(2, 0, 0, 0)
        btnSave.Background = Brushes.Transparent
        btnSave.BorderBrush = Brushes.Transparent
        AddTool(btnSave)


        ' The handlers are attached here rather than with Handles because btnLoad and btnSave
        ' exist only in code.
        AddHandler btnLoad.Click, New RoutedEventHandler(AddressOf Open_Click)
        AddHandler btnSave.Click, New RoutedEventHandler(AddressOf Save_Click)
        AddHandler btnSearchTag.Click, New RoutedEventHandler(AddressOf SearchTag)
    End Sub

    ''' <summary>
    ''' Public entry point for putting any control on the toolbar through the bound m_Tools
    ''' collection.
    ''' </summary>
    Public Sub AddTool(NewTool As Control)
        m_Tools.Add(NewTool)
    End Sub

    ''' <summary>
    ''' Adds one tag, or every member of a group, to the watch for a node. It normalises the inputs,
    ''' drops the search cache if the node changed, and records the node, host and ports for the
    ''' other methods. It then finds or creates the node client, skips names already watched, and
    ''' sends all new names to the client in a single AddSourceTags call. The m_NetworkNodes lock is
    ''' held around the m_TagItemsHashtable lock for the whole update.
    ''' </summary>
    Public Sub AddToWatch(TagPathAndName As String, IsGroup As Boolean, NetworkNode As String, RemoteSCADAHost As String, NewTCPPortNumber As Int32, NewBackupPortNumber As Int32)
        ' With VB string comparison, Nothing equals "", so both an empty and a missing node become
        ' "localhost".
        If NetworkNode = "" Then NetworkNode = "localhost"
        ' Later code compares the host with "" and concatenates it into keys, so Nothing is turned
        ' into an empty string first.
        If RemoteSCADAHost Is Nothing Then RemoteSCADAHost = ""
        ' When the node of this call differs from the one the cached search list belongs to, the
        ' cache is dropped so SearchTag fetches it again for this node.
        If NetworkNode <> m_LastSearchNetworkNode Or RemoteSCADAHost <> m_LastSearchRemoteSCADAHost Then
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
            m_LastSearchNetworkNode = NetworkNode
            m_LastSearchRemoteSCADAHost = RemoteSCADAHost
        End If
        ' These must be stored before GetGroupTags runs further down, because that method builds
        ' its requests from these fields and not from the parameters.
        m_LastNetworkNode = NetworkNode
        m_LastRemoteSCADAHost = RemoteSCADAHost
        m_LastSelectedTCPPort = NewTCPPortNumber
        m_LastSelectedBackupPort = NewBackupPortNumber
        ' Example: node "localhost" with host "hostA" gives key "localhost._LDC_.hostA"; with an
        ' empty host the key is just "localhost".
        Dim k As String = NetworkNode
        If RemoteSCADAHost <> "" Then k = k & "._LDC_." & RemoteSCADAHost
        SyncLock m_NetworkNodes.SyncRoot
            Dim NetworkNodeClient As ClassClientNetworkNode

            If m_NetworkNodes.Contains(k) Then
                NetworkNodeClient = m_NetworkNodes(k)
            Else
                ' A new client gets this call's ports. A client that already exists for the key
                ' keeps the ports it was created with, even if this call passes different ones.
                NetworkNodeClient = New ClassClientNetworkNode(NetworkNode, RemoteSCADAHost, NewTCPPortNumber, NewBackupPortNumber)
                m_NetworkNodes.Add(k, NetworkNodeClient)
            End If
            ' Collects only names added in this call, so AddSourceTags never receives a tag that
            ' is already watched.
            Dim AllTasgAdded As New ArrayList
            SyncLock m_TagItemsHashtable.SyncRoot
                If Not IsGroup Then
                    Dim j As String = k & "_Tag_" & TagPathAndName
                    If m_TagItemsHashtable.Contains(j) Then
                        ' A tag that is already watched ends the call here. Leaving the SyncLock
                        ' blocks releases both locks, and the client is not contacted.
                        Return
                    Else
                        Dim Tag As New TagStatus(k, TagPathAndName)
                        TagColection.Add(Tag)
                        AllTasgAdded.Add(TagPathAndName)
                        m_TagItemsHashtable.Add(j, Tag)
                    End If
                Else
                    Dim TagNames As String()
                    ' The group path is sent as the reference group. This call makes network
                    ' requests and can show a message box while both locks are still held.
                    TagNames = GetGroupTags(TagPathAndName)
                    If TagNames IsNot Nothing Then
                        For m = 0 To TagNames.Count - 1
                            Dim TagName2 As String = TagNames(m)
                            ' When either version is below 300, returned names are joined to the
                            ' group path. For example, group "Line1" and name "Speed" become
                            ' "Line1.Speed". At 300 or more on both, the names are used exactly as
                            ' returned.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 300 Or m_LastSelectedWelreZoVersion < 300 Then
                                TagName2 = TagPathAndName & "." & TagNames(m)
                            End If

                            Dim j As String = k & "_Tag_" & TagName2
                            If Not m_TagItemsHashtable.Contains(j) Then
                                Dim Tag As New TagStatus(k, TagName2)
                                AllTasgAdded.Add(TagName2)
                                TagColection.Add(Tag)

                                m_TagItemsHashtable.Add(j, Tag)
                            End If
                        Next
                    End If
                End If
                ' One AddSourceTags call covers every new name. If nothing new was added, the
                ' client is not called.
                If AllTasgAdded.Count > 0 Then
                    NetworkNodeClient.AddSourceTags(AllTasgAdded.ToArray(GetType(String)))
                End If
            End SyncLock
        End SyncLock
    End Sub
    Private Function GetParameterValue(Array As String()) As String
        For m = 0 To (Array.Length - 1) Step 3
            Dim ParameterValue As String = Array(m + 1).Replace("_x_", " ").Replace("_y_", "-")
            If Array(m + 2) = "1" Then Return ParameterValue
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The Delete key removes the selected rows. Marking the event handled stops the key from being
    ''' processed any further.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Delete Then
            DeleteSelectedTags()
            e.Handled = True

        End If
    End Sub
    ''' <summary>
    ''' The button stays disabled until QuickWatch_SelectionChanged sees a selection again.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        DeleteSelectedTags()
        btnDelete.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Groups the selected TagStatus rows by their NetworkNode key. For each key that has a client,
    ''' it removes the matching rows from both TagColection and the hashtable, then calls
    ''' RemoveSourceTags once with all of that node's selected names. Rows whose key has no client
    ''' in m_NetworkNodes stay in the grid.
    ''' </summary>
    Private Sub DeleteSelectedTags()
        If QuickWatch.SelectedItem IsNot Nothing Then
            Dim NodeNameArrayLists As New Hashtable
            For Each TAG As Object In QuickWatch.SelectedItems
                ' Rows whose item is not a QuameFen.TagStatus are left out of the deletion. Names
                ' are only collected in this loop, so TagColection does not change while
                ' SelectedItems is being enumerated.
                If TAG.GetType().FullName = "QuameFen.TagStatus" Then
                    Dim TAG2 As TagStatus = TAG
                    Dim NetworkNode As String = TAG2.NetworkNode
                    Dim TAGNames As ArrayList
                    If Not NodeNameArrayLists.Contains(NetworkNode) Then
                        TAGNames = New ArrayList()
                        NodeNameArrayLists.Add(NetworkNode, TAGNames)
                    Else
                        TAGNames = NodeNameArrayLists.Item(NetworkNode)
                    End If
                    TAGNames.Add(TAG2.TagName)
                End If
            Next
            If NodeNameArrayLists.Count > 0 Then
                SyncLock m_TagItemsHashtable.SyncRoot
                    SyncLock m_NetworkNodes.SyncRoot
                        For Each NODENAME As DictionaryEntry In NodeNameArrayLists
                            If m_NetworkNodes.Contains(NODENAME.Key) Then
                                Dim TagNames As ArrayList
                                TagNames = NODENAME.Value
                                Dim NetworkNodeClient As ClassClientNetworkNode
                                NetworkNodeClient = m_NetworkNodes.Item(NODENAME.Key)
                                For Each TAGNAME In TagNames
                                    If m_TagItemsHashtable.Contains(NODENAME.Key & "_Tag_" & TAGNAME) Then
                                        Dim Tag = m_TagItemsHashtable(NODENAME.Key & "_Tag_" & TAGNAME)
                                        ' Any exception from removing the row is ignored, and the
                                        ' hashtable entry is still removed on the next line.
                                        Try
                                            TagColection.Remove(Tag)
                                        Catch ex As Exception

                                        End Try
                                        m_TagItemsHashtable.Remove(NODENAME.Key & "_Tag_" & TAGNAME)
                                    End If
                                Next
                                ' Receives every selected name for the node, including any name
                                ' that had no entry in the hashtable.
                                NetworkNodeClient.RemoveSourceTags(TagNames.ToArray(GetType(String)))
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' The flag is reset only after UpdateTagValues returns. UpdateTagValues catches its own
    ''' exceptions, so the flag does not stay set.
    ''' </summary>
    Private Sub m_UpdateValueTimer_Tick(sender As Object, e As EventArgs) Handles m_UpdateValueTimer.Tick
        If m_InUpdateValueTimer Then Return
        m_InUpdateValueTimer = True
        UpdateTagValues()
        m_InUpdateValueTimer = False
    End Sub
    ''' <summary>
    ''' For each node client, rebuilds its key from NetworkNode and RemoteSCADAHostName, fetches its
    ''' values and copies value, quality and timestamp into the TagStatus stored under key + "_Tag_"
    ''' + tag name. Values for names not in the hashtable are ignored, and a client that returns
    ''' Nothing is skipped. Any exception ends this pass silently, and the next Tick starts over.
    ''' </summary>
    Private Sub UpdateTagValues()
        Try
            SyncLock m_NetworkNodes.SyncRoot
                For Each NetworkNodeClient As ClassClientNetworkNode In m_NetworkNodes.Values
                    Dim NetworkNode As String
                    NetworkNode = NetworkNodeClient.NetworkNode
                    ' Must produce the same key form that AddToWatch and SearchTag use, or no
                    ' hashtable entry would match and values would never reach the grid.
                    If NetworkNodeClient.RemoteSCADAHostName <> "" Then
                        NetworkNode = NetworkNode & "._LDC_." & NetworkNodeClient.RemoteSCADAHostName
                    End If
                    Dim Values As ClassTagValueHolder()
                    Values = NetworkNodeClient.GetValues()
                    If Values Is Nothing Then Continue For
                    For Each Value As ClassTagValueHolder In Values
                        If m_TagItemsHashtable.Contains(NetworkNode & "_Tag_" & Value.TagName) Then
                            Dim TagStatus As TagStatus = m_TagItemsHashtable.Item(NetworkNode & "_Tag_" & Value.TagName)
                            ' The TagStatus found here is the same object that is in TagColection,
                            ' so the grid row for this tag is the one that changes.
                            TagStatus.Value = Value.TagValue
                            TagStatus.Status = Value.Quality
                            TagStatus.TimeStamp = Value.TimeStamp
                        End If
                    Next

                Next
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Works in two stages. First it refreshes the base version, trying a protobuf query when both
    ''' versions are 300 or more and falling back to a SecureWelreZo query otherwise or on failure.
    ''' If the version is then 128 or more, it requests the names in ReferenceGroup. A reply of
    ''' "Success" followed by names returns those names; any other result shows a message box and
    ''' returns Nothing. A failure in either stage clears the remote host, both versions, the search
    ''' cache and m_OPCWCF.
    ''' </summary>
    Private Function GetGroupTags(Optional ReferenceGroup As String = "") As String()
        Dim ResultErrors As String = ""
        Dim Tags(-1) As String
        ' These credentials are passed to SecureFENREVELProtobuf itself. The values placed inside
        ' the request packets come from GetUserAndPassword further down.
        Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_LastNetworkNode)
        Try
            Dim NeedToRetry1 As Boolean = False
            ' The protobuf version query is attempted only when both versions are already 300 or
            ' more; otherwise the code goes straight to the object-array query.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_LastSelectedWelreZoVersion >= 300 Then
                Try
                    'Protobuf
                    Dim PacketStream As New IO.MemoryStream
                    Dim p_FENREVELPacket As New FENREVELPacket
                    ' A remote host selects a V2 packet with LDCMode User and LDCHost set; without
                    ' one, a V1 packet is used. Every protobuf request in this class builds its
                    ' header this way.
                    If m_LastRemoteSCADAHost <> "" Then
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        p_FENREVELPacket.LDCMode = FENREVELPacket.enumLDCMode.User
                        p_FENREVELPacket.LDCHost = m_LastRemoteSCADAHost
                    Else
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    p_FENREVELPacket.CommandNumber = FENREVELPacketNumbers.GetVersionInRuntimeAndLicenseString
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(PacketStream, p_FENREVELPacket)
                    Dim SendPacketBuffer() As Byte = PacketStream.ToArray
                    ' The last argument is True exactly when a remote host is set.
                    Dim ReceivePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendPacketBuffer, UserAndPassword.User, UserAndPassword.PasswordEncrypted, m_LastRemoteSCADAHost <> "")
                    Dim Version_Runtime_License2 = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New IO.MemoryStream(ReceivePacket))
                    ' A reply version below 1 counts as a failed reply, and the object-array query
                    ' below is tried instead.
                    If Version_Runtime_License2.Version < 1 Then
                        NeedToRetry1 = True
                    Else
                        Dim Version_Runtime_License_String As String = Version_Runtime_License2.Runtime
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Version_Runtime_License2.Version
                    End If

                Catch ex As Exception
                    NeedToRetry1 = True

                End Try
            Else
                NeedToRetry1 = True
            End If

            ' The object-array form is {2, 1, host, "", command, args} for a remote host and {1,
            ' command, args} otherwise. The first element of the reply is taken as the version.
            If NeedToRetry1 Then
                Dim Parameters() As Object
                If m_LastRemoteSCADAHost <> "" Then
                    Parameters = New Object() {2, 1, m_LastRemoteSCADAHost, "", "GetVersionInRuntimeAndLicenseString", New Object() {1}}
                Else
                    Parameters = New Object() {1, "GetVersionInRuntimeAndLicenseString", New Object() {1}}
                End If

                Dim ArrayReturned() As Object
                ArrayReturned = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Parameters)))
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = ArrayReturned(0)
                Dim WelreZoNewerThan149 As Boolean = CType(ArrayReturned(1), Boolean)
                Dim RuntimeAndLicense As String = CStr(ArrayReturned(2))

            End If
        Catch ex As Exception
            ' After this reset the name request below is skipped, because 0 is below 128.
            ' ResultTagString then stays Nothing, the user sees "Cannot obtain Tag Names", and
            ' SearchTag will report the service offline because m_OPCWCF is Nothing.
            m_LastRemoteSCADAHost = ""
            m_LastSelectedWelreZoVersion = 0
            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
            Try
                m_OPCWCF = Nothing
            Catch exx As Exception

            End Try

        End Try
        Dim ResultTagString() As String = Nothing
        ' Below 128 no name request is made, and the method ends with the "Cannot obtain Tag
        ' Names" message.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            ' Unlike UserAndPassword above, these values go inside the request or are used to
            ' unpack the reply.
            Dim userAndFields As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_LastNetworkNode, m_LastRemoteSCADAHost)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_LastSelectedWelreZoVersion >= 300 Then
                    Dim StreamDataPacket As New IO.MemoryStream
                    Dim VerUserPass As New Get_Tag_Names
                    VerUserPass.Version = 1
                    ' Below 311 the plain user and encrypted password go into the packet. At 311
                    ' or more with a remote host, the user is empty and the password field carries
                    ' ComputeABAsString of the pair. At 311 or more without a remote host, neither
                    ' field is set.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        VerUserPass.UserName = userAndFields.User
                        VerUserPass.EncryptedPassword = userAndFields.PasswordEncrypted
                    Else
                        If m_LastRemoteSCADAHost <> "" Then
                            VerUserPass.UserName = ""
                            VerUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(userAndFields.User, userAndFields.PasswordEncrypted)
                        End If
                    End If


                    VerUserPass.ReferenceGroup = ReferenceGroup
                    VerUserPass.GetAllTagNames = True

                    ProtoBuf.Serializer.Serialize(Of Get_Tag_Names)(StreamDataPacket, VerUserPass)
                    Dim SendPacketBuffer() As Byte = StreamDataPacket.ToArray

                    'Protobuf
                    Dim PacketStream As New IO.MemoryStream
                    Dim p_FENREVELPacket As New FENREVELPacket
                    If m_LastRemoteSCADAHost <> "" Then
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        p_FENREVELPacket.LDCMode = FENREVELPacket.enumLDCMode.User
                        p_FENREVELPacket.LDCHost = m_LastRemoteSCADAHost
                    Else
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    p_FENREVELPacket.CommandNumber = FENREVELPacketNumbers.SecureGetTagNames
                    ' The serialised Get_Tag_Names bytes travel as DataAsBytes inside the outer
                    ' packet, which carries the SecureGetTagNames command.
                    p_FENREVELPacket.DataAsBytes = SendPacketBuffer
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(PacketStream, p_FENREVELPacket)
                    Dim SendPacketBuffer2() As Byte = PacketStream.ToArray
                    Dim ReceivePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendPacketBuffer2, UserAndPassword.User, UserAndPassword.PasswordEncrypted, m_LastRemoteSCADAHost <> "")
                    Dim Abort311 As Boolean = False
                    ' At 311 or more the reply goes through ConfigUnPack before it is
                    ' deserialised. SecurityAccess is the ComputeABAsString result for a remote
                    ' host and BaseInstanceID otherwise. If unpacking fails, the result is set to
                    ' {"Error", "Invalid security access."}, so the shared handling below shows
                    ' that text.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim SecurityAccess As String = ""
                        If m_LastRemoteSCADAHost <> "" Then
                            SecurityAccess = ABFunctions.ComputeABAsString(userAndFields.User, userAndFields.PasswordEncrypted)
                        Else
                            SecurityAccess = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            ReceivePacket = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userAndFields.User, userAndFields.PasswordEncrypted), SecurityAccess, ReceivePacket)

                        Catch ex As Exception
                            ResultTagString = New String() {"Error", "Invalid security access."}
                            Abort311 = True
                        End Try
                    End If
                    ' The reply is read as a string array whose first element is the status and
                    ' whose remaining elements are the names.
                    If Not Abort311 Then ResultTagString = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(ReceivePacket))
                Else
                    ' Older format: the SecureGetTagNames command with args {1, user, encrypted
                    ' password, group}, wrapped with the remote-host prefix when a host is set.
                    If m_LastRemoteSCADAHost <> "" Then
                        ResultTagString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {2, 1, m_LastRemoteSCADAHost, "", "SecureGetTagNames", ({1, userAndFields.User, userAndFields.PasswordEncrypted, ReferenceGroup})})))
                    Else
                        ResultTagString = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {1, "SecureGetTagNames", ({1, userAndFields.User, userAndFields.PasswordEncrypted, ReferenceGroup})})))
                    End If

                End If
            Catch ex As Exception
                ' Same reset as in the version stage. ResultTagString keeps whatever value it had
                ' before the exception, normally Nothing.
                m_LastRemoteSCADAHost = ""
                m_LastSelectedWelreZoVersion = 0
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
                SyncLock m_AllTagsFromService.SyncRoot
                    m_AllTagsFromService.Clear()
                End SyncLock
                m_OPCWCF = Nothing
            End Try
        End If

        ' Example: {"Success", "A", "B"} makes Tags {"A", "B"}, since ReDim sets an upper bound of
        ' length minus 2. {"Success"} alone makes Tags empty, so the method returns Nothing
        ' without a message. {"Error", "msg"} shows "msg".
        If ResultTagString Is Nothing Then
            ResultErrors = ResultErrors & "Cannot obtain Tag Names" & vbCrLf
        Else
            If ResultTagString(0) = "Success" Then
                ReDim Tags(ResultTagString.GetLength(0) - 2)
                For m = 1 To ResultTagString.GetLength(0) - 1
                    Tags(m - 1) = ResultTagString(m)
                Next
            Else
                ResultErrors = ResultErrors & ResultTagString(1) & vbCrLf
            End If
        End If

        ' All errors collected in this call are shown together in a single message box.
        If ResultErrors <> "" Then
            MessageBox.Show(ResultErrors, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' An empty result becomes Nothing, so AddToWatch's IsNot Nothing check skips the group
        ' loop.
        If Tags.GetLength(0) > 0 Then
            Return Tags
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Empties the node clients, the hashtable and the grid together under both locks. The search
    ''' cache and the last node, host and port fields are kept.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        SyncLock m_NetworkNodes.SyncRoot
            SyncLock m_TagItemsHashtable.SyncRoot
                m_NetworkNodes.Clear()
                m_TagItemsHashtable.Clear()
                TagColection.Clear()
            End SyncLock
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads a CSV file whose header must include NetworkNode and Tag columns. Each data line is
    ''' split into fields, and lines with the header's field count become TagStatus objects grouped
    ''' by node text. Only after the whole file is parsed is the current watch list replaced. A
    ''' header problem shows a message and changes nothing, and an exception during parsing or
    ''' loading ends the import silently.
    ''' </summary>
    Private Sub Open_Click(sender As Object, e As RoutedEventArgs)
        Dim OpenFile As New Microsoft.Win32.OpenFileDialog()
        OpenFile.Filter = "Text documents (.csv)|*.csv"
        Dim ImportConfigurationName As String = ""


        ' ShowDialog returns a Nullable Boolean, and only a confirmed dialog compares equal to
        ' True.
        If OpenFile.ShowDialog() = True Then
            If OpenFile.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            Else
                ImportConfigurationName = OpenFile.FileName
            End If
        End If


        If ImportConfigurationName = "" Then
            Return
        End If


        ' The first line is read separately as the header. The loop then keeps only non-empty data
        ' lines.
        Dim fileReader As String = "blank"
        Dim FileLines As New ArrayList
        Dim ReadCheck As String = Nothing
        Dim ReadCheckOK As Boolean = False
        Dim sr As System.IO.StreamReader = Nothing
        Try
            sr = New System.IO.StreamReader(ImportConfigurationName)
            fileReader = sr.ReadLine()
            ReadCheck = fileReader
            ReadCheckOK = True
            Do While fileReader IsNot Nothing
                fileReader = sr.ReadLine()
                If fileReader IsNot Nothing AndAlso fileReader.Length > 0 Then FileLines.Add(fileReader)
            Loop
            sr.Close()
        Catch Ex As Exception
            Try
                sr.Close()
            Catch ex2 As Exception

            End Try
            If Not ReadCheckOK Then
                MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf & "Exception: " & Ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try


        If ReadCheck = "" Then
            MessageBox.Show("CSV File is missing header.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' The header is split on plain commas, and a column name must match "NetworkNode" or "Tag"
        ' exactly, with no quotes or spaces. If a name appears twice, the later column wins.
        ' Save_Click writes this header unquoted, so a saved file loads back.
        Dim KeySplit As String() = ReadCheck.Split(",")
        Dim NetworkNodeFieldSpot As Int32 = -1
        Dim TagFieldSpot As Int32 = -1

        For m = 0 To KeySplit.GetLength(0) - 1
            Select Case KeySplit(m)
                Case "NetworkNode"
                    NetworkNodeFieldSpot = m
                Case "Tag"
                    TagFieldSpot = m
            End Select
        Next
        If NetworkNodeFieldSpot < 0 Then
            MessageBox.Show("CSV File is missing NetworkNode in header.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If TagFieldSpot < 0 Then
            MessageBox.Show("CSV File is missing Tag in header.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' Maps node text to an ArrayList of TagStatus objects parsed from the file, before any of
        ' them is added to the watch.
        Dim TagStatusHashTable2 As New Hashtable

        Try

            If FileLines.Count > 0 Then


                ' Splits a line into fields one character at a time. A comma ends the current
                ' field, which is trimmed. When a comma is followed by a quote and at least two
                ' characters remain, the quoted field is read by the inner loop. Example:
                ' "localhost","Area.Temp" gives {"localhost", "Area.Temp"}: the outer quotes of
                ' the first field are dropped, and the second field is read by the inner loop
                ' until its closing quote at the end of the line.
                For Each fieeldata In FileLines

                    Dim Parameters() As String = {}
                    Dim LastValue As String = ""
                    Dim NumberOfFixedFields As Int32 = fieeldata.Length
                    Dim Quotecount As Int32 = 0
                    For Lineindex = 0 To NumberOfFixedFields - 1
                        If fieeldata.Chars(Lineindex) = "," Then
                            ReDim Preserve Parameters(Parameters.GetLength(0))
                            Parameters(Parameters.GetLength(0) - 1) = LastValue.Trim()
                            LastValue = ""
                            If Lineindex + 2 < NumberOfFixedFields Then
                                If fieeldata.Chars(Lineindex + 1) = """" Then
                                    ' Skips the comma and the opening quote, so the inner loop
                                    ' starts at the first character inside the quotes.
                                    Lineindex = Lineindex + 2
                                    Quotecount = 1
                                    Dim SkipNext As Boolean = False
                                    Dim QuoteIndex As Int32
                                    ' Counts quotes so that a closing quote followed by a comma
                                    ' ends the field only when the count is even. A doubled quote
                                    ' "" adds two to the count and keeps one quote in the value,
                                    ' because SkipNext drops the second.
                                    For QuoteIndex = Lineindex To NumberOfFixedFields - 1
                                        If fieeldata.Chars(QuoteIndex) = """" Then
                                            Quotecount = Quotecount + 1
                                            If QuoteIndex = NumberOfFixedFields - 1 Then
                                                ReDim Preserve Parameters(Parameters.GetLength(0))
                                                Parameters(Parameters.GetLength(0) - 1) = LastValue.Trim()
                                                LastValue = ""

                                                Lineindex = QuoteIndex
                                                Exit For
                                            Else

                                                If fieeldata.Chars(QuoteIndex + 1) = "," _
                                        And Quotecount Mod 2 = 0 Then
                                                    ReDim Preserve Parameters(Parameters.GetLength(0))
                                                    Parameters(Parameters.GetLength(0) - 1) = LastValue.Trim()
                                                    LastValue = ""
                                                    ' Puts the outer index on the comma after the
                                                    ' closing quote. The outer For then steps past it,
                                                    ' so that comma does not end another field.
                                                    Lineindex = QuoteIndex + 1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                        If SkipNext Then
                                            SkipNext = False
                                            Continue For
                                        End If
                                        LastValue = LastValue & fieeldata.Chars(QuoteIndex)
                                        If fieeldata.Chars(QuoteIndex) = """" _
                                And fieeldata.Chars(QuoteIndex + 1) = """" Then
                                            SkipNext = True

                                        End If
                                    Next
                                    If QuoteIndex = NumberOfFixedFields - 1 Then Lineindex = QuoteIndex
                                End If
                            End If
                        Else
                            ' Outside quoted fields, a quote next to a comma, or at the first or
                            ' last character of the line, is dropped; every other character is
                            ' kept.
                            If Lineindex > 0 And Lineindex < NumberOfFixedFields - 1 Then


                                If (fieeldata.Chars(Lineindex - 1) = "," _
                                Or fieeldata.Chars(Lineindex + 1) = ",") _
                                Then
                                    Select Case fieeldata.Chars(Lineindex)
                                        Case """"

                                        Case Else
                                            LastValue = LastValue & fieeldata.Chars(Lineindex)
                                    End Select
                                Else
                                    LastValue = LastValue & fieeldata.Chars(Lineindex)

                                End If

                            Else
                                Select Case fieeldata.Chars(Lineindex)
                                    Case """"

                                    Case Else
                                        LastValue = LastValue & fieeldata.Chars(Lineindex)
                                End Select
                            End If
                        End If
                    Next
                    ' Adds the text after the last comma as the final field. A line ending in a
                    ' comma therefore has no empty trailing field.
                    If LastValue.Length > 0 Then
                        ReDim Preserve Parameters(Parameters.GetLength(0))
                        Parameters(Parameters.GetLength(0) - 1) = LastValue.Trim()
                        LastValue = ""
                    End If

                    ' A line whose field count differs from the header's is skipped without a
                    ' message. Any quote still left in the node or tag text, including one kept
                    ' from a doubled pair, is removed.
                    If Parameters.GetLength(0) = KeySplit.GetLength(0) Then
                        Dim NetworkNode As String = Parameters(NetworkNodeFieldSpot).Replace("""", "").Trim()
                        Dim TagName As String = Parameters(TagFieldSpot).Replace("""", "").Trim()
                        Dim TagStatusArrayList As ArrayList
                        If Not TagStatusHashTable2.Contains(NetworkNode) Then
                            TagStatusArrayList = New ArrayList()
                            TagStatusHashTable2.Add(NetworkNode, TagStatusArrayList)
                        Else
                            TagStatusArrayList = TagStatusHashTable2.Item(NetworkNode)

                        End If
                        ' The node text from the file is used as-is as the node key, so it may
                        ' contain the "._LDC_." form written by Save_Click.
                        Dim TagStatus As New TagStatus(NetworkNode, TagName)


                        TagStatusArrayList.Add(TagStatus)
                    End If
                Next

            End If
            ' The old list is cleared only after every line has parsed, so a parse exception
            ' leaves the current watch untouched.
            SyncLock m_NetworkNodes.SyncRoot
                SyncLock m_TagItemsHashtable.SyncRoot
                    m_NetworkNodes.Clear()
                    m_TagItemsHashtable.Clear()
                    TagColection.Clear()
                End SyncLock
            End SyncLock


            ' Since m_NetworkNodes was just cleared, each distinct node text in the file gets a
            ' new client, with all of its tags sent in one AddSourceTags call.
            If TagStatusHashTable2.Count > 0 Then


                SyncLock m_TagItemsHashtable.SyncRoot
                    SyncLock m_NetworkNodes.SyncRoot
                        For Each N As DictionaryEntry In TagStatusHashTable2
                            Dim NetworkNode As String = CType(N.Key, String)
                            Dim NetworkNodeClient As ClassClientNetworkNode
                            If m_NetworkNodes.Contains(NetworkNode) Then
                                NetworkNodeClient = m_NetworkNodes(NetworkNode)
                            Else
                                Dim NetworkNode2 As String = ""
                                Dim RemoteSCADA As String = ""
                                ' Example: "localhost._LDC_.hostA" has the marker at index 9, so
                                ' Remove(9) gives "localhost", and Remove(0, 16) skips the
                                ' 7-character marker to give "hostA".
                                If NetworkNode.Contains("._LDC_.") Then
                                    Dim index = NetworkNode.IndexOf("._LDC_.")
                                    NetworkNode2 = NetworkNode.Remove(index)
                                    RemoteSCADA = NetworkNode.Remove(0, index + 7)

                                Else
                                    NetworkNode2 = NetworkNode
                                End If
                                ' Uses LastUsedTCPPort when it converts to an integer and 58727
                                ' otherwise. The backup port here is always 58737.
                                Dim TCPPort As Int32 = 58727
                                Try
                                    TCPPort = System.Convert.ToInt32(ModuleNetworkConnect.LastUsedTCPPort)
                                Catch ex As Exception

                                End Try
                                NetworkNodeClient = New ClassClientNetworkNode(NetworkNode2, RemoteSCADA, TCPPort, 58737)
                                m_NetworkNodes.Add(N.Key, NetworkNodeClient)
                            End If
                            Dim TagNameStrings As ArrayList
                            Dim TagNames2 As New ArrayList
                            TagNameStrings = CType(N.Value, ArrayList)
                            For Each TagStatus2 As TagStatus In TagNameStrings
                                ' A node and tag pair that appears more than once in the file is
                                ' added only once.
                                If Not m_TagItemsHashtable.Contains(NetworkNode & "_Tag_" & TagStatus2.TagName) Then
                                    m_TagItemsHashtable.Add(NetworkNode & "_Tag_" & TagStatus2.TagName, TagStatus2)
                                    TagNames2.Add(TagStatus2.TagName)
                                    TagColection.Add(TagStatus2)
                                End If
                            Next
                            If TagNames2.Count > 0 Then
                                NetworkNodeClient.AddSourceTags(TagNames2.ToArray(GetType(String)))
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When the cache is empty, fetches the full tag list for the last node and host and caches the
    ''' names that follow "Success", refreshing the version first if FENREVELVersion is below 1. It
    ''' then filters the cache by the search text, shows FormTagNames, and adds the chosen names to
    ''' the watch under the last node key. Names are used as returned, with none of the group
    ''' prefixing that AddToWatch does.
    ''' </summary>
    Private Sub SearchTag(sender As Object, e As RoutedEventArgs)
        ' Both the search text and each candidate are lowercased, so matching is case-insensitive;
        ' "*" or an empty box lists every name.
        Dim SearchText As String = txtBoxSearchTag.Text.ToLower
        If m_AllTagsFromService.Count < 1 Then
            ' The proxy is Nothing after a GetGroupTags failure, and a version below 1 means none
            ' has been learnt or it was reset to 0.
            If m_OPCWCF Is Nothing OrElse m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 1 Then
                MessageBox.Show(ModuleNetworkConnect.OEM_Engine_Service & " is offline.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If


            Dim ResultsErrors As String = ""
            ' Used as transport credentials for SecureFENREVELProtobuf. The values inside the
            ' packet come from UserAndPassword below.
            Dim userandpasword As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_LastNetworkNode)
            ' Sent as the string values of the request. The older format at 141 or more also
            ' passes it.
            Dim GetTagsString() As String = {"Tag"}
            Dim AllTagNames() As String
            Try
                ' The version is requested only when FENREVELVersion is below 1.
                If m_OPCWCF.FENREVELVersion < 1 Then
                    Dim NeedToRetry3 As Boolean = False
                    Try
                        'Protobuf
                        Dim PacketStream As New IO.MemoryStream
                        Dim p_FENREVELPacket As New FENREVELPacket
                        If m_LastRemoteSCADAHost <> "" Then
                            p_FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            p_FENREVELPacket.LDCMode = FENREVELPacket.enumLDCMode.User
                            p_FENREVELPacket.LDCHost = m_LastRemoteSCADAHost
                        Else
                            p_FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        p_FENREVELPacket.CommandNumber = FENREVELPacketNumbers.GetVersionInRuntimeAndLicenseString
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(PacketStream, p_FENREVELPacket)
                        Dim SendPacketBuffer() As Byte = PacketStream.ToArray
                        Dim ReceivePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendPacketBuffer, userandpasword.User, userandpasword.PasswordEncrypted, m_LastRemoteSCADAHost <> "")
                        Dim Version_Runtime_License2 = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New IO.MemoryStream(ReceivePacket))
                        If Version_Runtime_License2.Version < 1 Then
                            NeedToRetry3 = True
                        Else
                            Dim Version_Runtime_License_String As String = Version_Runtime_License2.Runtime
                            ' Only the base version is kept from the reply; the runtime string is
                            ' not stored.
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = Version_Runtime_License2.Version
                        End If
                    Catch ex As Exception
                        NeedToRetry3 = True

                    End Try
                    ' Same object-array version query and reply handling as the fallback in
                    ' GetGroupTags.
                    If NeedToRetry3 Then
                        Dim Parameters3() As Object
                        If m_LastRemoteSCADAHost <> "" Then
                            Parameters3 = New Object() {2, 1, m_LastRemoteSCADAHost, "", "GetVersionInRuntimeAndLicenseString", New Object() {1}}
                        Else
                            Parameters3 = New Object() {1, "GetVersionInRuntimeAndLicenseString", New Object() {1}}
                        End If
                        Dim ArrayReturned() As Object
                        ArrayReturned = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Parameters3)))
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = ArrayReturned(0)
                        Dim WelreZoNewerThan149 As Boolean = CType(ArrayReturned(1), Boolean)
                    End If
                End If

                Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_LastNetworkNode, m_LastRemoteSCADAHost)
                ' Same rules as GetGroupTags: protobuf only when both versions are 300 or more,
                ' and credential fields chosen by the 311 threshold and the remote host.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_LastSelectedWelreZoVersion >= 300 Then

                    'Protobuf
                    Dim p_Ver_User_Pass_Strings As New Ver_User_Pass_Strings
                    p_Ver_User_Pass_Strings.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        p_Ver_User_Pass_Strings.UserName = UserAndPassword.User
                        p_Ver_User_Pass_Strings.EncryptedPassword = UserAndPassword.PasswordEncrypted
                    Else
                        If m_LastRemoteSCADAHost <> "" Then
                            p_Ver_User_Pass_Strings.UserName = ""
                            p_Ver_User_Pass_Strings.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                    End If

                    p_Ver_User_Pass_Strings.StringValues = GetTagsString
                    Dim StreamDataPacket As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(StreamDataPacket, p_Ver_User_Pass_Strings)
                    Dim SendPacketBuffer() As Byte = StreamDataPacket.ToArray

                    'Protobuf
                    Dim PacketStream As New IO.MemoryStream
                    Dim p_FENREVELPacket As New FENREVELPacket
                    If m_LastRemoteSCADAHost <> "" Then
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        p_FENREVELPacket.LDCMode = FENREVELPacket.enumLDCMode.User
                        p_FENREVELPacket.LDCHost = m_LastRemoteSCADAHost
                    Else
                        p_FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    p_FENREVELPacket.CommandNumber = FENREVELPacketNumbers.SecureGetCSVTagStrings
                    ' The Ver_User_Pass_Strings bytes ride inside the outer packet under the
                    ' SecureGetCSVTagStrings command.
                    p_FENREVELPacket.DataAsBytes = SendPacketBuffer
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(PacketStream, p_FENREVELPacket)
                    Dim SendPacketBuffer2() As Byte = PacketStream.ToArray
                    Dim ReceivePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendPacketBuffer2, userandpasword.User, userandpasword.PasswordEncrypted, m_LastRemoteSCADAHost <> "")

                    ' At 311 or more the reply is unpacked as in GetGroupTags. If unpacking fails,
                    ' ResultsErrors is set, deserialisation is skipped, AllTagNames stays Nothing
                    ' and the error message is shown.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim SecurityAccess As String = ""
                        If m_LastRemoteSCADAHost <> "" Then
                            SecurityAccess = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        Else
                            SecurityAccess = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            ReceivePacket = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), SecurityAccess, ReceivePacket)
                        Catch ex As Exception
                            ResultsErrors = "Newtork Error"

                        End Try
                    End If

                    If ResultsErrors = "" Then AllTagNames = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(ReceivePacket))
                Else


                    ' At 141 or more the args are {2, user, password, GetTagsString}; below 141
                    ' they are {1, user, password}. Each is wrapped with the remote-host prefix
                    ' when a host is set.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                        If m_LastRemoteSCADAHost <> "" Then
                            AllTagNames = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {2, 1, m_LastRemoteSCADAHost, "", "SecureGetCSVTagStrings",
                         ({2, UserAndPassword.User, UserAndPassword.PasswordEncrypted, GetTagsString})})))
                        Else
                            AllTagNames = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {1, "SecureGetCSVTagStrings",
                         ({2, UserAndPassword.User, UserAndPassword.PasswordEncrypted, GetTagsString})})))
                        End If
                    Else
                        If m_LastRemoteSCADAHost <> "" Then
                            AllTagNames = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {2, 1, m_LastRemoteSCADAHost, "", "SecureGetCSVTagStrings",
                         ({1, UserAndPassword.User, UserAndPassword.PasswordEncrypted})})))
                        Else
                            AllTagNames = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                        {1, "SecureGetCSVTagStrings",
                         ({1, UserAndPassword.User, UserAndPassword.PasswordEncrypted})})))
                        End If

                    End If

                End If
            Catch ex As Exception
                ' Unlike GetGroupTags, a failure here leaves the proxy and the versions as they
                ' were. It only records the message and empties the cache.
                ResultsErrors = ex.Message

                SyncLock m_AllTagsFromService.SyncRoot
                    m_AllTagsFromService.Clear()
                End SyncLock
            End Try

            ' The cache stays empty after a failed fetch, so the next search requests the list
            ' again.
            If AllTagNames Is Nothing Then
                If ResultsErrors <> "" Then
                    MessageBox.Show("Tag names could not be obtained." & vbCrLf & "Exception: " & ResultsErrors, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    MessageBox.Show("Tag names could not be obtained." & vbCrLf & "Error", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Return
            End If
            ' Example: {"Success", "A", "B"} caches "A" and "B". Any other first element shows
            ' element 1 as the error.
            If AllTagNames(0) = "Success" Then
                SyncLock m_AllTagsFromService.SyncRoot
                    For X = 1 To AllTagNames.GetLength(0) - 1
                        m_AllTagsFromService.Add(AllTagNames(X))
                    Next

                End SyncLock
            Else
                Dim ResultTagString As String = AllTagNames(1)
                MessageBox.Show(ResultTagString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
        End If
        ' Reached when the reply held only "Success". The cache stays empty, so the next search
        ' fetches again.
        If m_AllTagsFromService.Count < 1 Then
            MessageBox.Show("There are no tags to find.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim s1 As New ArrayList
        SyncLock m_AllTagsFromService.SyncRoot
            For Each AllTags In m_AllTagsFromService

                Dim TAgNameString As String = AllTags
                If SearchText = "*" Or SearchText = "" Then
                    s1.Add(TAgNameString)
                Else
                    If TAgNameString.ToLower.Contains(SearchText) Then
                        s1.Add(TAgNameString)
                    End If
                End If
            Next
        End SyncLock
        ' Extended selection lets the user pick several names. If treats a Nothing dialog result
        ' as False.
        Dim FormTagNamesDialog As New FormTagNames(s1)
        FormTagNamesDialog.AlarmNodesListView.SelectionMode = SelectionMode.Extended
        If FormTagNamesDialog.ShowDialog() Then
            Dim TagNames As New ArrayList
            For Each SelectedTag In FormTagNamesDialog.AlarmNodesListView.SelectedItems
                TagNames.Add(SelectedTag.ToString)
            Next
            ' Builds the node key the same way as AddToWatch. A missing client is created with the
            ' last ports recorded by AddToWatch.
            Dim NetworkNode As String = m_LastNetworkNode
            If m_LastRemoteSCADAHost <> "" Then NetworkNode = NetworkNode & "._LDC_." & m_LastRemoteSCADAHost
            SyncLock m_NetworkNodes.SyncRoot
                Dim NetworkNodeClient As ClassClientNetworkNode
                If m_NetworkNodes.Contains(NetworkNode) Then
                    NetworkNodeClient = m_NetworkNodes.Item(NetworkNode)
                Else
                    NetworkNodeClient = New ClassClientNetworkNode(m_LastNetworkNode, m_LastRemoteSCADAHost, m_LastSelectedTCPPort, m_LastSelectedBackupPort)
                    m_NetworkNodes.Add(NetworkNode, NetworkNodeClient)
                End If
                ' Only names not already watched under this key are added and sent to the client.
                Dim AllTasgAdded As New ArrayList
                SyncLock m_TagItemsHashtable.SyncRoot
                    For m = 0 To TagNames.Count - 1
                        Dim SelectedTag As String = TagNames(m)
                        Dim j As String = NetworkNode & "_Tag_" & SelectedTag
                        If Not m_TagItemsHashtable.Contains(j) Then
                            Dim Tag As New TagStatus(NetworkNode, SelectedTag)
                            AllTasgAdded.Add(SelectedTag)
                            TagColection.Add(Tag)
                            m_TagItemsHashtable.Add(j, Tag)
                        End If
                    Next
                End SyncLock
                If AllTasgAdded.Count > 0 Then
                    NetworkNodeClient.AddSourceTags(AllTasgAdded.ToArray(GetType(String)))
                End If
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Writes the header "NetworkNode,Tag" followed by one line per grid row, in grid order, with
    ''' both fields quoted by FullConvertForExcelForceString. The node column holds the full node
    ''' key including any "._LDC_." part, which Open_Click splits again. Any exception closes the
    ''' writer if one was opened and reports that the export was aborted.
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            Dim SaveDialog As New SaveFileDialog()
            SaveDialog.FileName = ""
            SaveDialog.Filter = "CSV Files | *.csv"
            SaveDialog.FileName = ""
            If SaveDialog.ShowDialog() Then
                If SaveDialog.FileName = "" Then
                    MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                Else
                    Dim ExportFilename As String = SaveDialog.FileName
                    Dim textWriter = "NetworkNode,Tag"
                    sw = New System.IO.StreamWriter(ExportFilename)
                    sw.WriteLine(textWriter)
                    For Each Tag As TagStatus In TagColection
                        Dim FieldData As String = FullConvertForExcelForceString(Tag.NetworkNode) & "," & FullConvertForExcelForceString(Tag.TagName)
                        sw.WriteLine(FieldData)
                    Next
                    sw.Close()
                End If
            End If

        Catch ex As Exception

            Try
                sw.Close()
            Catch ex2 As Exception

            End Try
            MessageBox.Show("One Or More Of the rows did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Wraps the text in quotes and doubles any quotes inside it, so ab"c becomes "ab""c". Nothing
    ''' is returned unchanged, and the &amp; in Save_Click turns it into an empty field.
    ''' </summary>
    Private Function FullConvertForExcelForceString(StringToConvert As String) As String
        If StringToConvert Is Nothing Then Return StringToConvert

        Return """" & StringToConvert.Replace("""", """""") & """"


    End Function

    ''' <summary>
    ''' Stops the UI timer first so that no Tick polls during shutdown. Then each client's
    ''' ProcessValuesTimer is given Infinite due time and period, which stops it from firing again.
    ''' The clients remain in m_NetworkNodes.
    ''' </summary>
    Private Sub WindowWatch_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        m_UpdateValueTimer.Enabled = False
        SyncLock m_NetworkNodes.SyncRoot
            For Each NetworkNodeClient As ClassClientNetworkNode In m_NetworkNodes.Values
                NetworkNodeClient.ProcessValuesTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Delete is enabled only while at least one row is selected.
    ''' </summary>
    Private Sub QuickWatch_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles QuickWatch.SelectionChanged
        If QuickWatch.SelectedItem Is Nothing Then
            btnDelete.IsEnabled = False
        Else
            btnDelete.IsEnabled = True
        End If
    End Sub
End Class
