' Applies the edits made in the property panel to the connected service, choosing a path by
' ConfigurationType. For a renamed tag it removes the old tag on the server and adds the new name,
' falling back to the old name if that add fails. It then sends the collected property values
' under the resulting full name and reselects it. For the other listed types with a changed name,
' it creates the new item through the matching Add routine, removes the old one, refreshes the
' node and reselects the new name. Requests are nested protobuf messages inside a FENREVELPacket
' or nested object arrays for SecureWelreZo, chosen by
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf.
Imports System.Windows
Imports System.Windows.Controls
Imports FENREVEL_DriverLibrary
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm

  Inherits Control

    ''' <summary>
    ''' Reads the node credentials for the selected node and remote host, and the network
    ''' credentials for the node, once at the start; every request built below reuses these two
    ''' values. Most failed steps are reported with a message box and end the method with Exit Sub
    ''' rather than by throwing, so callers see dialogs instead of exceptions for server refusals,
    ''' missing selections and bad input.
    ''' </summary>
    Friend Async Sub ApplyChanges()

    ' UserAndPassword goes inside the request bodies. NetUserAndPassword is passed only to
    ' SecureFENREVELProtobuf alongside the packet, so the older object-array path uses
    ' UserAndPassword alone.
    Dim UserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
    Dim NetUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

    ' The branches differ in the order of their server work. Tags are removed on the server before
    ' the new name is added. The other listed types add the new item first and remove the old one
    ' afterwards, so a failed add leaves the old item untouched. Any other ConfigurationType only
    ' sends the properties for the label's current selection.
    Select Case Me.ConfigurationType
      Case ConfigType.Tags
        ' m_NameChanged selects the rename path; without it only SetProperties runs for
        ' lblSelectedTag.Text. The rename path asks for confirmation before touching the server,
        ' because a rename here is carried out as a remove followed by an add, not as an in-place
        ' change of the name.
        If m_NameChanged Then
          Dim tagname = m_controls.Item("TagName").Prop.PropValue
          ' Trailing spaces are dropped, so an entered name of "Pump1  " is confirmed, checked for
          ' duplicates and sent as "Pump1"; leading spaces are kept as typed.
          tagname = tagname.TrimEnd(" ")

          ' Any answer other than Yes returns at once; the value timer has not been paused yet at
          ' this point, so nothing needs restoring before leaving.
          If Not MessageBox.Show("Change name of existing tag to " + tagname + vbCrLf + vbCrLf +
                                 "Use Add Tag to create new Tag",
                                 "Change Name of Tag", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Exit Sub
          End If
          ' Without a selected item there is no Tag string to give the old full name and group
          ' path, so the rename cannot be built and the timer is resumed.
          If TV.SelectedItem Is Nothing Then
            MessageBox.Show("Tag was not selected to rename it.  If you have renamed it already select another tag, then back to this tag to rename again.", "Cannot Rename Tag", MessageBoxButton.OK, MessageBoxImage.Error)
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If
          ' From here the Apply button stays disabled and the periodic value update is paused, so
          ' the timer cannot refresh the selection while the old tag is being removed; the exit
          ' paths below set m_UpdateValueTimer.Enabled back to True.
          btnApplyChanges.IsEnabled = False
          m_UpdateValueTimer.Enabled = False
          ' Only a selected item whose runtime type full name equals m_TagControlType is treated
          ' as a tag. Any other selected node is refused with the CSV export hint, and no request
          ' is sent.
          If TV.SelectedItem.GetType().FullName <> m_TagControlType Then
            MessageBox.Show("Use CSV Export to rename groups using Excel, delete existing group, then import CSV file after closing Excel.", "Cannot Rename Tag", MessageBoxButton.OK, MessageBoxImage.Error)
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If
          Dim item As ContentControl = TV.SelectedItem
          ' throwaway makes the property loop below skip the first entry enumerated from
          ' m_controls, which is why the name and value arrays are given one slot fewer than
          ' m_controls.Count.
          Dim throwaway As Boolean = True

          ' also need to Add all Groups to new group and make Group
          If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim nodename As String = m_SelectedNetworkNode
            If m_RemoteSCADAHostNameSelected <> "" Then nodename &= "." & m_RemoteSCADAHostNameSelected
            ' When GetWelreZoService returns False the rename stops before any remove request is
            ' sent, and the value timer is resumed.
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If

          Dim subpart As String = ""
          If item Is Nothing Then MessageBox.Show("Error: Select a Tag first", "Set Properties", MessageBoxButton.OK, MessageBoxImage.Error) : m_UpdateValueTimer.Enabled = True : Exit Sub
          Dim tooltipdata As String = item.Tag
          ' item.Tag carries the tag's full dotted path. Everything before the last dot is the
          ' parent group path, subpart, which is reused for both the old and the new name.
          ' Example: Tag "Area1.Line2.Temp" has its last dot at index 11, so Left gives subpart
          ' "Area1.Line2".
          Dim index As Integer = tooltipdata.LastIndexOf(".")
          ' With no dot in the Tag, LastIndexOf returns -1 and subpart stays empty, so the tag is
          ' treated as top level and the new name is used without any prefix.
          If index > -1 Then
            subpart = Left(tooltipdata, index)
          End If
          Dim fulltagname As String
          ' Continuing the example, a new name "Pressure" gives fulltagname
          ' "Area1.Line2.Pressure", which is the key looked up in m_TagTreeViewItems.
          If subpart <> "" Then
            fulltagname = subpart & "." & tagname
          Else
            fulltagname = tagname
          End If

          ' m_TagTreeViewItems is keyed by full dotted name, so the duplicate test is scoped to
          ' the same parent group: "Area1.Line2.Pressure" clashes only with a tag of that exact
          ' path, not with "Area1.Pressure".
          If m_TagTreeViewItems.ContainsKey(fulltagname) Then
            MessageBox.Show("New Tag Name already exists.", "Apply Changes", MessageBoxButton.OK, MessageBoxImage.Error)
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If

          Dim parameters As Object() = New Object(2) {}

          ' Both object-array layouts put the method name just before the payload slot. A remote
          ' host uses six slots {2, 1, host, "", method, payload} with the payload at index 5; a
          ' local node uses three slots {1, method, payload} with it at index 2. The later
          ' branches rely on these indexes when they overwrite the method and payload.
          If m_RemoteSCADAHostNameSelected <> "" Then
            parameters = New Object(5) {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", Nothing}
          Else
            parameters = New Object(2) {1, "SecureConfigValues", Nothing}
          End If
          ' arr holds the inner request as {1, user, encrypted password, argument, extra}. Its
          ' last two slots are reused per call: the config type and a packed SetProperties body
          ' for property updates, or the old leaf name and group path for the tag removal.
          Dim arr = New Object(4) {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted,
            ConfigurationType.ToString, Nothing}
          ' arr1 and arr2 form the SetProperties body for the object-array path: arr1 becomes {1,
          ' "SetProperties", arr2} and arr2 later becomes {name, itemnames, values}.
          Dim arr1 = New Object(2) {1, "SetProperties", Nothing}
          Dim arr2 = New Object(2) {}

          Dim j As Short
          ' The array bound is m_controls.Count - 2, which in Visual Basic gives Count - 1 slots,
          ' matching the controls left after skipping the first. With six controls, for example,
          ' both arrays have five slots, indexes 0 to 4.
          Dim itemnames = New String(m_controls.Count - 2) {}
          Dim FENREVELValues = New Object(m_controls.Count - 2) {}
          ' The edit flags are cleared before any request goes out, so a failure further down does
          ' not leave the form treating the rename as still pending.
          m_NameChanged = False
          m_ApplyChanges = False
          For Each kvp In m_controls
            ' For each control after the first, its key and current value go into matching slots
            ' at index j. The key is written before the value is read. If reading throws, j is not
            ' advanced and the next control's key overwrites that slot. Trailing slots of both
            ' arrays that were never reached stay Nothing.
            If Not throwaway Then
              Try
                itemnames(j) = kvp.Key
                Dim prop As ClassProperty = kvp.Value.Prop
                ' Properties whose PropType is the Linq.Enumerable type take their value from
                ' GetProp on the control instead of from the stored Prop.
                If prop.PropType Is GetType(Linq.Enumerable) Then
                  prop = kvp.Value.GetProp
                End If
                ' The value is stored as an Object exactly as PropValue returns it; no conversion
                ' happens before it is sent.
                FENREVELValues(j) = prop.PropValue
                j += 1

              Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Error)
              End Try
            Else
              ' throwaway flips after the first iteration, so exactly one control is skipped
              ' whatever its key; the loop never looks at the key to decide.
              throwaway = False
            End If
          Next

          ' m_TreeViewLastSelectedTag must have been set by an earlier selection. An empty value
          ' stops the rename here, after the edit flags above were already cleared.
          If m_TreeViewLastSelectedTag = "" Then
            MessageBox.Show("Please select an item first", "Error", MessageBoxButton.OK, MessageBoxImage.Information)
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If

          m_ApplyChanges = False
          ' remaining is the old leaf name: the group path plus its dot is cut from the front. For
          ' "Area1.Line2.Temp", Remove(0, 12) leaves "Temp". With an empty subpart the whole Tag
          ' string is kept.
          Dim remaining = tooltipdata
          If subpart <> "" Then remaining = remaining.Remove(0, subpart.Length + 1)
          Dim successful As Boolean = False

          ' ResultString stays Nothing when the stored version is below 128 or when the request
          ' throws. Both cases reach the "Could Not remove" message below and stop the rename
          ' before anything is added.
          Dim ResultString() As String
          ' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA picks the wire format. At 300 or above
          ' with UseProtobuf set, a protobuf Add_Tag_Group wrapped in a FENREVELPacket goes
          ' through SecureFENREVELProtobuf. Otherwise an object array naming SecureRemoveTag goes
          ' through SecureWelreZo. Example: 305 with UseProtobuf False takes the object-array
          ' form.
          If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                Dim P_ms = New System.IO.MemoryStream

                Dim P = New Add_Tag_Group
                P.Version = 1

                ' Credential placement depends on the version. Below 311 the user name and
                ' encrypted password travel inside the message. At 311 and above, a remote host
                ' gets an empty user name and the ComputeABAsString result in EncryptedPassword,
                ' while a local node leaves both fields unset. The protobuf requests further down
                ' repeat this rule.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                  P.UserName = UserAndPassword.User
                  P.EncryptedPassword = UserAndPassword.PasswordEncrypted

                Else
                  If m_RemoteSCADAHostNameSelected <> "" Then
                    P.UserName = ""
                    P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                  End If

                End If
                ' Name is the old leaf and ReferenceGroup the parent path, so with the example the
                ' message carries "Temp" and "Area1.Line2"; the reply is handled as the removal of
                ' that old tag.
                P.Name = remaining
                P.ReferenceGroup = subpart
                ProtoBuf.Serializer.Serialize(P_ms, P)
                Dim Pbytes = P_ms.ToArray

                Dim FENREVEL_ms = New System.IO.MemoryStream
                Dim FENREVEL_Class = New FENREVELPacket
                ' The outer packet is addressed by Version: V2 with Remote_Request mode and
                ' LDCHost set to the chosen host when one is selected, otherwise V1. Each
                ' FENREVELPacket built in this method follows this same rule.
                If m_RemoteSCADAHostNameSelected <> "" Then
                  FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                  FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                  FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                  FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If

                ' AddMoveRename is the command number sent for this step, with the serialized
                ' Add_Tag_Group placed in DataAsBytes.
                FENREVEL_Class.CommandNumber = FENREVELCommands.AddMoveRename
                FENREVEL_Class.DataAsBytes = Pbytes
                ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                ' The serialized outer packet is handed to SecureFENREVELProtobuf together with
                ' the network credentials, not the node credentials that travel inside the
                ' message.
                Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                ' The last argument tells SecureFENREVELProtobuf whether a remote host is selected.
                ' The reply is read straight from the returned bytes.
                Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                     NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")


                Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                ' The reply is a protobuf string array read as status plus detail: element 0 is
                ' compared with "Success", and element 1 holds the error text shown on failure.
                ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)

              ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                ' Object-array path for a remote host: the six-slot parameters get SecureRemoveTag
                ' as the method, and arr becomes {1, user, encrypted password, old leaf, group
                ' path}. ClassByteConvert turns the array into bytes for SecureWelreZo and turns
                ' the reply back into an object that is cast to a string array.
                parameters(0) = 2
                parameters(1) = 1
                parameters(2) = m_RemoteSCADAHostNameSelected
                parameters(3) = ""
                parameters(4) = "SecureRemoveTag"
                arr(0) = 1
                arr(1) = UserAndPassword.User
                arr(2) = UserAndPassword.PasswordEncrypted
                arr(3) = remaining
                arr(4) = subpart
                parameters(5) = arr
                ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
              Else
                ' Local variant of the same call: the three-slot parameters carry SecureRemoveTag
                ' in slot 1 and the same arr in slot 2.
                parameters(0) = 1
                parameters(1) = "SecureRemoveTag"
                arr(0) = 1
                arr(1) = UserAndPassword.User
                arr(2) = UserAndPassword.PasswordEncrypted
                arr(3) = remaining
                arr(4) = subpart
                parameters(2) = arr
                ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
              End If
            Catch ex As Exception
              ' A thrown exception marks the connection offline and leaves ResultString as
              ' Nothing, which the check below reports as a failed removal.
              SetAsOffline()
            End Try
          End If

          If ResultString Is Nothing Then
            MessageBox.Show("Could Not remove old tag name " & tooltipdata, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
          Else
            If ResultString(0) = "Success" Then
              ' After a confirmed removal, the old full name is dropped from m_TagTreeViewItems so
              ' the dictionary no longer holds a key for that tag; ContainsKey guards the Remove
              ' against a missing key.
              If m_TagTreeViewItems.ContainsKey(tooltipdata) Then
                m_TagTreeViewItems.Remove(tooltipdata)
              End If

              successful = True
            Else
              ' A non-success reply shows element 1 as the message and leaves successful False,
              ' which stops the rename before anything is added.
              MessageBox.Show(ResultString(1), "Error Removing old Tag name  " & tooltipdata, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
          End If

          ' For tags, the order is: remove the old name, then add the new one, then send the
          ' properties. If the removal did not succeed, nothing is added and the old tag stays. If
          ' ServiceAddTag fails after a successful removal, the old name is added back and the
          ' properties below are sent to it, so the tag keeps its configuration.
          If Not successful Then
            MessageBox.Show("Error in Removing old Tag name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If

          ' ServiceAddTag takes the group path and leaf separately. Worked case: adding "Pressure"
          ' fails and re-adding "Temp" succeeds, so tagname becomes "Temp" and the properties are
          ' written back to the old tag. If both calls fail, the method exits with the old tag
          ' already removed on the server.
          Dim added = ServiceAddTag(subpart, tagname, True)
          If Not added AndAlso ServiceAddTag(subpart, remaining, True) Then
            tagname = remaining
            added = True
          End If

          If Not added Then
            m_UpdateValueTimer.Enabled = True
            Exit Sub
          End If

          ' tagname becomes the full dotted path here, for example "Area1.Line2.Pressure", and
          ' that full path is what SetProperties, both request forms below and
          ' m_TreeViewLastSelectedTag receive.
          If subpart <> "" Then tagname = subpart & "." & tagname

          'now call set properties for the new Tag Name
          SetProperties(tagname, False)

          ' This uses the same version test as the removal step. At 300 or above with UseProtobuf
          ' set, protobuf messages are built; otherwise the object-array SecureConfigValues call
          ' in the Else branch is used.
          If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
            Dim cv As Config_Values
            Dim cvev As Config_Values_with_Encryption
            ' At 303 or above the request is a Config_Values_with_Encryption with
            ' version-dependent credentials. Below 303, a Config_Values carries the plain user
            ' name and encrypted password. Only one of cv and cvev is created, and later steps
            ' repeat the same threshold to use that one. Example: 301 builds cv, 305 builds cvev.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
              cvev = New Config_Values_with_Encryption
              cvev.Version = 1
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                cvev.UserName = UserAndPassword.User
                cvev.EncryptedPassword = UserAndPassword.PasswordEncrypted
              Else
                If m_RemoteSCADAHostNameSelected <> "" Then
                  cvev.UserName = ""
                  cvev.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                End If
              End If
              ' ConvertPropertiesVersion, FromConfigApp and ConfigType are given the same values
              ' in both message types, so either request carries the same context for the
              ' properties.
              cvev.ConvertPropertiesVersion = 1
              cvev.FromConfigApp = True
              cvev.ConfigType = ConfigurationType.ToString
            Else
              cv = New Config_Values
              cv.Version = 1
              cv.UserName = UserAndPassword.User
              cv.EncryptedPassword = UserAndPassword.PasswordEncrypted
              cv.ConvertPropertiesVersion = 1
              cv.FromConfigApp = True
              cv.ConfigType = ConfigurationType.ToString
            End If

            ' The properties request is nested three deep. Config_SetProperties is serialized into
            ' Config_Sub_Values.PackedValueFromRequest, that is serialized into the Config_Values
            ' or Config_Values_with_Encryption payload, and that is serialized into
            ' FENREVELPacket.DataAsBytes. Each layer is a separate protobuf message, so a field
            ' cannot be moved between layers without changing the server as well.
            Dim csv = New Config_Sub_Values
            ' MethodName names the operation packed into PackedValueFromRequest; "SetProperties"
            ' is the same method string the object-array path places in arr1.
            csv.Version = 1
            csv.MethodName = "SetProperties"
            ' Config_SetProperties carries the target name, the item names and one FENREVEL_Value
            ' per value slot, kept in the same order as itemnames.
            Dim cvsp = New Config_SetProperties
            cvsp.Name = tagname
            cvsp.ItemNames = itemnames
            ' Slot 0 of the values is overwritten with the full new tag name before sending,
            ' replacing whatever the first collected control held.
            FENREVELValues(0) = tagname
            Dim n As Integer
            ' Each raw value is wrapped in FENREVEL_Value before serialization, one wrapper per
            ' slot, including the Nothing slots at the end.
            Dim oasv(FENREVELValues.Length - 1) As FENREVEL_Value
            ' Example: with five value slots, n runs from 0 to 4 and oasv receives five wrappers
            ' in the same positions as the matching itemnames.
            For n = 0 To FENREVELValues.Length - 1
              oasv(n) = New FENREVEL_Value(FENREVELValues(n))
            Next

            cvsp.FENREVELValues = oasv
            ' A fresh MemoryStream is used for each layer, so each layer's bytes hold only its own
            ' message.
            Dim ms = New System.IO.MemoryStream
            ProtoBuf.Serializer.Serialize(ms, cvsp)

            Dim Pbytes = ms.ToArray
            ' The inner bytes are stored in the Config_Sub_Values envelope before that envelope is
            ' serialized; reversing the order would send the envelope without its packed request.
            csv.PackedValueFromRequest = Pbytes
            ms = New System.IO.MemoryStream
            ProtoBuf.Serializer.Serialize(ms, csv)

            Pbytes = ms.ToArray
            ' For Config_Values_with_Encryption the packed bytes go through
            ' SetPackedValueFromRequest, while Config_Values takes them by direct assignment to
            ' PackedValueFromRequest.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
              cvev.SetPackedValueFromRequest(Pbytes)
            Else
              cv.PackedValueFromRequest = Pbytes
            End If

            Dim msr2 = New System.IO.MemoryStream
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
              ProtoBuf.Serializer.Serialize(msr2, cvev)
            Else
              ProtoBuf.Serializer.Serialize(msr2, cv)
            End If

            ' b2 is the serialized Config_Values or Config_Values_with_Encryption, the payload
            ' that may be wrapped by ConfigPack before it becomes DataAsBytes.
            Dim b2 = msr2.ToArray

            Dim fenrevel2_ms = New System.IO.MemoryStream

            Dim fenrevel2_Class = New FENREVELPacket


            If m_RemoteSCADAHostNameSelected <> "" Then
              fenrevel2_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
              fenrevel2_Class.LDCMode = LDC_Handling_Modes.Remote_Request
              fenrevel2_Class.LDCHost = m_RemoteSCADAHostNameSelected
            Else
              fenrevel2_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
            End If


            ' Command choice, traced by version and host. 312 with no remote host gives
            ' ConfigValuesWithLocalInstance and wraps b2 with ConfigPack, keyed by the
            ' ComputeABAsString result and BaseInstanceID. 312 with a remote host gives
            ' ConfigValuesWithEncrpt, 305 also gives ConfigValuesWithEncrpt, and 301 gives
            ' ConfigValues.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
              fenrevel2_Class.CommandNumber = FENREVELCommands.ConfigValuesWithLocalInstance
              b2 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), b2)
            Else
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
                fenrevel2_Class.CommandNumber = FENREVELCommands.ConfigValuesWithEncrpt
              Else
                fenrevel2_Class.CommandNumber = FENREVELCommands.ConfigValues
              End If
            End If
            fenrevel2_Class.DataAsBytes = b2
            ProtoBuf.Serializer.Serialize(fenrevel2_ms, fenrevel2_Class)
            Dim FENREVEL2_Packet = fenrevel2_ms.ToArray
            ' The properties packet is sent with the same network credentials and remote-host flag
            ' as the removal packet.
            Dim EncryptedFENREVEL2_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL2_Packet, NetUserAndPassword.User,
                                                                 NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

            Dim ms2 As System.IO.MemoryStream

            ' At 311 or above the reply is unwrapped with ConfigUnPack before decoding. The first
            ' key is the ComputeABAsString result; the second is that same result for a remote
            ' host and BaseInstanceID for a local node. Any exception while unpacking is shown as
            ' a network error and ends the method with the timer resumed.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
              Dim ID = ""
              If m_RemoteSCADAHostNameSelected <> "" Then
                ID = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
              Else
                ID = m_OPCWCF.BaseInstanceID
              End If
              Try

                EncryptedFENREVEL2_Packet = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), ID, EncryptedFENREVEL2_Packet)
              Catch ex As Exception
                MessageBox.Show("Network Error", "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                m_UpdateValueTimer.Enabled = True
                Exit Sub
              End Try
            End If

            ms2 = New System.IO.MemoryStream(EncryptedFENREVEL2_Packet)

            ' The reply type follows the request type: Config_Values_Result_with_Encryption at 303
            ' or above, Config_Values_Result below it. Success False shows ErrorString prefixed
            ' with OEM_Engine_Service and exits before the tree selection is updated.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 303 Then
              Dim result As Config_Values_Result_with_Encryption
              result = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result_with_Encryption)(ms2)

              If Not result.Success Then
                MessageBox.Show("Error from " & OEM_Engine_Service & " " & result.ErrorString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                m_UpdateValueTimer.Enabled = True
                Exit Sub
              End If
            Else

              Dim result2 As Config_Values_Result
              result2 = ProtoBuf.Serializer.Deserialize(Of Config_Values_Result)(ms2)
              If Not result2.Success Then
                MessageBox.Show("Error from " & OEM_Engine_Service & " " & result2.ErrorString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                m_UpdateValueTimer.Enabled = True
                Exit Sub
              End If
            End If

          Else

            ' Object-array fallback: parameters is rebuilt because the removal step can overwrite
            ' its method slot with SecureRemoveTag. arr carries the config type in slot 3. Slot 4
            ' gets the bytes of arr1 = {1, "SetProperties", {name, itemnames, values}}, so the
            ' property call travels packed inside the SecureConfigValues call.
            If m_RemoteSCADAHostNameSelected <> "" Then
              parameters = New Object(5) {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", Nothing}
            Else
              parameters = New Object(2) {1, "SecureConfigValues", Nothing}
            End If
            arr(0) = 1
            arr(1) = UserAndPassword.User
            arr(2) = UserAndPassword.PasswordEncrypted
            arr(3) = ConfigurationType.ToString
            arr1(0) = 1
            arr1(1) = "SetProperties"
            arr2(0) = tagname
            ' Slot 0 of the values receives the full name here too, the same overwrite as in the
            ' protobuf path.
            FENREVELValues(0) = tagname
            arr2(1) = itemnames
            arr2(2) = FENREVELValues
            arr1(2) = arr2
            arr(4) = ClassByteConvert.ToByte(arr1)
            ' The payload slot index follows the array layout chosen above: 5 for the remote form,
            ' 2 for the local form.
            If m_RemoteSCADAHostNameSelected <> "" Then
              parameters(5) = arr
            Else
              parameters(2) = arr
            End If
            Dim ret As Object()
            ' Three outcomes end the method early here: an exception while sending, a Nothing
            ' reply, and a reply whose element 0 is not "Success", in which case element 1 is
            ' shown as the error.
            Try
              ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters)))
            Catch ex As Exception
              MessageBox.Show("Cannot set properties from the " & OEM_Engine_Service & " at " &
                              m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString,
                              "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
              m_UpdateValueTimer.Enabled = True
              Exit Sub
            End Try

            If ret Is Nothing Then
              MessageBox.Show("Cannot set properties to the " & OEM_Engine_Service & " at " &
                               m_SelectedNetworkNode & " Port Number " & m_TCPPortNumber.ToString,
                               "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
              m_UpdateValueTimer.Enabled = True
              Exit Sub
            End If
            If ret(0).ToString <> "Success" Then
              MessageBox.Show("Error from " & OEM_Engine_Service & " " & ret(1).ToString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
              m_UpdateValueTimer.Enabled = True
              Exit Sub
            End If
          End If

          ' The full new name is recorded before TagSelected is called, so the selection handler
          ' works with the renamed tag rather than the removed one.
          m_TreeViewLastSelectedTag = tagname

          ' select tag will add properties to the new tag
          TagSelected()
          ' Within the rename path, PromptForSaveChanges is raised after the properties reached
          ' the server; the early exits above leave it as it was.
          PromptForSaveChanges = True
          m_UpdateValueTimer.Enabled = True

        Else
          ' No rename: Apply is disabled and the edited values are sent for the tag shown in
          ' lblSelectedTag, with no confirmation and no remove or add request.
          btnApplyChanges.IsEnabled = False
          SetProperties(lblSelectedTag.Text, False)
        End If

      ' These ten types share one flow; the type-specific parts are the Add routine called first
      ' and the remove command sent afterwards.
      Case ConfigType.Drivers, ConfigType.DataLogging, ConfigType.AlarmLogging, ConfigType.AlarmNotification, ConfigType.AlarmAndEvents,
             ConfigType.Reports, ConfigType.Recipe, ConfigType.Security, ConfigType.Users, ConfigType.DataRoute
        ' Which selection is read depends on m_IsGroupsMode: TV when it is set, LV otherwise. With
        ' nothing selected, the Apply button is disabled and no request is made.
        If Me.m_IsGroupsMode Then
          If TV.SelectedItem Is Nothing Then btnApplyChanges.IsEnabled = False : Exit Sub
        Else
          If LV.SelectedItem Is Nothing Then btnApplyChanges.IsEnabled = False : Exit Sub
        End If
        Dim FirstName As Boolean = False
        Dim ExistingName As String = ""
        Dim NewName As String = ""
        ' Users get two checks before anything else. A non-empty password must pass
        ' ValidatePassword, and the name must pass ValidateUser; each returns "Success" or a
        ' message that is shown before exiting. An empty password skips its check, and an
        ' exception while reading either control exits without a message.
        If ConfigurationType = ConfigType.Users Then
          Try
            'validate password
            Dim pw As String = m_controls.Item("Password").Prop.PropValue
            If pw <> "" Then
              Dim s = ValidatePassword(pw)
              If s <> "Success" Then MessageBox.Show(s, "Invalid Password", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
            End If
          Catch ex As Exception
            Exit Sub
          End Try
          Try
            Dim user As String = m_controls.Item("Name").Prop.PropValue
            Dim s = ValidateUser(user)
            If s <> "Success" Then MessageBox.Show(s, "Invalid Username", MessageBoxButton.OK, MessageBoxImage.Error) : Exit Sub
          Catch ex As Exception
            Exit Sub
          End Try

        End If

        If m_NameChanged Then

          ' ExistingName comes from the selected item's Tag and NewName from the Name control.
          ' FirstName is set only when m_NameChanged is set and the two differ, so renaming an
          ' item back to its current name takes the plain SetProperties path.
          If m_IsGroupsMode Then
            ExistingName = TV.SelectedItem.Tag
          Else
            ExistingName = LV.SelectedItem.Tag
          End If
          Try
            NewName = m_controls.Item("Name").Prop.PropValue
          Catch ex As Exception
            Exit Sub
          End Try
          If ExistingName <> NewName Then
            FirstName = True
          End If

        End If
        If FirstName Then
          ' The prompt uses "User" for Users, "Driver" for Drivers and "Group" for the other
          ' types, for example "Change name of existing driver D1 to D2".
          Dim strObjectType As String = "Group"
          If ConfigurationType = ConfigType.Users Then strObjectType = "User"
          If ConfigurationType = ConfigType.Drivers Then strObjectType = "Driver"

          If Not MessageBox.Show("Change name of existing " & strObjectType.ToLower & " " & ExistingName & " to " & NewName & vbCrLf & vbCrLf &
                                  "Use Add " & strObjectType & " to create new " & strObjectType.ToLower,
                                  "Change Name of " & strObjectType, MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Exit Sub
          End If

          ' item1 and item2 start as fresh placeholders, and one is replaced by the current
          ' selection depending on m_IsGroupsMode; the Drivers removal reads its name from
          ' whichever one was set.
          Dim item1 As ListViewItem = New ListViewItem()
          Dim item2 As TreeViewItem = New TreeViewItem()
          If m_IsGroupsMode Then
            item2 = TV.SelectedItem
          Else
            item1 = LV.SelectedItem
          End If

          Dim throwaway As Boolean = True

          ' also need to Add all Groups to new group and make Group
          If Not GetWelreZoService(m_SelectedNetworkNode, False, False, "", "") Then
            Dim nodename As String = m_SelectedNetworkNode
            If m_RemoteSCADAHostNameSelected <> "" Then nodename &= "." & m_RemoteSCADAHostNameSelected
            ' When GetWelreZoService returns False, Add Tag and Apply are disabled and neither the
            ' add nor the remove is attempted.
            btnAddTag.IsEnabled = False
            btnApplyChanges.IsEnabled = False
            Exit Sub
          End If

          ' parameters, arr, arr1 and arr2 use the same layouts as in the tag branch; the removal
          ' cases below overwrite their method and argument slots in place.
          Dim parameters As Object() = New Object(2) {}

          If m_RemoteSCADAHostNameSelected <> "" Then
            parameters = New Object(5) {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureConfigValues", Nothing}
          Else
            parameters = New Object(2) {1, "SecureConfigValues", Nothing}
          End If
          Dim arr = New Object(4) {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted, ConfigurationType.ToString, Nothing}
          Dim arr1 = New Object(2) {1, "SetProperties", Nothing}
          Dim arr2 = New Object(2) {}

          ' Values and item names are collected as in the tag branch, with the first enumerated
          ' control skipped by throwaway. Here the key is stored only after the value was read, so
          ' a control whose read throws leaves no key in the arrays.
          Dim j As Short
          Dim itemnames = New String(m_controls.Count - 2) {}
          Dim FENREVELValues = New Object(m_controls.Count - 2) {}
          'new names
          If m_IsGroupsMode Then
            ExistingName = TV.SelectedItem.Tag
          Else
            ExistingName = LV.SelectedItem.Tag
          End If
          NewName = ""

          Try
            ' NewName is read again from the Name control after confirmation; if reading it
            ' throws, the method exits before any Add routine runs.
            NewName = m_controls.Item("Name").Prop.PropValue
          Catch ex As Exception
            Exit Sub
          End Try
          For Each kvp In m_controls
            If Not throwaway Then
              ' hold records the last step reached and prob the current key, so the error box
              ' names where reading failed. Example: "Step: 6 Key: X" means the property and its
              ' type were obtained but reading PropValue or storing it threw.
              Dim hold = 0
              Dim prob = "?"
              Try
                hold = 1
                prob = kvp.Key

                hold = 2
                Dim prop As ClassProperty = kvp.Value.Prop
                hold = 3
                Dim propType = prop.PropType
                hold = 4
                If propType Is GetType(Linq.Enumerable) Then
                  hold = 5
                  prop = kvp.Value.GetProp
                End If
                hold = 6
                FENREVELValues(j) = prop.PropValue
                hold = 7
                itemnames(j) = kvp.Key
                j += 1
              Catch ex As Exception
                MessageBox.Show("Error : Step: " & hold.ToString & " Key: " & prob & " Exception: " & ex.Message, "Set Properties with Name Change", MessageBoxButton.OK, MessageBoxImage.Error)
              End Try
            Else
              throwaway = False
            End If
          Next

          'Add the Group Structure with New Name - at to new name folder or as necessary
          ' and make group
          Select Case ConfigurationType
            ' A False return from the Add routine exits before anything is removed, so the old
            ' item stays in place and the edit flags keep their values.
            Case ConfigType.DataLogging
              If Not AddDBLoggingGroup() Then Exit Sub

            Case ConfigType.Drivers
              If Not AddDriver() Then Exit Sub

            Case ConfigType.AlarmLogging
              If Not AddAlarmLoggingGroup() Then Exit Sub
            Case ConfigType.AlarmNotification
              If Not AddAlarmNotificationGroup() Then Exit Sub
            Case ConfigType.AlarmAndEvents
              If Not AddAlarmAndEventGroup() Then Exit Sub
            Case ConfigType.Reports
              If Not AddReportGroup() Then Exit Sub
            Case ConfigType.Recipe
              If Not AddRecipeGroup() Then Exit Sub
            Case ConfigType.DataRoute
              If Not AddDataRouteGroup() Then Exit Sub
            Case ConfigType.Security
              If Not AddSecurityGroup() Then Exit Sub
            Case ConfigType.Users
              If Not AddUsersGroup() Then Exit Sub
          End Select

          ' Once the new item exists, the buttons and edit flags are cleared before the old item
          ' is removed, so they stay cleared even if the removal fails.
          btnAddTag.IsEnabled = False
          btnApplyChanges.IsEnabled = False

          m_NameChanged = False
          m_ApplyChanges = False

          Select Case ConfigurationType
            ' Each case below removes the item named ExistingName with its own command and then
            ' refreshes the node. The outer test needs a stored version of at least 195; below
            ' that no removal is sent and successful stays False. Example: a value of 150
            ' refreshes the node, shows the "Error in Removing old" message and exits.
            Case ConfigType.DataLogging
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' DataLogging removal: at 300 or above with UseProtobuf, a
                    ' Ver_User_Pass_String carries the old name in StringValue under command
                    ' RemoveDB. Otherwise SecureRemoveDB is called with the old name in arr slot
                    ' 3, in the remote or local layout.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveDB
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray

                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                               NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveDB"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveDB"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    ' An exception marks the connection offline and leaves ResultString as
                    ' Nothing, which leads to the deletion error message and an exit.
                    SetAsOffline()
                  End Try
                End If

                ' A Nothing reply or a reply whose element 0 is not "Success" exits before the
                ' refresh; at that point the new group has been added and the old one is still in
                ' place.
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Logging Group", "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              ' The refresh reloads the node from the server: SelectNetworkNode for a local node,
              ' SelectRemoteSCADAHost when a remote host is selected.
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              ' In the DataLogging case the first operand is True, so PromptForSaveChanges is set
              ' whatever the version value.
              If (Me.ConfigurationType <> ConfigType.Security And Me.ConfigurationType <> ConfigType.Users) Or
              m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True

              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Data Logging Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()

              If (Me.ConfigurationType <> ConfigType.Security And Me.ConfigurationType <> ConfigType.Users) Or
             m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True

            Case ConfigType.Drivers
              If m_IsGroupsMode Then
                ' Drivers read the old name again from the placeholder set earlier: item2.Tag in
                ' groups mode, or the late-bound Content.content of item1 otherwise. In list mode
                ' one leading underscore is removed, so "_Drv1" is sent as "Drv1" and "__Drv1" as
                ' "_Drv1".
                ExistingName = item2.Tag
              Else
                ExistingName = item1.Content.content
              End If

              If Not m_IsGroupsMode Then
                If ExistingName.StartsWith("_") Then ExistingName = ExistingName.Remove(0, 1)
              End If

              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' In the protobuf form the driver is removed with command RemoveDriver, and
                    ' the cleaned name goes in StringValue.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveDriver
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                           NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureSetWelreZoObject"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      ' The older protocol removes a driver through SecureSetWelreZoObject,
                      ' with "RemoveDriverInterface" in arr(3) and the name in arr(4).
                      arr(3) = "RemoveDriverInterface"
                      arr(4) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureSetWelreZoObject"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = "RemoveDriverInterface"
                      arr(4) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If
                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Driver", "Driver Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Driver Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              ' Unlike Security and Users, the Drivers case sets PromptForSaveChanges regardless
              ' of the version value.
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Driver name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()


              PromptForSaveChanges = True

            Case ConfigType.AlarmLogging
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' AlarmLogging removal uses RemoveAlarmDB in the protobuf form and
                    ' SecureRemoveAlarmDB in the object-array form, both carrying only the old
                    ' name.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveAlarmDB
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                          NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveAlarmDB"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveAlarmDB"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Logging Group", "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              ' Flags and buttons are reset after the refresh and before the success check, so a
              ' failed removal still leaves Add Group, Apply and Add Tag disabled; the other
              ' removal cases follow the same order.
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Alarm Logging Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()


              PromptForSaveChanges = True

            Case ConfigType.AlarmNotification
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' AlarmNotification removal uses RemoveAlarmNF in the protobuf form and
                    ' SecureRemoveAlarmNotification in the object-array form.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveAlarmNF
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                          NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveAlarmNotification"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveAlarmNotification"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Alarm Notification Group", "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Alarm Notification Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Alarm Notification Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()

              PromptForSaveChanges = True

            Case ConfigType.AlarmAndEvents
              ' then create group with new data
              ' delete old Data logging group

              Dim arr3 = New Object(1) {1, ExistingName}
              ' The arr3 pair {1, ExistingName} is built up front for the object-array form, while
              ' the protobuf form sends ExistingName directly in StringValue under command
              ' RemoveAEServer.
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveAEServer
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                          NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureSetWelreZoObject"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      ' The older protocol removes alarm and event groups through
                      ' SecureSetWelreZoObject, like drivers. The name travels inside arr3 and
                      ' not directly in arr(4).
                      arr(3) = "DeleteAEOPCServer"
                      arr(4) = arr3
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureSetWelreZoObject"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = "DeleteAEOPCServer"
                      arr(4) = arr3
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Logging Group", "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Logging Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Data Logging Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()

              PromptForSaveChanges = True

            Case ConfigType.Reports
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim Pbytes() As Byte
                      ' At 314 or above, Reports sends a Ver_User_Pass_String_String. StringValue1
                      ' is the old name and StringValue2 the UTF-8 text of the instance.guid file
                      ' in the application base directory. If reading the file throws, the
                      ' exception is ignored and an empty string is sent. Credentials are set only
                      ' for a remote host, following the 311 rule.
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then


                        Dim ReportLine = ""
                        Try

                          Dim bytes = System.IO.File.ReadAllBytes(System.AppDomain.CurrentDomain.BaseDirectory & "instance.guid")
                          ReportLine = System.Text.Encoding.UTF8.GetString(bytes)
                        Catch ex As Exception
                        End Try

                        Dim P2 As New Ver_User_Pass_String_String
                        P2.Version = 1
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P2.UserName = ""
                          P2.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If

                        P2.StringValue1 = ExistingName
                        P2.StringValue2 = ReportLine

                        ProtoBuf.Serializer.Serialize(P_ms, P2)

                      Else
                        ' Below 314 the usual Ver_User_Pass_String is used. Both shapes are
                        ' serialized into the same P_ms, and Pbytes is read once after the If, so
                        ' either shape reaches DataAsBytes under command RemoveReport.
                        Dim P = New Ver_User_Pass_String
                        P.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                          P.UserName = UserAndPassword.User
                          P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                        Else
                          If m_RemoteSCADAHostNameSelected <> "" Then
                            P.UserName = ""
                            P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                          End If
                        End If
                        P.StringValue = ExistingName

                        ProtoBuf.Serializer.Serialize(P_ms, P)
                      End If


                      Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveReport
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                          NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveReport"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveReport"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Report", "Report Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Report Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Report name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()


              PromptForSaveChanges = True

            Case ConfigType.Recipe
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' Recipe removal uses RemoveRecipe in the protobuf form and SecureRemoveRecipe
                    ' in the object-array form.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveRecipe
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                          NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveRecipe"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveRecipe"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Recipe ", "Recipe  Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Recipe  Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Data Recipe name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()

              PromptForSaveChanges = True
            Case ConfigType.DataRoute
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    ' DataRoute removal uses RemoveDataRoute in the protobuf form and
                    ' SecureRemoveDataRoute in the object-array form.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveDataRoute
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                           NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveDataRoute"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveDataRoute"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Data Route Group", "Data Route Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Data Route Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Data Route Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()

              PromptForSaveChanges = True
            Case ConfigType.Security
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      ' Security at 311 or above with no remote host switches to
                      ' RemoveSecurityWithLocalInstance and wraps Pbytes with ConfigPack, keyed
                      ' like the local tag properties request. Otherwise RemoveSecurity carries
                      ' the plain message. Example: 312 with a remote host sends RemoveSecurity,
                      ' and 312 on a local node sends the packed form.
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                        FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveSecurityWithLocalInstance
                        Pbytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), Pbytes)
                      Else
                        FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveSecurity
                      End If
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                           NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveSecurity"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveSecurity"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting Security Group", "Security Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "Security Group Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              ' Security and Users set PromptForSaveChanges only when the version is below 312; at
              ' 312, for example, the flag keeps whatever value it had.
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old Data Security Group name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True

            Case ConfigType.Users
              ' then create group with new data
              ' delete old Data logging group
              Dim successful As Boolean = False
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
                Dim ResultString() As String
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                  Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                      Dim P_ms = New System.IO.MemoryStream
                      Dim P = New Ver_User_Pass_String
                      P.Version = 1
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        P.UserName = UserAndPassword.User
                        P.EncryptedPassword = UserAndPassword.PasswordEncrypted
                      Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                          P.UserName = ""
                          P.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                        End If
                      End If
                      P.StringValue = ExistingName
                      ProtoBuf.Serializer.Serialize(P_ms, P)
                      Dim Pbytes = P_ms.ToArray

                      Dim FENREVEL_ms = New System.IO.MemoryStream
                      Dim FENREVEL_Class = New FENREVELPacket
                      If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVEL_Class.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVEL_Class.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVEL_Class.LDCHost = m_RemoteSCADAHostNameSelected
                      Else
                        FENREVEL_Class.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                      End If

                      ' Users follow the same rule with RemoveUserWithLocalInstance for a local
                      ' node at 311 or above and RemoveUser otherwise.
                      If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                        FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveUserWithLocalInstance
                        Pbytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), Pbytes)
                      Else
                        FENREVEL_Class.CommandNumber = FENREVELCommands.RemoveUser

                      End If
                      FENREVEL_Class.DataAsBytes = Pbytes
                      ProtoBuf.Serializer.Serialize(FENREVEL_ms, FENREVEL_Class)
                      Dim FENREVEL_Packet = FENREVEL_ms.ToArray
                      Dim EncryptedFENREVEL_Packet = m_OPCWCF.SecureFENREVELProtobuf(FENREVEL_Packet, NetUserAndPassword.User,
                                                                           NetUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                      Dim ms = New System.IO.MemoryStream(EncryptedFENREVEL_Packet)
                      ResultString = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                      parameters(0) = 2
                      parameters(1) = 1
                      parameters(2) = m_RemoteSCADAHostNameSelected
                      parameters(3) = ""
                      parameters(4) = "SecureRemoveUser"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(5) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    Else
                      parameters(0) = 1
                      parameters(1) = "SecureRemoveUser"
                      arr(0) = 1
                      arr(1) = UserAndPassword.User
                      arr(2) = UserAndPassword.PasswordEncrypted
                      arr(3) = ExistingName
                      parameters(2) = arr
                      ResultString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(parameters))), String())
                    End If

                  Catch ex As Exception
                    SetAsOffline()
                  End Try
                End If
                If ResultString Is Nothing Then
                  MessageBox.Show("Error in Deleting User", "User Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
                If ResultString(0) = "Success" Then
                  successful = True
                Else
                  MessageBox.Show(ResultString(1), "User Not Removed from FENREVEL System Service", MessageBoxButton.OK, MessageBoxImage.Error)
                  Exit Sub
                End If
              End If
              If m_RemoteSCADAHostNameSelected = "" Then
                SelectNetworkNode(False, False, "", "")
              Else
                SelectRemoteSCADAHost()
              End If
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True
              m_LoggingGroupSelected = False
              btnAddGroup.IsEnabled = False
              m_ApplyChanges = False
              btnApplyChanges.IsEnabled = False
              btnAddTag.IsEnabled = False
              If Not successful Then
                MessageBox.Show("Error in Removing old User name", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
              End If
              LV.UpdateLayout()
              If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then PromptForSaveChanges = True

          End Select

          ' Reached when the type's removal step finished without exiting; the buttons are
          ' disabled again before the new name is looked up and selected.
          m_ApplyChanges = False
          btnApplyChanges.IsEnabled = False
          btnAddTag.IsEnabled = False
          ' In groups mode, each top-level entry of TV.Items is searched with SearchNode for
          ' NewName. The first match is brought into view and selected, and the search stops.
          ' Entries that are Nothing are skipped, and no match leaves the selection unchanged.
          If m_IsGroupsMode Then
            For Each item2 In TV.Items
              If item2 IsNot Nothing Then
                Dim foundnodes = New List(Of TreeViewItem)
                SearchNode(item2, NewName, foundnodes)
                If foundnodes.Count > 0 Then
                  BringRootIntoView(foundnodes.Item(0))
                  CType(foundnodes.Item(0), TreeViewItem).IsSelected = True
                  Exit For
                End If
              End If
            Next
          Else
            ' In list mode, the first entry whose Tag equals NewName becomes LV.SelectedItem;
            ' LV.Focus and LVItemSelected run whether or not a match was found.
            For Each item1 In LV.Items
              If item1.Tag = NewName Then
                LV.SelectedItem = CType(item1, ListViewItem)
                Exit For
              End If
            Next
            LV.Focus()
            LVItemSelected()
          End If
          ' This is the only place in the method that enables btnAddGroup again; the removal cases
          ' disabled it, and early exits leave it disabled.
          btnAddGroup.IsEnabled = True
        Else
          ' Same-name or unflagged edits in this branch send the values for lblSelectedTag.Text
          ' with no add or remove request.
          SetProperties(lblSelectedTag.Text, False)
        End If
      ' A ConfigurationType not listed above also just sends the properties of the labelled
      ' selection.
      Case Else
        'Something went wrong as this case should never happen
        SetProperties(lblSelectedTag.Text, False)
    End Select
    ' Common tail for paths that did not exit early: Apply is disabled, Add Tag too unless the
    ' type is Tags, and both edit flags are cleared. Each Exit Sub above bypasses these four
    ' statements.
    btnApplyChanges.IsEnabled = False
    If ConfigurationType <> ConfigType.Tags Then btnAddTag.IsEnabled = False
    m_NameChanged = False
    m_ApplyChanges = False
  End Sub
End Class
