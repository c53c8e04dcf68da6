' Duplicates the selected tag under a new name entered by the user, in the same group as the
' source or at the root. The new name is validated locally, the service connection is checked, and
' one of two request paths is chosen by the connected service's version and protobuf support. The
' newer path sends a single command naming the new tag and the source. The older path adds an
' empty tag and then sends the source's property values to it. Afterwards the tree is refreshed,
' the new tag is selected, and the form is marked as having unsaved changes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ProtoBuf
Imports OAS_DriverLibrary

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Set True once a duplicate finishes, so the form records that there are unsaved changes.
    ''' </summary>
    Friend PromptForSaveChanges As Boolean
    ''' <summary>
    ''' Cleared before each duplicate request is sent.
    ''' </summary>
    Private m_NameChanged As Boolean
    ''' <summary>
    ''' Service proxy used for the protobuf check, the secured protobuf and object-array calls, and
    ''' the base instance ID.
    ''' </summary>
    Friend m_OPCWCF As IOPCWCF

    ''' <summary>
    ''' Resolves the source tag and its parent node, asks for a new name, and rejects duplicates
    ''' before sending anything. Then it sends either one duplicate command or an add followed by a
    ''' set-properties call, and finally re-selects the new tag. The update timer is turned off
    ''' while requests are in flight.
    ''' </summary>
    Private Sub DuplicateTag()
        Dim isTagSelected As Boolean
        Dim addTagToGroup As Boolean
        Dim foundGroup As Boolean
        Dim configItem As ContentControl
        Dim flag As Short
        Dim en As Dictionary(Of String, OASProp).Enumerator
        Dim dlg As New dlgAddTag
        isTagSelected = False
        ' A remembered last-selected tag key takes priority over the current selection. If that
        ' key is not in m_TagTreeViewItems, configItem stays Nothing, and the parent is later
        ' taken from TV.SelectedItem.
        If Not m_TreeViewLastSelectedTag = "" Then
            isTagSelected = True
            If m_TagTreeViewItems.ContainsKey(m_TreeViewLastSelectedTag) Then
                configItem = m_TagTreeViewItems.Item(m_TreeViewLastSelectedTag)
            End If
        Else
            ' With no remembered key, the current TV selection counts as a tag only when its
            ' runtime type's full name equals m_TagControlType.
            isTagSelected = (TV.SelectedItem IsNot Nothing AndAlso TV.SelectedItem.GetType.FullName = m_TagControlType)
            If isTagSelected Then configItem = TV.SelectedItem
        End If
        Dim GroupPath As String = ""
        If Not isTagSelected Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Need to select tag to duplicate the tag.", "Cannot duplicate tag", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim parentTVI As TreeViewItem
        If configItem IsNot Nothing Then
            parentTVI = configItem.Parent
        Else
            parentTVI = TV.SelectedItem.Parent
        End If
        ' The parent's header tooltip decides the destination. "Group" means the parent's group, a
        ' value equal to m_RootNameGroup means the root, and anything else asks the user.
        If parentTVI.Header.ToolTip = "Group" Then
            Dim parantTVIAs As String
            parantTVIAs = parentTVI.Tag
            ' Group paths are stored with the root name as a prefix. For example, a Tag of
            ' m_RootNameGroup & ".Pumps.Line1" becomes GroupPath "Pumps.Line1".
            If parantTVIAs.StartsWith(m_RootNameGroup & ".") Then parantTVIAs = parantTVIAs.Substring(m_RootNameGroup.Length + 1)
            dlg.Title = "Add Tag to " & parantTVIAs
            GroupPath = parantTVIAs
            addTagToGroup = True
            foundGroup = True
        Else
            If parentTVI.Header.ToolTip = m_RootNameGroup Then
                dlg.Title = "Add Tag to Root Node"
                addTagToGroup = False
            Else
                ' If the user answers Yes, addTagToGroup stays False and GroupPath stays empty, so
                ' the copy goes to the root.
                Dim result As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("No Group selected. Add Tag to Root?", "Add Tag", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If Not result.Equals(MessageBoxResult.Yes) Then
                    Exit Sub
                End If
            End If
        End If
        dlg.label.Content = "Tag Name"
        If dlg.ShowDialog.Value Then
            Dim newName As String = dlg.tbTag.Text
            ' Only trailing spaces are removed; leading spaces remain part of the name.
            newName = newName.TrimEnd(" "c)
            Dim addNewName As Boolean = False
            ' Periods separate group levels in full tag names, so a period in a single name would
            ' create an ambiguous path.
            If newName.Contains(".") Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Tag name cannot contain a period.  First add group, then add the tag to the group.", "Cannot add Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                ' The check matches the phrase anywhere in the name, not just at the start.
                If newName.Contains("JSON-") Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Tag name cannot contain the phrase JSON-.", "Cannot add Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' Group tags are looked up by their full dotted name and root tags by the bare
                    ' name. For example, "Line1" in group "Pumps" is checked as "Pumps.Line1".
                    If addTagToGroup Then
                        If foundGroup Then
                            If Not m_TagTreeViewItems.ContainsKey(GroupPath & "." & newName) Then
                                addNewName = True
                            Else
                                Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        Else
                            If Not m_TagTreeViewItems.ContainsKey(GroupPath & "." & newName) Then
                                addNewName = True
                            Else
                                Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        End If
                    Else
                        If m_TagTreeViewItems.ContainsKey(newName) Then
                            Xceed.Wpf.Toolkit.MessageBox.Show("Tag already exists", "Cannot add Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        Else
                            addNewName = True
                        End If
                    End If
                End If
            End If
            If addNewName Then
                ' Periodic value updates are paused so they do not run while the tree and the
                ' service are being changed.
                m_UpdateValueTimer.Enabled = False
                Dim isDefault As Boolean = True
                ' If the service check fails, the timer is turned back on and nothing is sent.
                If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
                    Dim OAS_Location As String = m_SelectedNetworkNode
                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        OAS_Location = OAS_Location & "." & m_RemoteSCADAHostNameSelected
                    End If
                    m_UpdateValueTimer.Enabled = True
                    Exit Sub
                End If
                Dim GroupPathName As String = GroupPath
                Dim TagName As String = newName
                Dim GroupTagName As String
                If GroupPathName <> "" Then
                    GroupTagName = GroupPathName & "." & TagName
                Else
                    GroupTagName = TagName
                End If
                ' Repeats the existence check using the final combined name, which for group tags
                ' is GroupPath & "." & TagName.
                Dim tagExisted As Boolean = m_TagTreeViewItems.ContainsKey(GroupTagName)
                If tagExisted Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("New Tag Name already exists.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                Dim user As ClassUserAndPassword
                Dim netUser As ClassUserAndPassword
                ' Two credential sets are used. user authenticates the configuration request
                ' inside the payload, and netUser secures the transport call.
                user = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                netUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                m_NameChanged = False
                m_ApplyChanges = False

                ' Version numbers compare with m_LastSelectedWelreZoVersionBaseOrRemoteSCADA.
                ' This branch sends one request holding the new full name (StringValue1) and the
                ' source tag's Tag (StringValue2).
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 306 And m_OPCWCF.UseProtobuf() Then

                    ' This path sends the full dotted name, so the group prefix is added here. The
                    ' older path adds it only after ServiceAddTag.
                    If GroupPathName <> "" Then
                        TagName = GroupPathName & "." & TagName
                    End If
                    ' This command needs the source item's Tag value. If the remembered key could
                    ' not be resolved to an item, the duplicate stops here.
                    If configItem Is Nothing Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Select tag to duplicate", "Error", MessageBoxButton.OK, MessageBoxImage.Information)
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub
                    End If
                    Dim tagToDuplicate As String = configItem.Tag

                    Dim memStr As New MemoryStream
                    Dim userPassStrings As New Ver_User_Pass_String_String
                    userPassStrings.Version = 1
                    ' Credentials depend on version. Below 311, the plain user name and encrypted
                    ' password are sent. From 311 with a remote host, the name is empty and a
                    ' value computed from both is sent. From 311 locally, both are left unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        userPassStrings.UserName = user.User
                        userPassStrings.EncryptedPassword = user.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            userPassStrings.UserName = ""
                            userPassStrings.EncryptedPassword = ABFunctions.ComputeABAsString(user.User, user.PasswordEncrypted)
                        End If
                    End If
                    userPassStrings.StringValue1 = TagName
                    userPassStrings.StringValue2 = tagToDuplicate

                    ' The request is serialized twice: first the inner request, then the packet
                    ' that carries those bytes as DataAsBytes.
                    Serializer.Serialize(memStr, userPassStrings)
                    Dim bytes() As Byte = memStr.ToArray
                    ' A fresh stream keeps the inner request bytes out of the packet
                    ' serialization.
                    memStr = New MemoryStream
                    Dim packet As New OASPacket
                    ' A remote host selection routes the packet through the remote plugin, with
                    ' the host name in LDCHost. Otherwise the packet goes to the main plugin.
                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        packet.LDCMode = LDC_Handling_Modes.Remote_Request
                        packet.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    packet.CommandNumber = 402
                    packet.DataAsBytes = bytes
                    Serializer.Serialize(memStr, packet)
                    bytes = memStr.ToArray
                    ' The last argument tells the secured call whether the request is for a remote
                    ' host.
                    Dim bytesSecured As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytes, netUser.User, netUser.PasswordEncrypted, Not m_RemoteSCADAHostNameSelected = "")
                    ' The reply is a success flag plus error text. On failure, the timer is
                    ' restored and the tree is left unchanged.
                    Dim resultAndError As Result_And_ErrorString = Serializer.Deserialize(Of Result_And_ErrorString)(New MemoryStream(bytesSecured))
                    If Not resultAndError.Success Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(resultAndError.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Information)
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub
                    End If

                Else
                    ' Legacy call arguments are, in order, the tag name, the property keys and the
                    ' property values.
                    Dim parameters(2) As Object
                    ' The arrays hold Count - 1 entries because the first entry the enumerator
                    ' yields is skipped via isDefault. For example, 5 controls give 4 slots,
                    ' filled at indices 0 to 3.
                    Dim keys(m_controls.Count - 2) As String
                    Dim values(m_controls.Count - 2) As Object
                    Try
                        en = m_controls.GetEnumerator
                        While en.MoveNext
                            Dim temp As KeyValuePair(Of String, OASProp) = en.Current
                            ' isDefault starts True, so the first pass only clears it; every later
                            ' entry is copied at index flag.
                            If Not isDefault Then
                                Try
                                    keys(flag) = temp.Key
                                    Dim prop As New ClassProperty
                                    prop = temp.Value.Prop
                                    ' For properties whose type is Enumerable, the value is read
                                    ' through GetProp rather than the stored Prop.
                                    If prop.PropType Is GetType(Linq.Enumerable) Then prop = temp.Value.GetProp
                                    values(flag) = prop.PropValue
                                    flag += 1S

                                Catch ex As Exception
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & ex.Message, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Error)
                                End Try
                            Else
                                isDefault = False
                            End If
                        End While
                    Finally
                        ' The enumerator is disposed even if filling the arrays throws.
                        en.Dispose()
                    End Try

                    ' The envelope layout depends on the route. With a remote host, the inner
                    ' values go in slot 5; locally, they go in slot 2 (filled below).
                    Dim OASSecure(2) As Object
                    If Not m_RemoteSCADAHostNameSelected = "" Then
                        OASSecure = New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", Nothing}
                    Else
                        OASSecure = New Object() {1, "SecureConfigValues", Nothing}
                    End If
                    Dim OASSecureValues As Object() = {1, user.User, user.PasswordEncrypted, ConfigurationType.ToString, Nothing}
                    Dim MethodCall() As Object = {1, "SetProperties", Nothing}

                    ' The new tag is created first, empty, under its group and bare name. Its
                    ' properties are copied only after this succeeds.
                    If Not ServiceAddTag(GroupPathName, TagName, True) Then
                        m_UpdateValueTimer.Enabled = True
                        Exit Sub
                    End If
                    If GroupPathName <> "" Then
                        TagName = GroupPathName & "." & TagName
                    End If
                    ' Called with the full dotted name once the tag exists, before the request
                    ' arrays are finished.
                    SetProperties(TagName, False)
                    parameters(0) = TagName
                    ' The first value slot is overwritten with the new full name, so it is sent
                    ' alongside keys(0).
                    values(0) = TagName
                    parameters(1) = keys
                    parameters(2) = values

                    ' For example, version 303 uses the encrypted wrapper with command 384, while
                    ' version 301 uses the plain Config_Values with command 65.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim configValuesEncrypted As Config_Values_with_Encryption
                        Dim configValues As Config_Values
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            configValuesEncrypted = New Config_Values_with_Encryption
                            configValuesEncrypted.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                configValuesEncrypted.UserName = user.User
                                configValuesEncrypted.EncryptedPassword = user.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    configValuesEncrypted.UserName = ""
                                    configValuesEncrypted.EncryptedPassword = ABFunctions.ComputeABAsString(user.User, user.PasswordEncrypted)
                                End If
                            End If
                            configValuesEncrypted.ConvertPropertiesVersion = 1
                            configValuesEncrypted.FromConfigApp = True
                            configValuesEncrypted.ConfigType = ConfigurationType.ToString
                        Else
                            configValues = New Config_Values
                            configValues.Version = 1
                            configValues.UserName = user.User
                            configValues.EncryptedPassword = user.PasswordEncrypted
                            configValues.ConvertPropertiesVersion = 1
                            configValues.FromConfigApp = True
                            configValues.ConfigType = ConfigurationType.ToString
                        End If
                        Dim subValues As New Config_Sub_Values
                        subValues.Version = 1
                        subValues.MethodName = "SetProperties"
                        Dim setPropertiesRequest As New Config_SetProperties
                        setPropertiesRequest.Name = TagName
                        setPropertiesRequest.ItemNames = keys
                        ' Each raw value is wrapped in OAS_Value so the array can be
                        ' protobuf-serialized, keeping the same order as keys.
                        Dim OASValues(values.Length - 1) As OAS_Value
                        Dim i As Integer
                        For i = 0 To values.Length - 1
                            OASValues(i) = New OAS_Value(values(i))
                        Next
                        setPropertiesRequest.FENREVELValues = OASValues
                        Dim memStr As New MemoryStream
                        ' The payload is nested in layers. The set-properties request goes into
                        ' the sub-values, the sub-values go into the config values, and the config
                        ' values go into the packet.
                        Serializer.Serialize(memStr, setPropertiesRequest)
                        Dim bytes0() As Byte = memStr.ToArray
                        subValues.PackedValueFromRequest = bytes0
                        Dim memStr2 As New MemoryStream
                        Serializer.Serialize(memStr2, subValues)
                        Dim bytes As Byte() = memStr2.ToArray
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            configValuesEncrypted.SetPackedValueFromRequest(bytes)
                        Else
                            configValues.PackedValueFromRequest = bytes
                        End If
                        ' The stream is reused for the outer config wrapper, so a new instance is
                        ' needed to avoid appending to the earlier bytes.
                        memStr = New MemoryStream
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            Serializer.Serialize(memStr, configValuesEncrypted)

                        Else
                            Serializer.Serialize(memStr, configValues)
                        End If
                        Dim bytes2() As Byte = memStr.ToArray
                        Dim memStr3 As New MemoryStream
                        Dim packet As New OASPacket
                        If Not m_RemoteSCADAHostNameSelected = "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' In this case the config bytes are additionally packed with a key
                        ' computed from the credentials and the base instance ID before they go
                        ' into the packet.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                            packet.CommandNumber = 1384S
                            bytes2 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(user.User, user.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), bytes2)
                        ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                            packet.CommandNumber = 384S
                        Else
                            packet.CommandNumber = 65S
                        End If
                        packet.DataAsBytes = bytes2
                        Serializer.Serialize(memStr3, packet)
                        Dim bytes1() As Byte = memStr3.ToArray
                        Dim bytesSecured As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytes1, netUser.User, netUser.PasswordEncrypted, Not m_RemoteSCADAHostNameSelected = "")
                        Dim networkErrorOccurred As Boolean = False
                        ' From 311, the reply is unpacked with the same computed key. The second
                        ' argument is the computed credential value for a remote host, or the base
                        ' instance ID locally.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            Dim ServerInstanceIDString As String = ""
                            If Not m_RemoteSCADAHostNameSelected = "" Then
                                ServerInstanceIDString = ABFunctions.ComputeABAsString(user.User, user.PasswordEncrypted)
                            Else
                                ServerInstanceIDString = m_OPCWCF.BaseInstanceID()
                            End If
                            Try
                                bytesSecured = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(user.User, user.PasswordEncrypted), ServerInstanceIDString, bytesSecured)
                            Catch ex As Exception
                                Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Error setting default configuration file.", MessageBoxButton.OK, MessageBoxImage.Information)
                                ' An unpack failure skips result parsing, but the tree refresh
                                ' below still runs.
                                networkErrorOccurred = True
                            End Try
                        End If
                        If Not networkErrorOccurred Then
                            Dim memStream As New MemoryStream(bytesSecured)
                            ' The result type must match the request form, so the same 303
                            ' threshold is used for the reply as for the request.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                                Dim resultEncrypted As Config_Values_Result_with_Encryption = Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(memStream)
                                ' A failed set-properties result only shows the error text. The
                                ' new tag already exists, so the refresh still follows.
                                If Not resultEncrypted.Success Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Error " & resultEncrypted.ErrorString, "Error setting default configuration file", MessageBoxButton.OK, MessageBoxImage.Information)
                                End If
                            Else
                                Dim configResult As Config_Values_Result = Serializer.Deserialize(Of Config_Values_Result)(memStream)
                                If Not configResult.Success Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Error " & configResult.ErrorString, "Error setting default configuration file", MessageBoxButton.OK, MessageBoxImage.Information)
                                End If
                            End If
                        End If
                    Else
                        ' The legacy path serializes the method call into the credentials array,
                        ' then places that array in the route-specific slot of the envelope.
                        MethodCall(2) = parameters
                        OASSecureValues(4) = ClassByteConvert.ToByte(MethodCall)
                        If Not m_RemoteSCADAHostNameSelected = "" Then
                            OASSecure(5) = OASSecureValues
                        Else
                            OASSecure(2) = OASSecureValues
                        End If

                        Dim obj() As Object
                        Try
                            ' The whole envelope is converted to bytes, sent, and the reply
                            ' converted back to an object array. Any exception aborts before the
                            ' tree is touched.
                            obj = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(OASSecure)))

                        Catch ex As Exception
                            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot set properties from the " & ModuleNetworkConnect.OEM_Engine_Service & " at " & m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString, "Connect to " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                            m_UpdateValueTimer.Enabled = True
                            Exit Sub
                        End Try
                        If obj Is Nothing Then
                            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot set properties to the " & ModuleNetworkConnect.OEM_Engine_Service & " at " & m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString, "Connect to " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                            m_UpdateValueTimer.Enabled = True
                            Exit Sub
                        Else
                            ' The reply's first element is the status text; when it is not
                            ' "Success", the second element holds the error message.
                            If obj(0).ToString <> "Success" Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Error " & obj(1).ToString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                                m_UpdateValueTimer.Enabled = True
                                Exit Sub
                            End If
                        End If

                    End If

                End If
                ' The group's children are reloaded so the new tag appears, then it is scrolled
                ' into view and recorded as the selected tag.
                If GroupPathName <> "" Then
                    ShowGroupTags(GroupPathName, parentTVI)
                    Me.BringIntoView(m_TagTreeViewItems(TagName))
                    Me.m_TreeViewLastSelectedTag = TagName
                    m_TagSelected = True
                    ' skipSelectChange is raised only while the parent is deselected, and
                    ' TagSelected is then called directly for the new tag.
                    skipSelectChange = True
                    parentTVI.IsSelected = False
                    skipSelectChange = False
                    TagSelected()
                    Me.m_TreeViewLastSelectedTag = TagName
                Else
                    ' Root tags are reloaded with an empty path and no parent item, and the first
                    ' top-level TV item is the one deselected.
                    Dim GroupPath2a As String = ""
                    Dim parentTVI2a As TreeViewItem = Nothing
                    ShowGroupTags(GroupPath2a, parentTVI2a)
                    Me.BringIntoView(m_TagTreeViewItems(TagName))
                    Me.m_TreeViewLastSelectedTag = TagName
                    m_TagSelected = True
                    Dim parentTVI2 As TreeViewItem = Me.TV.Items(0)
                    skipSelectChange = True
                    parentTVI2.IsSelected = False
                    skipSelectChange = False
                    TagSelected()
                End If
                ' Set only after a duplicate gets this far, including when the set-properties
                ' reply reported an error.
                PromptForSaveChanges = True
                m_UpdateValueTimer.Enabled = True
            End If
        End If
    End Sub

End Class
