' Fills the tag browser tree with one level of groups and tags fetched from the selected server.
' On a first call it builds the root item; otherwise it replaces the children of a given group
' item. The method checks the connection, then asks the server for its version, runtime state and
' license. That version selects the request format: newer protobuf commands wrapped in a
' FENREVELPacket, an older protobuf form, or object arrays converted by ClassByteConvert. Group
' and tag replies become Labels, TreeViewItems and ContentControls whose Tag holds a path, and
' each is registered in m_TagTreeViewItems under that path. Fetch errors are collected into one
' message shown at the end, while transport exceptions call SetAsOffline.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class PropertyForm
    Inherits Control


    ''' <summary>
    ''' Loads the direct children of ReferenceGroup into RootNode, or builds the root item when
    ''' RootNode is Nothing and the tree is empty; an empty ReferenceGroup means the top level.
    ''' RootNode is ByRef, so a caller that passed Nothing gets back the root item that was created
    ''' or taken from TV.Items(0). The method returns early with a dialog when the service check
    ''' fails or the version exchange throws. After that point failures do not stop it: they only
    ''' add to Errormessage or call SetAsOffline.
    ''' </summary>
    Private Sub ShowGroupTags(Optional ReferenceGroup As String = "", Optional ByRef RootNode As TreeViewItem = Nothing)

        ' The connection check comes before any tree change, so when it fails the tree is
        ' untouched and the user sees only the connection error dialog centred on the main window.
        If GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") = False Then
            Dim WinData As New FormServiceConnectError
            WinData.Owner = parentMainWindow
            WinData.WindowStartupLocation = WindowStartupLocation.CenterOwner
            WinData.ShowDialog()
            Exit Sub
        End If

        ' The server expects paths relative to the root group, so the leading root prefix is
        ' removed. If m_RootNameGroup were "Root", "Root.Line1.Pumps" becomes "Line1.Pumps".
        If ReferenceGroup.StartsWith(m_RootNameGroup & ".", StringComparison.Ordinal) Then ReferenceGroup = ReferenceGroup.Substring(m_RootNameGroup.Length + 1)

        Dim ListTags() As String
        Dim resultTags As Get_GroupNQsResult
        Dim Groups() As String
        Dim Numberbadtags As Integer
        Dim Errormessage As String
        ' SubGroupsDone becomes True only on a top-level load, and later decides whether the root
        ' item is selected and scrolled into view.
        Dim SubGroupsDone As Boolean
        Dim Runtime As Boolean


        Try
            ' The network credentials authenticate each transport call; the per-host user
            ' credentials fetched later travel inside the commands themselves.
            Dim clientuserandpass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' needoldrequest is set True whenever the protobuf query cannot be used or gives no
            ' usable answer, and in that case one of the object-array requests below runs.
            Dim needoldrequest As Boolean = False
            ' The protobuf query is tried only when the version held from before this request is
            ' at least 300 and the transport reports protobuf support.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                Try
                    Dim ms As New MemoryStream()
                    Dim com As New FENREVELPacket
                    ' A non-empty m_RemoteSCADAHostNameSelected routes the packet through the
                    ' remote host plugin as a remote request to that host; otherwise it goes to
                    ' the main plugin. Every packet built in this method repeats this same header
                    ' choice.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        com.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        com.LDCMode = LDC_Handling_Modes.Remote_Request
                        com.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        com.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    com.CommandNumber = CommandsFromConfigToRuntime.GetVersionInRuntimeAndLicenseString
                    ProtoBuf.Serializer.Serialize(ms, com)
                    Dim commandBytes() As Byte = ms.ToArray
                    ' The final argument tells the transport whether the request targets a remote
                    ' host.
                    Dim data() As Byte = m_OPCWCF.SecureFENREVELProtobuf(commandBytes, clientuserandpass.User, clientuserandpass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim resultVersionRuntimeAndLicense As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New MemoryStream(data))
                    ' A reply whose Version is below 1 is treated as unusable, and the older
                    ' request is made instead. On this protobuf path
                    ' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA is left unchanged.
                    If resultVersionRuntimeAndLicense.Version < 1 Then
                        needoldrequest = True
                    Else
                        Runtime = resultVersionRuntimeAndLicense.Runtime
                        Dim Licensestring As String = resultVersionRuntimeAndLicense.LicenseString
                    End If
                Catch ex As Exception
                    ' Any failure to build, send or decode the protobuf query also falls back to
                    ' the older request. The outer Catch therefore fires only if that older
                    ' request fails too.
                    needoldrequest = True
                End Try
            Else
                ' Servers below version 300, or transports without protobuf, go straight to the
                ' older request.
                needoldrequest = True
            End If

            If needoldrequest Then

                If m_RemoteSCADAHostNameSelected <> "" Then
                    ' Remote layout: 2 and 1, the host name, an empty string, then the command
                    ' name and its argument array. Either layout is expected to return an object
                    ' array holding the version, the runtime flag and the license string, in that
                    ' order.
                    Dim Data2Send() As Object = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersionInRuntimeAndLicenseString", New Object() {1}}

                    Dim result() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = result(0)
                    Runtime = result(1)
                    Dim Licensestring As String = result(2)
                Else
                    Dim Data2Send() As Object = {1, "GetVersionInRuntimeAndLicenseString", New Object() {1}}

                    Dim result() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                    ' Only a local server also updates m_LastSelectedWelreZoVersion. A remote
                    ' reply updates only the combined version field that the checks below use.
                    m_LastSelectedWelreZoVersion = result(0)
                    m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersion
                    Runtime = result(1)
                    Dim Licensestring As String = result(2)
                End If
            End If

            ' RuntimeStatus is set before any tree work, so it reflects this server even if the
            ' later fetches fail.
            Me.RuntimeStatus = Runtime
        Catch
            ' A failure anywhere in the version exchange, including the older request, marks the
            ' form offline and returns before the tree is changed.
            SetAsOffline()
            Dim WinData As New FormServiceConnectError
            WinData.Owner = parentMainWindow
            WinData.WindowStartupLocation = WindowStartupLocation.CenterOwner
            WinData.ShowDialog()
            Exit Sub
        End Try


        ' Errormessage collects the group and tag errors so that one message box can report both
        ' at the end.
        Errormessage = ""
        SubGroupsDone = False
        ' First load: the root item is built here. Its header Label shows the fixed text "Tags",
        ' while its tooltip and the item's Tag hold m_RootNameGroup, which later checks compare
        ' against to recognise the root.
        If RootNode Is Nothing And TV.Items.Count = 0 Then

            Dim ContentCTL As New System.Windows.Controls.Label


            If DarkTheme = True Then
                ContentCTL.Style = Me.FindResource("LabelStyleDarkRoot")
            Else
                ContentCTL.Style = Me.FindResource("LabelStyleLightRoot")
            End If

            ContentCTL.Content = "Tags"
            ContentCTL.Tag = "Tags"


            ContentCTL.ContextMenu = RootGroupContextMenu

            RootNode = New TreeViewItem
            RootNode.Margin = New Thickness(0, 0, 0, 0)
            RootNode.Header = ContentCTL

            ContentCTL.ToolTip = m_RootNameGroup
            RootNode.Header = ContentCTL

            RootNode.Tag = m_RootNameGroup
            TV.Items.Add(RootNode)

            ' The lookup table starts over with only the root entry, so it holds just the items of
            ' the tree being built.
            m_TagTreeViewItems.Clear()
            m_TagTreeViewItems.Add(m_RootNameGroup, RootNode)

        Else
            ' A reload without an explicit node refreshes the top of the existing tree, which is
            ' its first item.
            If RootNode Is Nothing Then
                RootNode = TV.Items(0)
            End If

            ' Lookup entries of the old children are removed before the children are cleared, so
            ' the table does not keep detached items. This runs whenever the node has children.
            If RootNode.Items.Count > 0 Then
                For Each TVLast In RootNode.Items
                    ' A placeholder child has no Tag, and in Visual Basic Nothing compares equal
                    ' to an empty string, so placeholders are skipped rather than used as keys.
                    If TVLast.Tag <> "" Then
                        m_TagTreeViewItems.Remove(CType(TVLast.Tag, String))
                    End If

                Next
            End If
            ' Clearing also removes the empty placeholder item that group items created by this
            ' method carry.
            RootNode.Items.Clear()

        End If

        ' A version below 1 skips both fetches and all display code. The node stays empty and no
        ' error is shown.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 1 Then
            Dim ListSubGroups() As String = {}
            Dim ListTagNames() As String = {}
            Dim _SecureGetGroupNames As Boolean = False
            ' Group names are fetched only from servers at version 128 or later; below that
            ' ListSubGroups stays empty. Three thresholds apply below: 305 for the newest protobuf
            ' commands, 300 for the older protobuf ones, and 311 for the changed credential
            ' handling. For example, a server at 310 with protobuf gets the newest commands with a
            ' plain user name and encrypted password.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                ' currentuserandpass are the user credentials for the selected node and remote
                ' host and go inside the command; the network pair authenticates the transport
                ' call.
                Dim currentuserandpass = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim networkuserandpass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 305 And m_OPCWCF.UseProtobuf() Then

                        Dim ms0 As New MemoryStream()
                        Dim command0 As New Get_Group_Names
                        ' Version 3 of the group request is read back as a Get_GroupNQsResult,
                        ' which carries quality and a bad-tag count for each group instead of a
                        ' bare name list.
                        command0.Version = 3


                        ' From 311 on, a remote host gets an empty user name and a
                        ' ComputeABAsString value in the password field. A local server at 311 or
                        ' later gets neither field set. Below 311 the user name and encrypted
                        ' password are sent as they are.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            command0.UserName = currentuserandpass.User
                            command0.EncryptedPassword = currentuserandpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                command0.UserName = ""
                                command0.EncryptedPassword = ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted)
                            End If
                        End If


                        command0.ReferenceGroup = ReferenceGroup
                        ' BrowseType carries this form's m_GUID, the same value the tag request
                        ' below sends as ClientID.
                        command0.BrowseType = m_GUID

                        ProtoBuf.Serializer.Serialize(ms0, command0)
                        Dim commandBytes0() As Byte = ms0.ToArray

                        Dim ms As New MemoryStream()
                        Dim com As New FENREVELPacket

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            com.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            com.LDCMode = LDC_Handling_Modes.Remote_Request
                            com.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            com.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If


                        ' Command 76 serves both group requests. The code expects a
                        ' Get_GroupNQsResult back for inner Version 3, and a string array for
                        ' Version 1.
                        com.CommandNumber = 76
                        ' The inner command is serialized on its own and then carried as the
                        ' packet's DataAsBytes payload, so the packet is serialized a second time
                        ' around it.
                        com.DataAsBytes = commandBytes0
                        ProtoBuf.Serializer.Serialize(ms, com)
                        Dim commandBytes() As Byte = ms.ToArray
                        Dim data() As Byte = m_OPCWCF.SecureFENREVELProtobuf(commandBytes, networkuserandpass.User, networkuserandpass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        resultTags = ProtoBuf.Serializer.Deserialize(Of Get_GroupNQsResult)(New MemoryStream(data))
                        ' This flag selects the GroupNQ display path later. The string-array
                        ' parsing below is not reached on this path because it sits in the Else
                        ' branch.
                        _SecureGetGroupNames = True
                    Else

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                            Dim ms0 As New MemoryStream()
                            Dim command0 As New Get_Group_Names
                            command0.Version = 1


                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                command0.UserName = currentuserandpass.User
                                command0.EncryptedPassword = currentuserandpass.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    command0.UserName = ""
                                    command0.EncryptedPassword = ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted)
                                End If
                            End If


                            command0.ReferenceGroup = ReferenceGroup
                            ProtoBuf.Serializer.Serialize(ms0, command0)
                            Dim commandBytes0() As Byte = ms0.ToArray

                            Dim ms As New MemoryStream()
                            Dim com As New FENREVELPacket

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                com.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                com.LDCMode = LDC_Handling_Modes.Remote_Request
                                com.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                com.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If


                            com.CommandNumber = 76
                            com.DataAsBytes = commandBytes0
                            ProtoBuf.Serializer.Serialize(ms, com)
                            Dim commandBytes() As Byte = ms.ToArray
                            Dim data() As Byte = m_OPCWCF.SecureFENREVELProtobuf(commandBytes, networkuserandpass.User, networkuserandpass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' The older protobuf reply follows the same string-array convention as
                            ' the object-array call: a status word first, then either names or an
                            ' error text.
                            Groups = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(data))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Data2Send() As Object = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetGroupNames", New Object() {1, currentuserandpass.User, currentuserandpass.PasswordEncrypted, ReferenceGroup}}

                                Groups = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                            Else
                                Dim Data2Send() As Object = {1, "SecureGetGroupNames", New Object() {1, currentuserandpass.User, currentuserandpass.PasswordEncrypted, ReferenceGroup}}

                                Groups = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                            End If

                        End If

                        ' Reply convention: element 0 is "Success" followed by the names, or any
                        ' other status followed by an error text in element 1. For {"Success",
                        ' "Line1", "Line2"}, ListSubGroups becomes {"Line1", "Line2"}. For a lone
                        ' {"Success"}, the ReDim to upper bound -1 gives an empty array.
                        If Groups Is Nothing Then
                            Errormessage = Errormessage & "Cannot obtain Group Names" & vbNewLine

                        ElseIf Groups(0) = "Success" Then
                            ReDim ListSubGroups(Groups.GetLength(0) - 2)

                            For i As Integer = 1 To Groups.GetLength(0) - 1
                                ListSubGroups(i - 1) = Groups(i)
                            Next
                        Else
                            Errormessage = Errormessage & Groups(1) & vbNewLine
                        End If


                    End If
                Catch ex As Exception
                    ' An exception here marks the form offline but does not return. The tag fetch
                    ' below is still attempted, and the tree is laid out with whatever was
                    ' gathered.
                    SetAsOffline()
                End Try
            End If

            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim currentuserandpass As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Dim networkuserandpass As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                Try

                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 305 And m_OPCWCF.UseProtobuf() Then
                        Dim ms0 As New MemoryStream()
                        Dim command0 As New Get_TagNQs
                        ' Get_TagNQs replies with TagNQ records that carry a short name, a full
                        ' name and a quality. Tag items can then be coloured and keyed by the
                        ' server's full name without rebuilding the path.
                        command0.Version = 1

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            command0.UserName = currentuserandpass.User
                            command0.EncryptedPassword = currentuserandpass.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                command0.UserName = ""
                                command0.EncryptedPassword = ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted)
                            End If
                        End If

                        command0.ReferenceGroup = ReferenceGroup
                        command0.ClientID = m_GUID
                        ProtoBuf.Serializer.Serialize(ms0, command0)
                        Dim commandBytes0() As Byte = ms0.ToArray

                        Dim ms As New MemoryStream()
                        Dim com As New FENREVELPacket

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            com.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            com.LDCMode = LDC_Handling_Modes.Remote_Request
                            com.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            com.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        ' Command 400 carries the tag request with quality; the older protobuf tag
                        ' request uses the named SecureGetTagNames number instead.
                        com.CommandNumber = 400
                        com.DataAsBytes = commandBytes0
                        ProtoBuf.Serializer.Serialize(ms, com)
                        Dim commandBytes() As Byte = ms.ToArray
                        Dim data() As Byte = m_OPCWCF.SecureFENREVELProtobuf(commandBytes, networkuserandpass.User, networkuserandpass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim Result As Get_TagNQsResult = ProtoBuf.Serializer.Deserialize(Of Get_TagNQsResult)(New MemoryStream(data))
                        ' A failed reply adds a header line and the server's ErrorString to
                        ' Errormessage. A successful reply with no TagNQs adds no items and no
                        ' error.
                        If Result.Success = False Then
                            Errormessage = Errormessage & "Cannot obtain Tag Names" & vbNewLine & Result.ErrorString
                        ElseIf Result.TagNQs IsNot Nothing Then
                            For Each Tag As TagNQ In Result.TagNQs
                                Dim TagtoAdd As New System.Windows.Controls.ContentControl
                                TagtoAdd.Style = Me.FindResource("TVTagNotSelected")

                                If DarkTheme = True Then
                                    ' Bad quality is shown in red in both themes; good tags use
                                    ' the theme's normal text colour.
                                    If Tag.Quality = True Then
                                        TagtoAdd.Foreground = New SolidColorBrush(Colors.White)
                                    Else
                                        TagtoAdd.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                Else
                                    If Tag.Quality = True Then
                                        TagtoAdd.Foreground = New SolidColorBrush(Colors.Black)
                                    Else
                                        TagtoAdd.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                End If

                                TagtoAdd.Height = 26
                                TagtoAdd.Content = Tag.ShortName
                                TagtoAdd.ContextMenu = TagContextMenu
                                ' The server's FullName serves as both the item's Tag and its
                                ' lookup key. An existing key is overwritten, so if a tag is
                                ' listed twice both controls appear in the tree but only the later
                                ' one stays in the table.
                                TagtoAdd.Tag = Tag.FullName
                                If m_TagTreeViewItems.ContainsKey(Tag.FullName) = False Then
                                    m_TagTreeViewItems.Add(Tag.FullName, TagtoAdd)
                                Else
                                    m_TagTreeViewItems(Tag.FullName) = TagtoAdd
                                End If

                                If RootNode Is Nothing Then
                                    TV.Items.Add(TagtoAdd)
                                Else
                                    RootNode.Items.Add(TagtoAdd)
                                End If

                            Next
                        End If
                    Else

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                            Dim ms0 As New MemoryStream()
                            Dim command0 As New Get_Tag_Names
                            command0.Version = 1


                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                command0.UserName = currentuserandpass.User
                                command0.EncryptedPassword = currentuserandpass.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    command0.UserName = ""
                                    command0.EncryptedPassword = ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted)
                                End If
                            End If

                            command0.ReferenceGroup = ReferenceGroup
                            ProtoBuf.Serializer.Serialize(ms0, command0)
                            Dim commandBytes0() As Byte = ms0.ToArray

                            Dim ms As New MemoryStream()
                            Dim com As New FENREVELPacket

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                com.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                com.LDCMode = LDC_Handling_Modes.Remote_Request
                                com.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                com.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            com.CommandNumber = FENREVELPacketNumbers.SecureGetTagNames
                            com.DataAsBytes = commandBytes0
                            ProtoBuf.Serializer.Serialize(ms, com)
                            Dim commandBytes() As Byte = ms.ToArray
                            Dim data() As Byte = m_OPCWCF.SecureFENREVELProtobuf(commandBytes, networkuserandpass.User, networkuserandpass.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim NoDecrypt As Boolean = False

                            ' From 311 on, the older protobuf tag reply must go through
                            ' ConfigUnPack before it can be read as a string array. The first key
                            ' comes from ComputeABAsString over the user credentials. The instance
                            ' id is that same value for a remote host, and the transport's
                            ' BaseInstanceID for a local server.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim instanceid As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    instanceid = ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted)
                                Else
                                    instanceid = m_OPCWCF.BaseInstanceID
                                End If

                                Try
                                    data = ConfigUnPack(ComputeABAsString(currentuserandpass.User, currentuserandpass.PasswordEncrypted), instanceid, data)
                                Catch ex As Exception
                                    ' If unpacking throws, the reply is replaced by an error pair
                                    ' in the usual status convention. The parsing below then
                                    ' reports "Invalid security access." instead of deserializing
                                    ' the raw bytes.
                                    ListTags = {"Error", "Invalid security access."}
                                    NoDecrypt = True

                                End Try
                            End If
                            ' NoDecrypt keeps that error pair from being overwritten; below 311
                            ' the data is deserialized directly.
                            If NoDecrypt = False Then ListTags = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(data))
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Dim Data2Send() As Object = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetTagNames", New Object() {1, currentuserandpass.User, currentuserandpass.PasswordEncrypted, ReferenceGroup}}

                                ListTags = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                            Else
                                Dim Data2Send() As Object = {1, "SecureGetTagNames", New Object() {1, currentuserandpass.User, currentuserandpass.PasswordEncrypted, ReferenceGroup}}

                                ListTags = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Data2Send)))
                            End If
                        End If


                        ' Same status convention as the group list: {"Success", "Tank1", "Tank2"}
                        ' yields two tag names, while {"Error", text} adds text to Errormessage.
                        If ListTags Is Nothing Then
                            Errormessage = Errormessage & "Cannot obtain Tag Names" & vbNewLine

                        ElseIf ListTags(0) = "Success" Then
                            ReDim ListTagNames(ListTags.GetLength(0) - 2)

                            For i As Integer = 1 To ListTags.GetLength(0) - 1
                                ListTagNames(i - 1) = ListTags(i)
                            Next
                        Else

                            Errormessage = Errormessage & ListTags(1) & vbNewLine

                        End If

                        ' ListTagNames stays empty after an error reply, so no tag items are added
                        ' then.
                        If ListTagNames.GetLength(0) > 0 Then
                            For Each Tag As String In ListTagNames

                                Dim TagtoAdd As New System.Windows.Controls.ContentControl
                                TagtoAdd.Style = Me.FindResource("TVTagNotSelected")
                                ' This older format carries no quality, so every tag gets the
                                ' theme's normal colour.
                                If DarkTheme = True Then
                                    TagtoAdd.Foreground = New SolidColorBrush(Colors.White)
                                Else
                                    TagtoAdd.Foreground = New SolidColorBrush(Colors.Black)
                                End If
                                TagtoAdd.Height = 26
                                TagtoAdd.Content = Tag

                                TagtoAdd.ContextMenu = TagContextMenu
                                If RootNode Is Nothing Then

                                    TagtoAdd.Tag = Tag
                                    If m_TagTreeViewItems.ContainsKey(Tag) = False Then
                                        m_TagTreeViewItems.Add(Tag, TagtoAdd)
                                    Else
                                        m_TagTreeViewItems(Tag) = TagtoAdd
                                    End If

                                    TV.Items.Add(TagtoAdd)
                                Else
                                    Dim newFullName As String

                                    ' Full names are built from the parent's Tag without the
                                    ' leading root prefix. With m_RootNameGroup "Root", a top-level
                                    ' call gives "Root" & "Tank1", and the next check turns that
                                    ' into "Tank1". Under "Root.Line1" the result is "Line1.Tank1".
                                    Dim parentPath As String = RootNode.Tag
                                    If parentPath.StartsWith(m_RootNameGroup & ".", StringComparison.Ordinal) Then parentPath = parentPath.Substring(m_RootNameGroup.Length + 1)
                                    If ReferenceGroup = "" Then
                                        newFullName = parentPath & Tag
                                    Else
                                        newFullName = parentPath & "." & Tag
                                    End If

                                    ' Removes the root name that is left when the parent is the
                                    ' root itself, since its Tag has no trailing dot to match the
                                    ' prefix check above.
                                    If CType(RootNode.Tag, String) = m_RootNameGroup AndAlso newFullName.StartsWith(m_RootNameGroup, StringComparison.Ordinal) Then
                                        newFullName = newFullName.Substring(m_RootNameGroup.Length)
                                    End If
                                    TagtoAdd.Tag = newFullName
                                    If m_TagTreeViewItems.ContainsKey(newFullName) = False Then
                                        m_TagTreeViewItems.Add(newFullName, TagtoAdd)
                                    Else
                                        m_TagTreeViewItems(newFullName) = TagtoAdd
                                    End If

                                    RootNode.Items.Add(TagtoAdd)
                                End If
                            Next
                        End If

                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            Dim time As DateTime = DateTime.Now

            ' Groups are added after tags, so in each refilled node the tag items come before the
            ' group items.
            If _SecureGetGroupNames Then
                If resultTags.Success = True Then
                    If resultTags.GroupNQs IsNot Nothing Then
                        For Each Group As GroupNQ In resultTags.GroupNQs
                            ' The GroupNQ reply can include the root group itself. It is never
                            ' added as a child; only on a top-level load is its quality shown on
                            ' the existing root label.
                            If Group.FullName = m_RootNameGroup Then
                                If ReferenceGroup = "" Then
                                    Dim temp As TreeViewItem = m_TagTreeViewItems(m_RootNameGroup)

                                    Numberbadtags = Group.NumberOfBadTags
                                    ' A bad root turns its label red and appends the bad-tag
                                    ' count: 3 bad tags gives "Tags - 3". A good root keeps
                                    ' whatever text its label already had.
                                    If Group.Quality = False Then
                                        Dim RootLabel As System.Windows.Controls.Label = temp.Header
                                        RootLabel.Foreground = New SolidColorBrush(Colors.Red)
                                        Dim Namegroup As String = "Tags"
                                        Namegroup = Namegroup + " - " + Numberbadtags.ToString("0")
                                        RootLabel.Content = Namegroup
                                    End If
                                End If
                            Else
                                Dim ContentCTL As New System.Windows.Controls.Label
                                If DarkTheme = True Then
                                    ContentCTL.Style = Me.FindResource("LabelStyleDarkOpen")
                                Else
                                    ContentCTL.Style = Me.FindResource("LabelStyleLightOpen")
                                End If


                                If DarkTheme = True Then
                                    If Group.Quality = True Then
                                        ContentCTL.Foreground = New SolidColorBrush(Colors.White)
                                    Else
                                        ContentCTL.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                Else
                                    If Group.Quality = True Then
                                        ContentCTL.Foreground = New SolidColorBrush(Colors.Black)
                                    Else
                                        ContentCTL.Foreground = New SolidColorBrush(Colors.Red)
                                    End If
                                End If


                                Dim Namegroup As String

                                ' A WPF Label treats an underscore in string content as an
                                ' access-key marker and hides it. The added leading underscore
                                ' takes that role, so the name's own underscore stays visible:
                                ' "Pump_A" is stored as "_Pump_A" and shown as "Pump_A".
                                If Group.ShortName.Contains("_") Then
                                    Namegroup = "_" & Group.ShortName
                                Else
                                    Namegroup = Group.ShortName
                                End If
                                Numberbadtags = Group.NumberOfBadTags
                                ' Only groups with bad quality show their count: "Line1" with 2
                                ' bad tags is labelled "Line1 - 2". The label's Tag keeps the
                                ' plain ShortName.
                                If Group.Quality = False Then
                                    Namegroup = Namegroup + " - " + Numberbadtags.ToString("0")
                                End If
                                ContentCTL.Content = Namegroup
                                ContentCTL.Tag = Group.ShortName
                                ContentCTL.ContextMenu = GroupContextMenu


                                Dim TVsub As New TreeViewItem
                                TVsub.Margin = New Thickness(0, 0, 0, 0)
                                TVsub.Header = ContentCTL

                                TVsub.Tag = Group.ShortName
                                Dim PR As New ContentPresenter
                                PR.Content = "Group"
                                ContentCTL.ToolTip = "Group"
                                TVsub.ToolTip = PR
                                AddHandler TVsub.ToolTipOpening, AddressOf ToolTipOpenning

                                If RootNode Is Nothing Then
                                    TVsub.Tag = Group.ShortName

                                    AddHandler TVsub.Expanded, AddressOf GroupExpanded
                                    ' An empty placeholder child makes the group expandable before
                                    ' any of its contents exist. A later reload of this node
                                    ' clears the placeholder together with the other children.
                                    TVsub.Items.Add(New TreeViewItem)
                                    If m_TagTreeViewItems.ContainsKey(Group.ShortName) = False Then
                                        m_TagTreeViewItems.Add(Group.ShortName, TVsub)
                                    Else
                                        m_TagTreeViewItems(Group.ShortName) = TVsub
                                    End If
                                    TV.Items.Add(TVsub)
                                Else
                                    ' Group items are keyed by the parent's Tag plus the short
                                    ' name, so the key keeps the root prefix. Under root "Root",
                                    ' group "Line1" gets "Root.Line1", and its subgroup "Pumps"
                                    ' gets "Root.Line1.Pumps". Tag items are keyed without that
                                    ' prefix.
                                    TVsub.Tag = RootNode.Tag & "." & Group.ShortName
                                    AddHandler TVsub.Expanded, AddressOf GroupExpanded
                                    TVsub.Items.Add(New TreeViewItem)

                                    If m_TagTreeViewItems.ContainsKey(RootNode.Tag & "." & Group.ShortName) = False Then
                                        m_TagTreeViewItems.Add(RootNode.Tag & "." & Group.ShortName, TVsub)
                                    Else
                                        m_TagTreeViewItems(RootNode.Tag & "." & Group.ShortName) = TVsub
                                    End If
                                    RootNode.Items.Add(TVsub)
                                End If

                            End If

                        Next
                    End If

                Else
                    ' A failed Version 3 group reply is shown at once in its own message box,
                    ' apart from the combined Errormessage at the end.
                    Xceed.Wpf.Toolkit.MessageBox.Show(resultTags.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Else

                ' Older group lists carry only names, so no quality colour or bad-tag count is
                ' shown. Unlike the newer path, the header Label gets no Tag here.
                For Each Group As String In ListSubGroups

                    Dim ContentCTL As New System.Windows.Controls.Label


                    If DarkTheme = True Then
                        ContentCTL.Style = Me.FindResource("LabelStyleDarkOpen")
                    Else
                        ContentCTL.Style = Me.FindResource("LabelStyleLightOpen")
                    End If

                    Dim Namegroup As String

                    If Group.Contains("_") Then
                        Namegroup = "_" & Group
                    Else
                        Namegroup = Group
                    End If

                    ContentCTL.Content = Namegroup
                    ContentCTL.ContextMenu = GroupContextMenu


                    Dim TVsub As New TreeViewItem
                    TVsub.Margin = New Thickness(0, 0, 0, 0)
                    TVsub.Header = ContentCTL
                    TVsub.Tag = Group
                    Dim PR As New ContentPresenter
                    PR.Content = "Group"
                    ContentCTL.ToolTip = "Group"
                    TVsub.ToolTip = PR
                    AddHandler TVsub.ToolTipOpening, AddressOf ToolTipOpenning
                    If RootNode Is Nothing Then
                        TVsub.Tag = Group
                        AddHandler TVsub.Expanded, AddressOf GroupExpanded
                        TVsub.Items.Add(New TreeViewItem)
                        If m_TagTreeViewItems.ContainsKey(Group) = False Then
                            m_TagTreeViewItems.Add(Group, TVsub)
                        Else
                            m_TagTreeViewItems(Group) = TVsub
                        End If
                        TV.Items.Add(TVsub)
                    Else
                        TVsub.Tag = RootNode.Tag & "." & Group
                        AddHandler TVsub.Expanded, AddressOf GroupExpanded
                        TVsub.Items.Add(New TreeViewItem)

                        If m_TagTreeViewItems.ContainsKey(RootNode.Tag & "." & Group) = False Then
                            m_TagTreeViewItems.Add(RootNode.Tag & "." & Group, TVsub)
                        Else
                            m_TagTreeViewItems(RootNode.Tag & "." & Group) = TVsub
                        End If
                        RootNode.Items.Add(TVsub)
                    End If



                Next
            End If


            ' Top-level load only: the tree is placed in the left pane, the value timer may start,
            ' and the root item is expanded.
            If ReferenceGroup = "" Then

                SubGroupsDone = True
                ' The tree is meant to sit in slot 5 after the pane's first five children. If slot
                ' 5 holds TV from an earlier load, it must be removed first, because WPF throws
                ' when an element that already has a parent is added to a panel.
                If Leftpane.Children.Count > 5 Then
                    Leftpane.Children.RemoveAt(5)
                End If
                ' The tree goes in grid row 1 and spans five columns.
                TV.SetValue(Grid.RowProperty, 1)
                TV.SetValue(Grid.ColumnSpanProperty, 5)

                Leftpane.Children.Add(TV)
                ' Live value refresh starts only when the form is configuring tags, with a 100
                ' millisecond interval.
                If ConfigurationType = ConfigType.Tags Then
                    m_UpdateValueTimer.Interval = 100
                    m_UpdateValueTimer.Enabled = True

                End If

                RootNode.IsExpanded = True


            End If

            GetDefaultProperties("")


            ' After a top-level load, the root is selected and scrolled into view. After a group
            ' reload, the root is reselected only if it was already the selected item, so a
            ' selection elsewhere in the tree is left alone.
            If SubGroupsDone = True Then

                RootNode.IsSelected = True
                BringRootIntoView(RootNode)
            ElseIf Not TV.SelectedItem Is Nothing Then
                If Not TV.SelectedItem.Tag Is Nothing Then
                    If TV.SelectedItem.Tag = m_RootNameGroup Then
                        RootNode.IsSelected = True
                        BringRootIntoView(RootNode)
                    End If
                End If
            End If
            ' Errors from both fetch stages are reported together here, as the last step of the
            ' method.
            If Not Errormessage = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show(Errormessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

        End If

    End Sub
End Class
