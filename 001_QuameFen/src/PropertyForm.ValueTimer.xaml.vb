' Polls one tag's live value, quality, timestamp and the service's runtime state on each tick of
' m_UpdateValueTimer, and writes the results into labels held in m_controls. Newer services
' (version at least 300 with UseProtobuf set) are called with nested protobuf packets through
' m_OPCWCF.SecureFENREVELProtobuf; others get object arrays packed by ClassByteConvert through
' m_OPCWCFForGetTagValue.SecureWelreZo. Errors in the request itself mark the read as bad and call
' SetAsOffline. Any other exception ends polling, closes the view and drops every service client.
' The file also has helpers that expand or collapse the tree view TV.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Threading
Imports System.Windows.Media
Imports Xceed
Imports Xceed.Wpf.Toolkit
Imports System.Windows
Imports System.ComponentModel.Design
Imports System.ServiceModel
Imports System.IO
Imports ProtoBuf
Imports tag_type_enum = System.Byte
Imports System.Reflection.Assembly

Partial Public Class PropertyForm

    Inherits Control

#Region "Variables"


#End Region
    ''' <summary>
    ''' One tick: check the guards, pick a request format from
    ''' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, then set the value, timestamp and quality
    ''' labels from whatever the reply filled in.
    ''' </summary>
    Private Sub m_UpdateValueTimer_Tick(sender As Object, e As EventArgs) Handles m_UpdateValueTimer.Tick

        ' Stops ticks from overlapping. Every exit path below must reset the flag to False, or
        ' each later tick returns here and polling stops for good.
        If m_InUpdateValueTimer Then Exit Sub
        m_InUpdateValueTimer = True

        If m_LastSelectedTagName = "" Then
            m_InUpdateValueTimer = False
            Exit Sub
        End If

        ' Without the tag-value client nothing can be asked. Polling and one-click import are
        ' turned off, the error is shown and the property view is closed.
        If m_OPCWCFForGetTagValue Is Nothing Then
            m_UpdateValueTimer.Enabled = False
            btnOneClickImport.IsEnabled = False
            Xceed.Wpf.Toolkit.MessageBox.Show("Tag does not exist in " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            CloseProperties()
            m_InUpdateValueTimer = False
            Exit Sub
        End If

        ' The quality label is shown as a neutral gray while the request is made. It is recoloured
        ' below once the reply is known.
        If m_controls.ContainsKey("Value_DataQuality") Then m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Gray

        ' bGoodRead turns False only in the inner Catch blocks. Runtime starts as False, so a
        ' reply that does not report success leads to the "Not In Runtime" display. value and
        ' Quality stay Nothing unless a successful reply sets them.
        Dim bGoodRead As Boolean = True
        Dim Runtime As Boolean
        Dim value
        Dim timestamp As String = ""
        Dim Quality

        Try
            ' These network credentials go to the transport call. The tag request below uses a
            ' second set from GetUserAndPassword.
            Dim networkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

            ' Status-only branch: only service status is asked for, and no value label is touched.
            If m_LastSelectedTagName = "" Then

                ' Below 154 no status request is sent, so Runtime stays False.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 154 Then
                    Try

                        ' VB's And does not short-circuit, so m_OPCWCF must be non-Nothing here
                        ' even when the version test fails.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                            Dim stream As New MemoryStream
                            Dim MyPacket As New FENREVELPacket
                            ' A selected remote host gives a V2 packet in single LDC mode
                            ' addressed to that host; otherwise a V1 packet is built. The last
                            ' argument of the call passes the same host-selected flag.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                MyPacket.LDCMode = LDCModeEnum.ldcmSingle
                                MyPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                MyPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 323 is sent with no DataAsBytes payload, and its reply is
                            ' read as Service_Status_And_Error_Status.
                            MyPacket.CommandNumber = 323
                            Serializer.Serialize(Of FENREVELPacket)(stream, MyPacket)
                            Dim buf As Byte() = stream.ToArray

                            Dim retByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(buf, networkUserAndPassword.User, networkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim statusReply = Serializer.Deserialize(Of Service_Status_And_Error_Status)(New MemoryStream(retByte))
                            Runtime = statusReply.Runtime
                            Dim LicenseString As String = statusReply.LicenseString
                            Dim SystemErrorHasOccurredAndNotRead As Boolean = statusReply.SystemErrorHasOccurredAndNotRead
                            Dim SystemErrorExists As Boolean = statusReply.SystemErrorExists
                        Else
                            ' Legacy call format: with a remote host the array is {2, 1, host, "",
                            ' method, args}; otherwise it is {1, method, args}. Element 0 of the
                            ' reply holds the status text.
                            Dim retvals() As Object

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                retvals = ClassByteConvert.FromByte(m_OPCWCFForGetTagValue.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetServiceStatusAndErrorStatus", New Object() {1}})))
                            Else
                                retvals = ClassByteConvert.FromByte(m_OPCWCFForGetTagValue.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetServiceStatusAndErrorStatus", New Object() {1}})))
                            End If
                            ' Runtime is taken only from a "Success" reply.
                            If retvals(0) = "Success" Then
                                Runtime = CBool(retvals(1)) 'Service_Status
                                Dim LicenseString As String = CStr(retvals(2))
                                Dim SystemErrorHasOccurredAndNotRead As Boolean = CBool(retvals(3))
                                Dim SystemErrorExists As Boolean = CBool(retvals(4))
                            End If

                        End If
                    Catch ex As Exception
                        ' Any failure while talking to the service is recorded and handled after
                        ' the Try, in the bGoodRead check.
                        bGoodRead = False
                        SetAsOffline()
                    End Try
                End If
            Else
                ' Tag reads need version 128 or higher. Below that, value and Quality stay
                ' Nothing.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim tagUserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                            Dim stream As New MemoryStream


                            Dim t As New Get_Service_Status_And_Tag_Value
                            t.Version = 3
                            ' Which credentials go in the request depends on the version. Below
                            ' 311, the plain user and encrypted password are sent. From 311 with a
                            ' remote host, the user is empty and the password field holds
                            ' ComputeABAsString of both. From 311 without a host, neither field is
                            ' set.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                t.UserName = tagUserAndPassword.User
                                t.EncryptedPassword = tagUserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    t.UserName = ""
                                    t.EncryptedPassword = ABFunctions.ComputeABAsString(tagUserAndPassword.User, tagUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            ' The reference group and the tag name together identify the tag on
                            ' the service.
                            t.ReferenceGroup = m_LastSelectedReferenceGroup
                            t.TagName = m_LastSelectedTagName

                            ' The request is serialized twice. The inner
                            ' Get_Service_Status_And_Tag_Value bytes become DataAsBytes of an
                            ' outer packet carrying command 321.
                            Serializer.Serialize(Of Get_Service_Status_And_Tag_Value)(stream, t)
                            Dim buf As Byte() = stream.ToArray

                            Dim streamv As New MemoryStream
                            Dim MyPacket As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                MyPacket.LDCMode = LDCModeEnum.ldcmSingle
                                MyPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                MyPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            MyPacket.CommandNumber = 321
                            MyPacket.DataAsBytes = buf
                            Serializer.Serialize(Of FENREVELPacket)(streamv, MyPacket)
                            Dim bufv As Byte() = streamv.ToArray

                            Dim retByte As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bufv, networkUserAndPassword.User, networkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            Dim streamy As New MemoryStream(retByte)
                            ' The reply type depends on the version. From 306 it includes a
                            ' Timestamp. Before that, timestamp stays "" and the timestamp label
                            ' keeps its old text.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 306 Then
                                Dim tagReply = Serializer.Deserialize(Of Service_Status_And_Tag_Value_Timestamp)(streamy)
                                ' Fields are copied only when the reply reports Success; otherwise
                                ' value and Quality stay Nothing.
                                If tagReply.Success Then
                                    value = tagReply.ValueAsString
                                    Quality = tagReply.Quality
                                    timestamp = tagReply.Timestamp
                                    Runtime = tagReply.Runtime
                                    Dim LicenseString As String = tagReply.LicenseString
                                    Dim SystemErrorHasOccurredAndNotRead As Boolean = tagReply.SystemErrorHasOccurredAndNotRead
                                    Dim SystemErrorExists As Boolean = tagReply.SystemErrorExists
                                End If
                            Else
                                Dim tagReply = Serializer.Deserialize(Of Service_Status_And_Tag_Value)(streamy)
                                If tagReply.Success Then
                                    value = tagReply.ValueAsString
                                    Quality = tagReply.Quality
                                    Runtime = tagReply.Runtime
                                    Dim LicenseString As String = tagReply.LicenseString
                                    Dim SystemErrorHasOccurredAndNotRead As Boolean = tagReply.SystemErrorHasOccurredAndNotRead
                                    Dim SystemErrorExists As Boolean = tagReply.SystemErrorExists
                                End If
                            End If

                        Else
                            ' The first element of the inner argument array is 2 from version 154
                            ' and 1 below. Reply layout: 0 status, 1 value, 2 quality, 3 runtime,
                            ' 4 license text, and 5–6 error flags only from 154.
                            Dim retvals() As Object
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                retvals = ClassByteConvert.FromByte(m_OPCWCFForGetTagValue.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetServiceStatusAndTagValue", New Object() {If(m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 154, 2, 1), tagUserAndPassword.User, tagUserAndPassword.PasswordEncrypted, m_LastSelectedReferenceGroup, m_LastSelectedTagName}})))
                            Else
                                retvals = ClassByteConvert.FromByte(m_OPCWCFForGetTagValue.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetServiceStatusAndTagValue", New Object() {If(m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 154, 2, 1), tagUserAndPassword.User, tagUserAndPassword.PasswordEncrypted, m_LastSelectedReferenceGroup, m_LastSelectedTagName}})))
                            End If
                            ' The value is read before the status check, so a non-success reply
                            ' can still put retvals(1) in the value label.
                            value = retvals(1)
                            If retvals(0) = "Success" Then
                                Quality = retvals(2)
                                Runtime = CBool(retvals(3))
                                Dim LicenseString As String = CStr(retvals(4))
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 154 Then
                                    Dim SystemErrorHasOccurredAndNotRead As Boolean = CBool(retvals(5))
                                    Dim SystemErrorExists As Boolean = CBool(retvals(6))
                                Else
                                    'For backwards compatibility - No System problem returned
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        bGoodRead = False
                        SetAsOffline()
                    End Try
                End If

                ' Convert.ToString can throw for some objects. In that case the exception text is
                ' shown in the label instead of the value.
                If value IsNot Nothing Then
                    Try
                        m_controls.Item("Value_ActualValue").LabelContent = Convert.ToString(value)
                    Catch ex As Exception
                        m_controls.Item("Value_ActualValue").LabelContent = "? Value cannot be converted to string.  " & ex.Message
                    End Try
                End If

                ' The timestamp label is changed only when the reply supplied one.
                If timestamp <> "" Then
                    m_controls.Item("Value_Timestamp").LabelContent = timestamp
                End If

            End If


            ' A good read while the service is not in runtime shows a gray "Not In Runtime" and
            ' skips the quality logic. A failed read falls through instead.
            If bGoodRead = True Then
                If Runtime = False Then
                    m_controls.Item("Value_DataQuality").Tag = "Not In Runtime"
                    m_controls.Item("Value_DataQuality").LabelContent = "Not In Runtime"
                    m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Gray
                    m_InUpdateValueTimer = False
                    Exit Sub
                End If
            Else
                'Lost Connection
                m_UpdateValueTimer.Enabled = False
                ' After a lost connection, polling and import are disabled and the save prompt is
                ' cleared. The code then still reaches the quality step, where Quality is Nothing,
                ' so the label turns red "Bad Quality".
                btnOneClickImport.IsEnabled = False
                PromptForSaveChanges = False
            End If

            ' The status-only branch ends here, leaving the quality label untouched.
            If m_LastSelectedTagName = "" Then
                m_InUpdateValueTimer = False
                Exit Sub
            End If
            ' Quality is Nothing after a failed or unsuccessful read. Otherwise it is converted
            ' with CBool; for example, a reply Quality of True gives "Good Quality".
            If Quality Is Nothing Then
                m_controls.Item("Value_DataQuality").Tag = "Bad Quality"
                m_controls.Item("Value_DataQuality").LabelContent = "Bad Quality"
                m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Firebrick
            Else
                If CBool(Quality) = True Then
                    m_controls.Item("Value_DataQuality").Tag = "Good Quality"
                    m_controls.Item("Value_DataQuality").LabelContent = "Good Quality"
                Else
                    m_controls.Item("Value_DataQuality").Tag = "Bad Quality"
                    m_controls.Item("Value_DataQuality").LabelContent = "Bad Quality"
                End If
            End If

            ' The background colour is chosen from the Tag string just set: green for good, gray
            ' for not in runtime, and Firebrick for anything else.
            If m_controls.Item("Value_DataQuality").Tag = "Not In Runtime" Then
                m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Gray
            ElseIf m_controls.Item("Value_DataQuality").Tag = "Good Quality" Then
                m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Green
            Else
                m_controls.Item("Value_DataQuality").LabelBackground = Brushes.Firebrick
            End If

        Catch ex As Exception
            ' Any other exception, such as a missing key in m_controls, is treated as a missing
            ' tag. Clearing m_LastSelectedTagName makes later ticks exit at the first guard, and
            ' all four service clients are dropped.
            m_UpdateValueTimer.Enabled = False
            btnOneClickImport.IsEnabled = False
            m_LastSelectedTagName = ""
            Xceed.Wpf.Toolkit.MessageBox.Show("Tag does not exist in " & OEM_Engine_Service, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            CloseProperties()

            m_OPCWCF = Nothing
            m_OPCWCFForGetStatus = Nothing
            m_OPCWCFForGetTagValue = Nothing
            m_OPCWCFForWatchWindow = Nothing
            If ConfigurationType = ConfigType.Tags Then
                ' The clear is done inside the collection's SyncRoot lock, so it is serialized
                ' with any other code holding the same lock.
                SyncLock m_AllTagsFromService.SyncRoot
                    m_AllTagsFromService.Clear()
                End SyncLock
            End If

        End Try
        ' Normal exit: the flag is released so the next tick can run.
        m_InUpdateValueTimer = False
    End Sub


#Region "TV Expand/Collaspe"


    ''' <summary>
    ''' Works only on top-level items whose containers exist; ContainerFromItem returns Nothing for
    ''' items not yet generated, and those are skipped. The ExpandAll(tvi, True) overload is called
    ''' before the top-level item itself is expanded.
    ''' </summary>
    Private Sub ExpandAll()
        For Each itm As Object In TV.Items
            Dim tvi As TreeViewItem = TryCast(TV.ItemContainerGenerator.ContainerFromItem(itm), TreeViewItem)
            If tvi IsNot Nothing Then
                ExpandAll(tvi, True)
                tvi.IsExpanded = True
            End If
        Next
    End Sub


    ''' <summary>
    ''' Mirror of ExpandAll. It calls CollapseAll on each generated top-level container and then
    ''' collapses that container.
    ''' </summary>
    Private Sub CollaspeAll()
        For Each itm As Object In TV.Items
            Dim tvi As TreeViewItem = TryCast(TV.ItemContainerGenerator.ContainerFromItem(itm), TreeViewItem)
            If tvi IsNot Nothing Then
                CollapseAll(tvi, True)
                tvi.IsExpanded = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' isExpanded is reached by late binding on TV.SelectedItem. An item must be selected and
    ''' expose that member, or the call throws.
    ''' </summary>
    Private Sub ExpandGroup()
        TV.SelectedItem.isExpanded = True
    End Sub
    Private Sub CollaspeGroup()
        TV.SelectedItem.isExpanded = False
    End Sub
#End Region
End Class
