' Reads tag names and data types for a group from the server, turns them into tag paths, and
' handles the browser window's selection and button events. The multiple-add button fetches the
' tag names and data types of the group typed in TextBoxGroup and converts each supported pair
' into a network-qualified path. It leaves the parallel results in BulkTagNames, BulkRawTagNames
' and BulkDataTypes for the caller. Tree and list selection events build a single tag path into
' TextBoxTag and then call UpdateFinalTag. Cancel, the close button and a completed multiple-add
' all set Done, and closing only hides the window, so the caller can still read its state.
Imports QuameFen.ABFunctions
Imports QuameFen.ClassByteConvert
Imports System.ComponentModel
Imports System.IO
Imports QuameFen.ModuleLogging
Imports FENREVEL_DriverLibrary.DriverLibrary
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System.Deployment.Internal

Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow

#Region " User Requested or End Procedures "

    ' Network Node and RemoteSCADA Host Name

#End Region
#Region " Private Vars "

    ''' <summary>
    ''' The server reply is a string array whose element 0 is a status; the remaining elements are
    ''' tag-name/data-type pairs, or an error text at element 1.
    ''' </summary>
    Private Sub btnAddMultiple_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMultiple.Click
        Dim GroupTags() As String
        ' These network-level credentials go to the transport call, while UsernameAndPassword
        ' below, chosen by node and remote host, travels inside the request itself.
        Dim Username As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)

        ' Below version 128 no request is made, GroupTags stays Nothing and the user gets the
        ' error box further down.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

            Dim UsernameAndPassword As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                ' The protobuf path needs both version 300 or later and UseProtobuf on the
                ' connection; otherwise one of the older object-array calls below is used.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then

                    Dim MS As New MemoryStream
                    Dim Ver_User_Pass_String As New Ver_User_Pass_String
                    Ver_User_Pass_String.Version = 1
                    ' From 311 on, plain credentials are no longer embedded. With a remote host
                    ' the user name is blanked and a string computed from the user and encrypted
                    ' password is sent instead; without a remote host both fields are left unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        Ver_User_Pass_String.UserName = UsernameAndPassword.User
                        Ver_User_Pass_String.EncryptedPassword = UsernameAndPassword.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Ver_User_Pass_String.UserName = ""
                            Ver_User_Pass_String.EncryptedPassword = ComputeABAsString(UsernameAndPassword.User, UsernameAndPassword.PasswordEncrypted)
                        End If
                    End If
                    ' The group name typed or picked in TextBoxGroup is the only query argument.
                    Ver_User_Pass_String.StringValue = Me.TextBoxGroup.Text
                    ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(MS, Ver_User_Pass_String)
                    Dim ProtobufPayloadArray As Byte() = MS.ToArray

                    'Creates a memory stream for the serialized FENREVELPacket
                    Dim MSPacket As New MemoryStream
                    'Create the FENREVELPacket
                    Dim FENREVELPacket As New FENREVELPacket
                    ' A remote host switches the outer packet to the V2 remote-request form and
                    ' names the target host; otherwise the V1 main-plugin form is used.
                    If m_RemoteSCADAHostNameSelected <> "" Then

                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected

                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = 68
                    FENREVELPacket.DataAsBytes = ProtobufPayloadArray
                    'Serialize it to the memorystream
                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(MSPacket, FENREVELPacket)
                    'Extract the byte array
                    Dim Payload As Byte() = MSPacket.ToArray

                    ' The last argument tells the transport whether the request is for a remote
                    ' host.
                    Dim CommandResultAsByteArray() As Byte = m_OPCWCF.SecureFENREVELProtobuf(Payload, Username.User, Username.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Dim Exception As Boolean = False

                    ' From 311 on the reply must be unpacked before deserializing. The target key
                    ' is the computed credential string for a remote host, or the connection's
                    ' BaseInstanceID for the local base.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        'Unpack the command result and extract the contents
                        Dim TargetGuid As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            TargetGuid = ComputeABAsString(UsernameAndPassword.User, UsernameAndPassword.PasswordEncrypted)
                        Else
                            TargetGuid = m_OPCWCF.BaseInstanceID
                        End If

                        Try
                            ' If unpacking throws, the flag stops deserialization, GroupTags stays
                            ' Nothing and the error box is shown rather than the offline state
                            ' being set.
                            CommandResultAsByteArray = ConfigUnPack(ComputeABAsString(UsernameAndPassword.User, UsernameAndPassword.PasswordEncrypted), TargetGuid, CommandResultAsByteArray)
                        Catch ex As Exception
                            Exception = True
                        End Try

                    End If
                    If Exception = False Then
                        GroupTags = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(CommandResultAsByteArray))
                    End If


                ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                    ' Legacy remote form: the leading 2, 1, host and empty string route the named
                    ' secure call to the remote host, with the user, password and group passed as
                    ' its arguments.
                    GroupTags = CType(FromByte(
                    m_OPCWCF.SecureWelreZo(
                        ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetTagNamesAndDataTypesByGroup", New Object() {1, UsernameAndPassword.User, UsernameAndPassword.PasswordEncrypted, Me.TextBoxGroup.Text}}))), String())

                Else

                    ' Legacy local form: the leading 1 sends the same named call to the base
                    ' server directly.
                    GroupTags = CType(FromByte(
                    m_OPCWCF.SecureWelreZo(
                        ToByte(New Object() {1, "SecureGetTagNamesAndDataTypesByGroup", New Object() {1, UsernameAndPassword.User, UsernameAndPassword.PasswordEncrypted, Me.TextBoxGroup.Text}}))), String())


                End If
            Catch ex As Exception
                ' Any failure during the request marks the browser offline; GroupTags is left
                ' Nothing, so the error box follows.
                SetAsOffline()
            End Try

        End If

        ' Load the Tags
        BulkTagNames = CType(Array.CreateInstance(GetType(String), 0), String())
        ' The three Bulk arrays are reset first, so the caller never sees results from an earlier
        ' group when this run fails.
        BulkRawTagNames = CType(Array.CreateInstance(GetType(String), 0), String())
        BulkDataTypes = CType(Array.CreateInstance(GetType(String), 0), String())

        ' Returning here skips setting the flags at the end, so the dialog stays open.
        If GroupTags Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Tag Names", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' On success the array is "Success" followed by name/type pairs. For example, a length of
        ' 7 gives 3 pairs, with names at 1, 3, 5 and types at 2, 4, 6.
        If GroupTags(0) = "Success" Then
            ' List only those that have a data type and are in the data types above
            Dim GroupCount As Double = (GroupTags.Length - 1) / 2

            Dim LDCTagsList As New ArrayList
            Dim RawTagList As New ArrayList
            Dim DataTypesList As New ArrayList

            ' For pair I, the tag name is at I*2+1 and its data type at I*2+2.
            For I As Integer = 0 To GroupCount - 1

                Dim AddValue As Boolean = False

                ' The following line was changed from "GroupTags(I * 2 + 1)" to "GroupTags(I * 2 + 2)"
                ' to reflect the change in the SecureGetTagNamesAndDataTypesByGroup  if not working
                ' correctly try changing back to GroupTags(I * 2 + 1)
                Select Case GroupTags(I * 2 + 2)
                    ' Each recognized type adds exactly one entry to DataTypesList and sets
                    ' AddValue, which then adds one entry to each of the other two lists, keeping
                    ' all three aligned by index.
                    Case "DoubleFloat"
                        ' Adds the updated datatype to the variable to be added to the list within this function
                        DataTypesList.Add("Double")
                        AddValue = True
                    Case "SingleFloat"
                        DataTypesList.Add("Single")
                        AddValue = True
                    Case "SByteInteger"
                        DataTypesList.Add("SByte")
                        AddValue = True
                    ' Unsigned server types are mapped to the next wider signed type, for example
                    ' UShortInteger to Integer and UIntegerNumber to Long.
                    Case "ByteInteger"
                        DataTypesList.Add("Short")
                        AddValue = True
                    Case "ShortInteger"
                        DataTypesList.Add("Short")
                        AddValue = True
                    Case "UShortInteger"
                        DataTypesList.Add("Integer")
                        AddValue = True
                    Case "IntegerNumber"
                        DataTypesList.Add("Integer")
                        AddValue = True
                    Case "UIntegerNumber"
                        DataTypesList.Add("Long")
                        AddValue = True
                    Case "LongInteger"
                        DataTypesList.Add("Long")
                        AddValue = True
                    Case "ULongInteger"
                        DataTypesList.Add("Long")
                        AddValue = True
                    Case "LogicalDiscrete"
                        DataTypesList.Add("Boolean")
                        AddValue = True
                    Case "TextString"
                        DataTypesList.Add("String")
                        AddValue = True
                    ' Any type not listed here leaves AddValue False, so that tag is dropped from
                    ' all three lists.
                    Case "JSON"
                        DataTypesList.Add("NVarchar")
                        AddValue = True
                End Select

                ' The path prefix depends on where the engine runs compared with the browsed node
                ' and remote host, for example engine on node A and browsing node B with host H
                ' gives "\\B\RemoteSCADAHosting.H.Tag".
                If AddValue Then

                    Dim NewTagName As String
                    ' Same node: the node prefix is left off. A remote host differing from the
                    ' engine's own needs the RemoteSCADAHosting prefix, and the node prefix is
                    ' added back only when the engine itself sits on another remote host.
                    If Me.FENREVELEngineNetworkNode = m_NetworkNode Then
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            If Me.FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                                NewTagName = GroupTags(I * 2 + 1)
                            Else
                                If Me.FENREVELEngineRemoteSCADAHost = "" Then
                                    NewTagName = "RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & GroupTags(I * 2 + 1)
                                Else
                                    NewTagName = "\\" & m_NetworkNode & "\RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & GroupTags(I * 2 + 1)
                                End If
                            End If
                        Else
                            If Me.FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                                NewTagName = GroupTags(I * 2 + 1)
                            Else
                                ' On the same node with no selected remote host, a "localhost"
                                ' node cannot be qualified, so the marker text "Invalid Network
                                ' Path" is stored and still gets ".Value" appended.
                                If m_NetworkNode = "localhost" Then
                                    NewTagName = "Invalid Network Path"
                                Else
                                    NewTagName = "\\" & m_NetworkNode & "\" & GroupTags(I * 2 + 1)
                                End If
                            End If
                        End If
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            NewTagName = "\\" & m_NetworkNode & "\RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & GroupTags(I * 2 + 1)
                        Else
                            NewTagName = "\\" & m_NetworkNode & "\" & GroupTags(I * 2 + 1)
                        End If
                    End If

                    ' Every added tag points at its Value variable.
                    LDCTagsList.Add(NewTagName & ".Value")

                    ' The raw list holds either the same full path or the bare server tag name, as
                    ' m_IncludeVariableInMultipleTagAdd decides.
                    If m_IncludeVariableInMultipleTagAdd Then
                        RawTagList.Add(NewTagName & ".Value")
                    Else
                        RawTagList.Add(GroupTags(I * 2 + 1))
                    End If

                End If

            Next

            BulkTagNames = CType(LDCTagsList.ToArray(GetType(String)), String())
            BulkRawTagNames = CType(RawTagList.ToArray(GetType(String)), String())
            BulkDataTypes = CType(DataTypesList.ToArray(GetType(String)), String())

        Else
            BulkTagNames = CType(Array.CreateInstance(GetType(String), 0), String())
            BulkRawTagNames = CType(Array.CreateInstance(GetType(String), 0), String())
            BulkDataTypes = CType(Array.CreateInstance(GetType(String), 0), String())
            ' On a non-success status, element 1 carries the server's message, and the Bulk arrays
            ' stay empty.
            Xceed.Wpf.Toolkit.MessageBox.Show(GroupTags(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

        ' These flags are set after both success and server-reported failure; the caller reads
        ' UseGroup and OKSelected to know a group add was requested.
        Me.UseGroup = True

        Me.OKSelected = True

        Me.DialogResult = True

        Me.Done = True

    End Sub


    ''' <summary>
    ''' Cancel sets the same DialogResult and Done as OK; the caller can tell them apart only
    ''' because OKSelected is left untouched here.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = True
        Me.Done = True

    End Sub

    ' Avoid Tooltips from Opening when Disabled
    Private Sub ToolTipOpenning(sender As Object, e As ToolTipEventArgs)
        ' Avoid Tooptips from Opening when Disabled
        e.Handled = True
    End Sub

#Region " Set DirectOPC Checkbox "

    ''' <summary>
    ''' Checking and unchecking both run the same refresh, so the screen follows the checkbox in
    ''' either direction.
    ''' </summary>
    Private Sub CheckBoxDirectOPC_Checked(sender As Object, e As RoutedEventArgs) Handles CheckBoxDirectOPC.Checked
        cb_DirectOPCItenChanged()
    End Sub

    Private Sub CheckBoxDirectOPC_Unchecked(sender As Object, e As RoutedEventArgs) Handles CheckBoxDirectOPC.Unchecked
        ' Set screen properties for the DirectOPCItem
        cb_DirectOPCItenChanged()
    End Sub

#End Region

    ' Disable the closing button
    Private Sub TagBrowser_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Disable the Closing Button
        e.Cancel = True

        ' Cancelling the close and hiding keeps the window object alive, so its properties stay
        ' readable and it can be shown again.
        Me.Visibility = Visibility.Hidden
        Me.Done = True

    End Sub

    Private Sub TextBoxOPCItem_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxOPCItem.TextChanged

        ' Each edit of the OPC item recomputes the final tag shown to the user.
        UpdateFinalTag()

    End Sub

    Private Sub TreeViewTags_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeViewTags.SelectedItemChanged

        If Not (TreeViewTags.SelectedItem Is Nothing) Then

            ' Tag nodes are told apart from group nodes by comparing the selected item's full type
            ' name with m_TagControlType.
            If TreeViewTags.SelectedItem.GetType.FullName = m_TagControlType Then
                ' A Tag was selected

                CheckBoxDirectOPC.IsChecked = False

                Dim ContentControl As ContentControl = CType(TreeViewTags.SelectedItem, ContentControl)

                ' Clearing the Direct OPC checkbox first also fires its Unchecked handler when it
                ' was checked, before the tag is processed.
                TagSelected(ContentControl.Tag)

            Else
                If m_EnableAddMultipleTags Then
                    ' A Group was clicked
                    Dim TreeViewItem As TreeViewItem = CType(TreeViewTags.SelectedItem, TreeViewItem)
                    ' A group's Tag holds the group name that the multiple-add button later sends
                    ' to the server.
                    Me.TextBoxGroup.Text = TreeViewItem.Tag
                End If

                ' Clear the Variables
                Me.ListViewVariables.Items.Clear()

                ' Expand the Group to Show the Tags
                If BrowseGroupsOnly Then
                    ' With BrowseGroupsOnly, clicking a group opens it so its children become
                    ' visible without a second click.
                    CType(TreeViewTags.SelectedItem, TreeViewItem).IsExpanded = True
                End If

            End If

        End If

    End Sub

    Private Sub ListViewVariables_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListViewVariables.SelectionChanged
        If Not (ListViewVariables.SelectedItem Is Nothing) Then

            ' The variable name becomes a dotted suffix, so tag "Pump1" with variable "Value"
            ' gives "Pump1.Value".
            Dim SelectedVariableName As String = "." + ListViewVariables.SelectedItem

            If Not (TreeViewTags.SelectedItem Is Nothing) Then

                If TreeViewTags.SelectedItem.GetType.FullName = m_TagControlType Then
                    Dim ContentControl As ContentControl = CType(TreeViewTags.SelectedItem, ContentControl)
                    Dim ExpandedTagName As String = ContentControl.Tag + SelectedVariableName

                    Dim NewTagName As String
                    ' Same path rules as the multiple add, but the node compared and prefixed is
                    ' ServiceNodeRetrieved rather than m_NetworkNode.
                    If Me.FENREVELEngineNetworkNode = ServiceNodeRetrieved Then
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            If Me.FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                                NewTagName = ExpandedTagName
                            Else
                                If Me.FENREVELEngineRemoteSCADAHost = "" Then
                                    NewTagName = "RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & ExpandedTagName
                                Else
                                    NewTagName = "\\" & ServiceNodeRetrieved & "\RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & ExpandedTagName
                                End If
                            End If
                        Else
                            If Me.FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                                NewTagName = ExpandedTagName
                            Else
                                If ServiceNodeRetrieved = "localhost" Then
                                    NewTagName = "Invalid Network Path"
                                Else
                                    NewTagName = "\\" & ServiceNodeRetrieved & "\" & ExpandedTagName
                                End If
                            End If
                        End If
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            NewTagName = "\\" & ServiceNodeRetrieved & "\RemoteSCADAHosting." & m_RemoteSCADAHostNameSelected & "." & ExpandedTagName
                        Else
                            NewTagName = "\\" & ServiceNodeRetrieved & "\" & ExpandedTagName
                        End If
                    End If
                    ' The built path is shown in TextBoxTag and then folded into the final tag by
                    ' UpdateFinalTag.
                    TextBoxTag.Text = NewTagName
                    UpdateFinalTag()
                End If

            End If

        End If

    End Sub
    Private Sub TextBoxTCPPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTCPPort.LostFocus
        ' Only the background colour changes; any port text other than "58727" is highlighted but
        ' kept as typed.
        If TextBoxTCPPort.Text <> "58727" Then
            TextBoxTCPPort.Background = Media.Brushes.Firebrick
        Else
            TextBoxTCPPort.Background = Media.Brushes.Transparent
        End If
    End Sub

#End Region

End Class
