' Fetches one level of a system-error hierarchy from the connected service and shows it as tree
' nodes, and starts the service's runtime and then reads back whether it is running. Each public
' method first checks that a service is reachable, then picks a wire format from the selected
' version. Version 300 or later with UseProtobuf uses a Protobuf body inside a FENREVELPacket that
' carries a command number; otherwise an object array is packed by ClassByteConvert and sent
' through SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected sends either format to that
' host. Tree nodes keep "_zyx_"-joined tags whose part count picks the next level to fetch.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf
Imports ProtoBuf
Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Loads the children of baseNode, or the top level when baseNode is Nothing. The level comes
    ''' from how many "_zyx_" parts baseNode.Tag holds: one part is the base level, two a group and
    ''' three a category. Base and group results become expandable named nodes. Category results
    ''' become timestamped detail lines, which are leaves. If the service can't be reached,
    ''' FormServiceConnectError is shown. If the service reports a failure, its error text is shown.
    ''' </summary>
    Public Sub SecureGetSystemErrors(ByRef baseNode As SystemErrorsTreeViewItem)

        ' A top-level load starts from empty LV and TV. A child load leaves them alone; baseNode's
        ' own children are replaced later, when the first reply entry is added.
        If baseNode Is Nothing Then
            LV.Items.Clear()
            TV.Items.Clear()
        End If

        ' No request is tried if the service can't be reached. The error dialog is modal, centred
        ' on parentMainWindow.
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim asc = New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            asc.ShowDialog()
            Exit Sub
        End If

        Dim systemTypeStr As String = ""
        Dim groupStr As String = ""
        Dim categoryStr As String = ""

        Dim baseSelected As Boolean = False
        Dim groupSelected As Boolean = False
        Dim categorySelected As Boolean = False

        Dim baseNodeTag As String = ""

        ' The same separator parses baseNode.Tag here and builds child tags further down, so both
        ' uses must stay identical. A name that contains this text would split into extra parts
        ' and land on the wrong level.
        Dim splitString As String = "_zyx_"

        ' With no node, baseSelected is set and all three filter strings stay empty, so the
        ' request asks for the top level.
        If baseNode Is Nothing Then
            baseSelected = True
        Else
            baseNodeTag = baseNode.Tag
            ' Example: the tag "Alarms_zyx_Pumps" splits into two parts. That selects the group
            ' level, with systemTypeStr "Alarms" and groupStr "Pumps". A tag with four or more
            ' parts sets none of the three level flags.
            Dim wordArray() As String = Regex.Split(baseNodeTag, splitString)
            If wordArray.GetLength(0) = 1 Then
                baseSelected = True 'Base Level
                systemTypeStr = wordArray(0)
            ElseIf wordArray.GetLength(0) = 2 Then
                groupSelected = True 'Group Level
                systemTypeStr = wordArray(0)
                groupStr = wordArray(1)
            ElseIf wordArray.GetLength(0) = 3 Then
                categorySelected = True 'Category Level
                systemTypeStr = wordArray(0)
                groupStr = wordArray(1)
                categoryStr = wordArray(2)
            End If
        End If

        ' Services below version 154 get no request. For them the method ends after the connection
        ' check and the clearing above.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 154 Then

            ' userAndPassword is the login placed inside the request body. networkUserAndPassword
            ' is passed separately to the transport call.
            Dim userAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim networkUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' The Protobuf format needs both version 300 or later and UseProtobuf on the
            ' connection. Otherwise the object-array format in the Else branch is used.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                'Using Protobuf
                Dim getSystemErrors As New Get_System_Errors
                getSystemErrors.Version = 1
                ' Credential rule: below 311, the user and encrypted password are copied as they
                ' are. From 311 with a remote host, the user name is blank and the password field
                ' carries ComputeABAsString of both values. From 311 with no remote host, neither
                ' field is set here.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    getSystemErrors.UserName = userAndPassword.User
                    getSystemErrors.EncryptedPassword = userAndPassword.PasswordEncrypted
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        getSystemErrors.UserName = ""
                        getSystemErrors.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                    End If
                End If
                ' An empty string means that level isn't part of the query. For example, a
                ' group-level tag leaves Category empty.
                getSystemErrors.SystemType = systemTypeStr
                getSystemErrors.Group = groupStr
                getSystemErrors.Category = categoryStr

                ' Serialization happens in two stages. The request becomes bytes stored in the
                ' packet's DataAsBytes, and the packet itself is then serialized again for
                ' sending.
                Dim ms_Request As New MemoryStream
                Serializer.Serialize(ms_Request, getSystemErrors)
                Dim gss_Request() As Byte = ms_Request.ToArray
                'Put Serialized Data into Data Packet
                Dim mspacket As New MemoryStream
                Dim packet As New FENREVELPacket
                ' A remote host switches the packet to the V2 remote-request form naming that
                ' host. Without one, the packet goes to the main plugin as V1.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    packet.LDCMode = LDC_Handling_Modes.Remote_Request
                    packet.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                packet.CommandNumber = 329 'Get_System_Errors
                packet.DataAsBytes = gss_Request
                Serializer.Serialize(mspacket, packet)
                Dim bytes() As Byte = mspacket.ToArray
                Try
                    ' The last argument tells the transport whether the packet is for a remote
                    ' host. Any exception inside this Try, from sending through building the tree,
                    ' marks the node offline and shows the connection dialog.
                    Dim bytes_Reply() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, networkUserAndPassword.User, networkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    'Decryption
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        ' Only replies from 311 or later are unpacked. The key is always
                        ' ComputeABAsString of the login. The passphrase is that same string for a
                        ' remote host, or BaseInstanceID when there is no remote host.
                        Dim passphrase As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            passphrase = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                        Else
                            passphrase = m_OPCWCF.BaseInstanceID()
                        End If

                        Try
                            ' If unpacking fails, the user sees "Invalid security access" and the
                            ' method ends without touching the tree.
                            bytes_Reply = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted), passphrase, bytes_Reply)
                        Catch ex As Exception
                            Toolkit.MessageBox.Show("Invalid security access.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End Try

                    End If


                    Dim ms_Reply As New MemoryStream(bytes_Reply)
                    Dim gss_Reply As System_Errors_Result
                    gss_Reply = Serializer.Deserialize(Of System_Errors_Result)(ms_Reply)
                    ' A reply with Success False shows ErrorString and leaves the tree as it was.
                    If gss_Reply.Success Then
                        ' Set to True when the first node is added, and baseNode's old children
                        ' are cleared at that same moment. So an empty reply leaves existing
                        ' children, such as a placeholder, in place.
                        Dim addDisplayTheBaseNode As Boolean = False
                        Dim itemReturnError As Boolean
                        Dim itemReturnDateTime As Date
                        Dim itemReturnMsg As String

                        addDisplayTheBaseNode = False
                        ' At the category level, reply entry 0 is shown first as a header line:
                        ' date, time to the millisecond, then the message, styled by its IsError
                        ' flag. The loop below skips entry 0 for this reason.
                        If Not baseSelected And Not groupSelected Then
                            If categorySelected Then
                                'Return a single item to Add to the Treeview
                                itemReturnError = gss_Reply.SystemErrors(0).IsError
                                itemReturnDateTime = gss_Reply.SystemErrors(0).ErrorTime
                                itemReturnMsg = gss_Reply.SystemErrors(0).Message
                                itemReturnMsg = itemReturnDateTime.ToShortDateString & " " & itemReturnDateTime.ToString("HH:mm:ss.fff") & " " & itemReturnMsg

                                Dim lblI As New Label()
                                If itemReturnError Then
                                    lblI.Style = CType(FindResource("SystemErrorsErrorStyle"), Style)
                                Else
                                    lblI.Style = CType(FindResource("SystemErrorsClearStyle"), Style)
                                End If

                                Dim trvwI As New SystemErrorsTreeViewItem
                                trvwI.Margin = New Thickness(0, 0, 0, 0)

                                trvwI.Header = lblI
                                ' A WPF Label treats the first underscore as an access-key marker
                                ' and hides it. The extra leading underscore takes that role, so
                                ' the message's own underscores stay visible.
                                If itemReturnMsg.Contains("_") Then
                                    lblI.Content = "_" & itemReturnMsg
                                Else
                                    lblI.Content = itemReturnMsg
                                End If

                                ' baseNode is cleared only before its first new child, so results
                                ' from an earlier expansion are replaced rather than appended to.
                                If Not addDisplayTheBaseNode Then
                                    addDisplayTheBaseNode = True
                                    If baseNode IsNot Nothing Then baseNode.Items.Clear()
                                End If

                                If baseNode Is Nothing Then
                                    TV.Items.Add(trvwI)
                                Else
                                    baseNode.Items.Add(trvwI)
                                End If

                            End If
                        End If

                        Dim itemUBoundSO As Integer = 0
                        ' A null SystemErrors array counts as zero entries. Then nothing is added,
                        ' baseNode isn't cleared and TV isn't placed again.
                        If gss_Reply.SystemErrors IsNot Nothing Then itemUBoundSO = gss_Reply.SystemErrors.Length
                        If itemUBoundSO > 0 Then
                            Dim arrl As New ArrayList

                            ' For each entry, base and group levels produce an expandable named
                            ' node. The category level produces an indented detail line, but only
                            ' for entries after the first.
                            For item = 0 To itemUBoundSO - 1

                                Dim lbl As New Label()
                                Dim strName As String = baseNodeTag
                                Dim addToSystemObjectSelected As Boolean = False

                                'Add the Category List and continue (base or group level selected)
                                If baseSelected Or groupSelected Then

                                    itemReturnMsg = gss_Reply.SystemErrors(item).Message
                                    itemReturnError = gss_Reply.SystemErrors(item).IsError

                                    If itemReturnError Then
                                        lbl.Style = CType(FindResource("SystemErrorsErrorStyle"), Style)
                                    Else
                                        lbl.Style = CType(FindResource("SystemErrorsClearStyle"), Style)
                                    End If
                                    ' Child tag example: under the group tag "A_zyx_B", entry "C"
                                    ' gets the tag "A_zyx_B_zyx_C". That tag has three parts, so
                                    ' it selects the category level when the node is passed back
                                    ' in. At the top level, the tag is just the entry name.
                                    If strName = "" Then
                                        strName = itemReturnMsg
                                    Else
                                        strName = strName & splitString & itemReturnMsg
                                    End If
                                    addToSystemObjectSelected = True
                                Else
                                    'Add the Category Detail and continue (category level selected)
                                    If item > 0 Then
                                        'Don't add the first if not selected at top level because you already added it and we have looped back
                                        itemReturnDateTime = gss_Reply.SystemErrors(item).ErrorTime
                                        itemReturnMsg = gss_Reply.SystemErrors(item).Message
                                        ' Five leading spaces indent detail lines below the
                                        ' header. All detail lines use SystemErrorsGroupStyle,
                                        ' whatever their IsError value.
                                        itemReturnMsg = "     " & itemReturnDateTime.ToShortDateString & " " & itemReturnDateTime.ToString("HH:mm:ss.fff") & " " & itemReturnMsg

                                        lbl.Style = CType(FindResource("SystemErrorsGroupStyle"), Style)
                                        addToSystemObjectSelected = True
                                    End If
                                End If

                                If addToSystemObjectSelected Then

                                    Dim trvw As New SystemErrorsTreeViewItem()
                                    trvw.Margin = New Thickness(0, 0, 0, 0)

                                    trvw.Header = lbl
                                    If itemReturnMsg.Contains("_") Then
                                        lbl.Content = "_" & itemReturnMsg
                                    Else
                                        lbl.Content = itemReturnMsg
                                    End If

                                    ' Only base and group entries get a tag and the Expanded
                                    ' handler. Category details get neither, so the tree stops
                                    ' expanding at them.
                                    If baseSelected Or groupSelected Then
                                        'Don't add the sublevels if the category is selected
                                        trvw.Tag = strName
                                        AddHandler trvw.Expanded, AddressOf SystemErrorExpanded
                                    End If

                                    If Not addDisplayTheBaseNode Then
                                        addDisplayTheBaseNode = True
                                        If baseNode IsNot Nothing Then baseNode.Items.Clear()
                                    End If

                                    ' The "empty" child gives the node an expander before its real
                                    ' children are fetched. When that node is later passed in as
                                    ' baseNode, the first-add clearing removes this placeholder.
                                    If baseSelected Or groupSelected Then
                                        Dim sampleItem As New SystemErrorsTreeViewItem()
                                        sampleItem.Header = "empty"
                                        sampleItem.Tag = "empty"
                                        trvw.Items.Add(sampleItem)
                                    End If

                                    If baseNode Is Nothing Then
                                        TV.Items.Add(trvw)
                                    Else
                                        baseNode.Items.Add(trvw)
                                    End If

                                End If

                            Next

                            ' Only a top-level load places TV again. The child at index 5, if
                            ' there is one, is removed, then TV is appended in grid row 1 spanning
                            ' five columns. When TV was that sixth child, repeated top-level loads
                            ' don't keep adding it.
                            If baseNode Is Nothing Then
                                If Leftpane.Children.Count > 5 Then
                                    Leftpane.Children.RemoveAt(5)
                                End If
                                TV.SetValue(Grid.RowProperty, 1)
                                TV.SetValue(Grid.ColumnSpanProperty, 5)
                                Leftpane.Children.Add(TV)
                            End If

                        End If

                    Else
                        Toolkit.MessageBox.Show(gss_Reply.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                Catch ex As Exception
                    SetAsOffline()
                    Dim asc = New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
                    asc.ShowDialog()
                    Exit Sub
                End Try

            Else
                'Strings and Objects

                Dim methodArguments As Object() = New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, systemTypeStr, groupStr, categoryStr}

                ' Legacy format: a leading 1, the login, then the three filter strings, sent as
                ' SecureGetServiceErrors. The call is wrapped in {2, 1, host, "", name, args} for
                ' a remote host, or {1, name, args} otherwise. If this throws, SetAsOffline runs
                ' and tmp stays Nothing, which leads to the connection dialog.
                Dim tmp As Object()
                Try
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        tmp = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetServiceErrors", methodArguments})))
                    Else
                        tmp = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetServiceErrors", methodArguments})))
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try

                If tmp Is Nothing Then
                    Dim asc = New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
                    asc.ShowDialog()
                    Exit Sub
                End If

                ' In the reply, tmp(0) is "Success" or not. On failure, tmp(1) holds the message
                ' that is shown.
                If tmp(0).ToString <> "Success" Then
                    Toolkit.MessageBox.Show(tmp(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                Dim itemReturnError As Boolean
                Dim itemReturnDateTime As Date
                Dim itemReturnMsg As String

                Dim addDisplayTheBaseNode As Boolean = False
                Dim MsgIndex, CountIndex, TypeIndex As Integer
                ' The flat reply is read with per-level offsets. The entry count sits at
                ' tmp(MsgIndex), and entry i's two fields sit at tmp(i * CountIndex + TypeIndex)
                ' and the slot after it. Base example: the count is at tmp(1), so entry 0 reads
                ' tmp(2) and tmp(3), and entry 1 reads tmp(4) and tmp(5).
                If baseSelected Then
                    MsgIndex = 1
                    CountIndex = 2
                    TypeIndex = 2
                ElseIf groupSelected Then
                    MsgIndex = 1
                    CountIndex = 3
                    TypeIndex = 2
                ElseIf categorySelected Then
                    MsgIndex = 4
                    CountIndex = 2
                    TypeIndex = 5

                    itemReturnError = tmp(1)
                    itemReturnDateTime = tmp(2)
                    itemReturnMsg = tmp(3).ToString
                    itemReturnMsg = itemReturnDateTime.ToShortDateString & " " & itemReturnDateTime.ToString("HH:mm:ss.fff") & " " & itemReturnMsg

                    Dim lblI As New Label()
                    If itemReturnError Then
                        lblI.Style = CType(FindResource("SystemErrorsErrorStyle"), Style)
                    Else
                        lblI.Style = CType(FindResource("SystemErrorsClearStyle"), Style)
                    End If

                    Dim trvwI As New SystemErrorsTreeViewItem
                    trvwI.Margin = New Thickness(0, 0, 0, 0)

                    trvwI.Header = lblI
                    If itemReturnMsg.Contains("_") Then
                        lblI.Content = "_" & itemReturnMsg
                    Else
                        lblI.Content = itemReturnMsg
                    End If

                    If Not addDisplayTheBaseNode Then
                        addDisplayTheBaseNode = True
                        If baseNode IsNot Nothing Then baseNode.Items.Clear()
                    End If

                    If baseNode Is Nothing Then
                        TV.Items.Add(trvwI)
                    Else
                        baseNode.Items.Add(trvwI)
                    End If
                End If

                ' The count is converted from the reply object. Zero or less adds nothing, leaves
                ' baseNode's children alone and leaves TV where it is.
                Dim itemUBoundSO As Integer = tmp(MsgIndex)
                If itemUBoundSO > 0 Then
                    Dim arrl As New ArrayList

                    For item = 0 To itemUBoundSO - 1

                        Dim lbl As New Label()
                        Dim strName As String = baseNodeTag

                        If baseSelected Or groupSelected Then

                            ' For base and group entries, the first field is the name and the
                            ' second is the error flag. For category entries, the order is time
                            ' first, then message.
                            itemReturnMsg = tmp(item * CountIndex + TypeIndex).ToString
                            itemReturnError = tmp(item * CountIndex + TypeIndex + 1)

                            If itemReturnError Then
                                lbl.Style = CType(FindResource("SystemErrorsErrorStyle"), Style)
                            Else
                                lbl.Style = CType(FindResource("SystemErrorsClearStyle"), Style)
                            End If
                            If strName = "" Then
                                strName = itemReturnMsg
                            Else
                                strName = strName & splitString & itemReturnMsg
                            End If
                        Else
                            ' Detail lines use the same date, millisecond-time and five-space
                            ' layout as the Protobuf path, with SystemErrorsGroupStyle.
                            itemReturnDateTime = tmp(item * CountIndex + TypeIndex)
                            itemReturnMsg = tmp(item * CountIndex + TypeIndex + 1).ToString
                            itemReturnMsg = "     " & itemReturnDateTime.ToShortDateString & " " & itemReturnDateTime.ToString("HH:mm:ss.fff") & " " & itemReturnMsg

                            lbl.Style = CType(FindResource("SystemErrorsGroupStyle"), Style)
                        End If

                        Dim trvw As New SystemErrorsTreeViewItem()
                        trvw.Margin = New Thickness(0, 0, 0, 0)

                        trvw.Header = lbl
                        If itemReturnMsg.Contains("_") Then
                            lbl.Content = "_" & itemReturnMsg
                        Else
                            lbl.Content = itemReturnMsg
                        End If

                        ' As in the Protobuf path, only expandable levels carry a tag built with
                        ' splitString and the Expanded handler.
                        If baseSelected Or groupSelected Then

                            trvw.Tag = strName
                            AddHandler trvw.Expanded, AddressOf SystemErrorExpanded
                        End If

                        If Not addDisplayTheBaseNode Then
                            addDisplayTheBaseNode = True
                            If baseNode IsNot Nothing Then baseNode.Items.Clear()
                        End If

                        ' The placeholder child gives the node an expander until a load under it
                        ' clears the placeholder.
                        If baseSelected Or groupSelected Then
                            Dim SampleItem As New SystemErrorsTreeViewItem()
                            SampleItem.Header = "empty"
                            SampleItem.Tag = "empty"
                            trvw.Items.Add(SampleItem)
                        End If

                        If baseNode Is Nothing Then
                            TV.Items.Add(trvw)
                        Else
                            baseNode.Items.Add(trvw)
                        End If

                    Next
                    ' TV is placed the same way as in the Protobuf path, and only after a
                    ' top-level load with at least one entry.
                    If baseNode Is Nothing Then
                        If Leftpane.Children.Count > 5 Then
                            Leftpane.Children.RemoveAt(5)
                        End If
                        TV.SetValue(Grid.RowProperty, 1)
                        TV.SetValue(Grid.ColumnSpanProperty, 5)
                        Leftpane.Children.Add(TV)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Checks that the service can be reached, then calls GetProperties with an empty argument. The
    ''' body is identical to SecureGetOptions.
    ''' </summary>
    Public Sub SecureGetLicense()
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim asc = New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            asc.ShowDialog()
            Exit Sub
        End If
        GetProperties("")
    End Sub

    ''' <summary>
    ''' Same connection check, then the same GetProperties("") call as SecureGetLicense.
    ''' </summary>
    Public Sub SecureGetOptions()
        If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim asc = New FormServiceConnectError With {.Owner = parentMainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            asc.ShowDialog()
            Exit Sub
        End If
        GetProperties("")
    End Sub

    ''' <summary>
    ''' Sends a start-runtime request and shows any failure. It then asks the service whether it is
    ''' in runtime and stores the answer in RuntimeStatus. The status query runs whatever the start
    ''' request returned. Both requests need version 128 or later; below that nothing is sent and
    ''' inRT keeps its default False. If m_OPCWCF isn't set, only a "not selected" message appears.
    ''' </summary>
    Public Sub StartRuntime()
        If m_OPCWCF IsNot Nothing Then
            Try
                Dim sSystemList() As String
                Dim networkUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    Try
                        Dim userAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        ' The Protobuf path sends a Ver_User_Pass body under command 376, with the
                        ' same version and host credential rules as the system-error request. The
                        ' reply is read directly as a string array, with no unpack step.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            'Protobuf
                            Dim verUserPass As New Ver_User_Pass
                            verUserPass.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                verUserPass.UserName = userAndPassword.User
                                verUserPass.EncryptedPassword = userAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    verUserPass.UserName = ""
                                    verUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                                End If
                            End If

                            Dim ms_Request As New MemoryStream
                            Serializer.Serialize(ms_Request, verUserPass)
                            Dim gss_Request() As Byte = ms_Request.ToArray
                            Dim mspacket As New MemoryStream
                            Dim packet As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                packet.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            packet.CommandNumber = 376 'StartRuntime
                            packet.DataAsBytes = gss_Request
                            Serializer.Serialize(mspacket, packet)
                            Dim bytes() As Byte = mspacket.ToArray
                            Dim bytes_Reply() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, networkUserAndPassword.User, networkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim ms_Reply As New MemoryStream(bytes_Reply)
                            sSystemList = Serializer.Deserialize(Of String())(ms_Reply)

                        Else
                            'Non-Protobuf
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy form calls SecureSetWelreZoObject with the login, the
                                ' action name "StartRuntime" and True. The unpacked reply is cast
                                ' to a string array.
                                sSystemList = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, "StartRuntime", True}}))), String())
                            Else
                                sSystemList = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, userAndPassword.User, userAndPassword.PasswordEncrypted, "StartRuntime", True}}))), String())
                            End If
                        End If
                    Catch ex As Exception
                        ' If the start request fails, the node is marked offline and sSystemList
                        ' stays Nothing, which shows the generic start error below.
                        SetAsOffline()
                    End Try

                End If

                ' Nothing means no usable reply. Otherwise element 0 is "Success", or element 1
                ' carries the failure message.
                If sSystemList Is Nothing Then
                    Toolkit.MessageBox.Show("Error Starting Runtime", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf sSystemList(0) <> "Success" Then
                    Toolkit.MessageBox.Show(sSystemList(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

                Dim inRT As Boolean
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    Try
                        ' The status query is a bare packet with command 375 and no DataAsBytes.
                        ' Its reply is a single Boolean.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            'Protobuf
                            Dim mspacket As New MemoryStream
                            Dim packet As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                packet.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            packet.CommandNumber = 375 'InRuntime
                            Serializer.Serialize(mspacket, packet)
                            Dim bytes() As Byte = mspacket.ToArray
                            Dim bytes_Reply() As Byte = m_OPCWCF.SecureFENREVELProtobuf(bytes, networkUserAndPassword.User, networkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim ms_Reply As New MemoryStream(bytes_Reply)
                            inRT = Serializer.Deserialize(Of Boolean)(ms_Reply)
                        Else
                            'Non-Protobuf
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The legacy status query passes {1} to InRuntime and takes
                                ' element 0 of the unpacked reply as the Boolean.
                                inRT = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "InRuntime", New Object() {1}})))(0), Boolean)
                            Else
                                inRT = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "InRuntime", New Object() {1}})))(0), Boolean)
                            End If
                        End If
                    Catch ex As Exception
                        ' If the status query fails, inRT stays False, so RuntimeStatus reports
                        ' not running.
                        SetAsOffline()
                    End Try

                End If
                ' Set once both steps are done. A status query that was skipped or failed writes
                ' False here.
                RuntimeStatus = inRT

            Catch ex As Exception
                ' Exceptions thrown outside the two inner Try blocks end here with a message
                ' naming OEM_Engine_Service, and RuntimeStatus is not updated.
                Toolkit.MessageBox.Show("Select " & OEM_Engine_Service, "Error Accessing " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            Toolkit.MessageBox.Show("Select " & OEM_Engine_Service, OEM_Engine_Service & " Not Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

End Class
