' Lets the user pick an OPC UA node for one of a property form's node-ID fields. It works out
' which field group is being edited and reads that group's chosen driver interface. It then
' fetches the interface's OPC UA connection settings from the service over the protobuf packet
' path or the object-array path, depending on the form's version number. It opens the browse
' dialog with those settings and the current values, and writes the user's choice back into the
' form's controls. It returns True only when the user confirms and one of the snapshotted values
' has changed.
Imports System.Windows
Imports System.Windows.Controls
Imports FENREVEL_DriverLibrary

Partial Public Class FENREVELProp
    Inherits Control

    Private Function GetOPCUAItem() As Boolean
        ' When the control has no PropertyForm ancestor, nothing is shown and the function ends
        ' without a Return, so Visual Basic returns the default False.
        Dim PropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
        If PropertyForm IsNot Nothing Then

            ' The edited property's name picks the prefix used to look up every related control.
            ' For example, "HiHi_OPCUANodeID" gives "HiHi_", so the code reads
            ' "HiHi_DriverInterface", "HiHi_OPCUANodeID" and so on. Any name not listed keeps
            ' "Value_".
            Dim Prefix As String = "Value_"

            Select Case m_Prop.PropName
                Case "Value_OPCUANodeID"
                    Prefix = "Value_"
                Case "HiHi_OPCUANodeID"
                    Prefix = "HiHi_"
                Case "Hi_OPCUANodeID"
                    Prefix = "Hi_"
                Case "Lo_OPCUANodeID"
                    Prefix = "Lo_"
                Case "LoLo_OPCUANodeID"
                    Prefix = "LoLo_"
                Case "Dig_OPCUANodeID"
                    Prefix = "Dig_"
                Case "ROC_OPCUANodeID"
                    Prefix = "ROC_"
            End Select

            Try
                Dim [Interface] As String
                If PropertyForm.m_controls(Prefix + "DriverInterface").SelectedIndex < 0 Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Select Driver Interface", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False

                End If
                [Interface] = PropertyForm.m_controls(Prefix + "DriverInterface").SelectedItem.ToString

                If [Interface] = "" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Select Driver Interface", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

                ' Two credential sets are used. p belongs to the selected network node and
                ' authenticates the transport call. up_base is resolved for the node together with
                ' the selected remote host and goes into the request itself.
                Dim p As ClassUserAndPassword = GetNetworkUserAndPassword(PropertyForm.m_SelectedNetworkNode)


                Dim up_base As ClassUserAndPassword = GetUserAndPassword(PropertyForm.m_SelectedNetworkNode, PropertyForm.m_RemoteSCADAHostNameSelected)

                Dim Names() As String = Nothing
                Dim Values() As Object = Nothing

                If PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                    If PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And PropertyForm.m_OPCWCF.UseProtobuf Then
                                Dim ms_input As New IO.MemoryStream
                                Dim gp As New Get_Properties
                                gp.Version = 1
                                ' At 311 or above, only a remote-host request fills the
                                ' credentials: the user name is left blank and the password field
                                ' carries a value computed from up_base. A local request at 311 or
                                ' above sets neither. Versions 300 to 310 send up_base's user name
                                ' and encrypted password as they are.
                                If PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    If PropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
                                        gp.UserName = ""
                                        gp.EncryptedPassword = ABFunctions.ComputeABAsString(up_base.User, up_base.PasswordEncrypted)
                                    End If
                                Else
                                    gp.UserName = up_base.User
                                    gp.EncryptedPassword = up_base.PasswordEncrypted
                                End If
                                gp.Name = [Interface]
                                gp.ConvertPropertiesVersion = 1
                                ' ReturnAll is False, so the request names one interface through
                                ' gp.Name rather than asking for all of them.
                                gp.ReturnAll = False
                                ProtoBuf.Serializer.Serialize(ms_input, gp)
                                Dim output() As Byte = ms_input.ToArray

                                ' The serialized request is wrapped in a second protobuf message,
                                ' the packet, under command 209. The packet is tagged V2 with a
                                ' remote request and host name when a remote host is selected, and
                                ' V1 otherwise.
                                Dim ms_input2 As New IO.MemoryStream
                                Dim packet As New FENREVELPacket
                                If PropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
                                    packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                    packet.LDCHost = PropertyForm.m_RemoteSCADAHostNameSelected
                                Else
                                    packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                packet.CommandNumber = 209
                                packet.DataAsBytes = output
                                ProtoBuf.Serializer.Serialize(ms_input2, packet)
                                Dim Input2() As Byte = ms_input2.ToArray

                                ' The final argument tells the transport call whether the request
                                ' goes to a remote host.
                                Dim returnmessage() As Byte = PropertyForm.m_OPCWCF.SecureFENREVELProtobuf(Input2, p.User, p.PasswordEncrypted, PropertyForm.m_RemoteSCADAHostNameSelected <> "")

                                ' At 311 or above, the reply must be unpacked before it can be
                                ' deserialized. The instance ID is computed from up_base for a
                                ' remote host, or taken from BaseInstanceID for the local one.
                                If PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim InstanceID As String = ""
                                    If PropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
                                        InstanceID = ABFunctions.ComputeABAsString(up_base.User, up_base.PasswordEncrypted)
                                    Else
                                        InstanceID = PropertyForm.m_OPCWCF.BaseInstanceID
                                    End If
                                    Try
                                        returnmessage = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(up_base.User, up_base.PasswordEncrypted), InstanceID, returnmessage)
                                    Catch ex As Exception
                                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Return False
                                    End Try
                                End If

                                ' Any deserialization exception here goes to the Catch below,
                                ' which resets the selection and connection.
                                Dim gp_r As Get_Properties_Result = ProtoBuf.Serializer.Deserialize(Of Get_Properties_Result)(New IO.MemoryStream(returnmessage))
                                If gp_r.Success Then
                                    Names = gp_r.Names
                                    ReDim Values(gp_r.FENREVELValues.Length - 1)
                                    For i As Integer = 0 To gp_r.FENREVELValues.Length - 1
                                        Values(i) = gp_r.FENREVELValues(i).GetValue
                                    Next
                                Else
                                    Xceed.Wpf.Toolkit.MessageBox.Show(gp_r.ErrorString, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return False
                                End If
                            Else
                                Dim ReturnValues() As Object
                                If PropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
                                    ' A remote-host request is the array {2, 1, host, "", command,
                                    ' arguments}, and a local one is {1, command, arguments}. Both
                                    ' use the same argument array and are converted to bytes
                                    ' before sending.
                                    ReturnValues = ClassByteConvert.FromByte(PropertyForm.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, PropertyForm.m_RemoteSCADAHostNameSelected, "", "SecureGetDriverInterfaceProperties", New Object() {1, p.User, p.PasswordEncrypted, [Interface]}})))
                                Else
                                    ReturnValues = ClassByteConvert.FromByte(PropertyForm.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetDriverInterfaceProperties", New Object() {1, p.User, p.PasswordEncrypted, [Interface]}})))
                                End If
                                If ReturnValues Is Nothing Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Could Not Access Driver Interface in " + OEM_Engine_Service, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return False
                                End If
                                ' The reply is an object array. Element 0 is "Success" on success,
                                ' with names and values at 1 and 2; on failure, element 1 holds
                                ' the error text.
                                If ReturnValues(0).ToString = "Success" Then
                                    Names = ReturnValues(1)
                                    Values = ReturnValues(2)
                                Else
                                    Xceed.Wpf.Toolkit.MessageBox.Show(ReturnValues(1).ToString, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return False
                                End If
                            End If

                        Catch ex As Exception
                            ' Any failure while fetching clears the remote and cloud selection,
                            ' version and connection and marks the network-node button red. The
                            ' failure message is then shown and the request ends.
                            PropertyForm.btnSelectNetworkNode.Background = Media.Brushes.Firebrick
                            PropertyForm.btnSelectLiveDataCloud.Background = New Media.SolidColorBrush(Media.Color.FromArgb(255, 43, 43, 43))
                            PropertyForm.LDCIsSelected = False
                            PropertyForm.m_RemoteSCADAHostNameSelected = ""
                            PropertyForm.m_LastSelectedWelreZoVersion = 0
                            PropertyForm.m_OPCWCF = Nothing
                            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error)
                            Return False

                        End Try

                    End If
                End If
                Dim ServerName As String = ""
                Dim UseSecurity As Boolean = False
                Dim Domain As String = ""
                Dim UseUserName As Boolean = False
                Dim Username As String = ""
                Dim Password As String = ""
                Dim EndPoint As String = ""

                ' The settings default to blank or False, so a property missing from the reply
                ' acts as unset. A missing server name stops the browse.
                If Values IsNot Nothing Then
                    Dim i_OPCUAServer As Integer = -1
                    Dim i_OPCUAUseSecurity As Integer = -1
                    Dim i_OPCUADomainNameSecurityOverride As Integer = -1
                    Dim i_OPCUAUseUsername As Integer = -1
                    Dim i_OPCUAUsername As Integer = -1
                    Dim i_OPCUAPassword As Integer = -1
                    Dim i_OPCUAEndPoint As Integer = -1
                    ' Each wanted name is located by position. If a name appears more than once,
                    ' the last index wins.
                    For i As Integer = 0 To Names.Length - 1
                        Select Case Names(i)
                            Case "OPCUAServer"
                                i_OPCUAServer = i
                            Case "OPCUAUseSecurity"
                                i_OPCUAUseSecurity = i
                            Case "OPCUADomainNameSecurityOverride"
                                i_OPCUADomainNameSecurityOverride = i
                            Case "OPCUAUseUsername"
                                i_OPCUAUseUsername = i
                            Case "OPCUAUsername"
                                i_OPCUAUsername = i
                            Case "OPCUAPassword"
                                i_OPCUAPassword = i
                            Case "OPCUAEndPoint"
                                i_OPCUAEndPoint = i
                        End Select
                    Next

                    If i_OPCUAServer > -1 Then
                        ' These assignments convert Object to the local types implicitly. A value
                        ' that won't convert, such as a non-boolean for UseSecurity, throws and is
                        ' reported by the outer Catch.
                        ServerName = Values(i_OPCUAServer)
                    End If
                    If i_OPCUAUseSecurity > -1 Then
                        UseSecurity = Values(i_OPCUAUseSecurity)
                    End If
                    If i_OPCUADomainNameSecurityOverride > -1 Then
                        Domain = Values(i_OPCUADomainNameSecurityOverride)
                    End If
                    If i_OPCUAUseUsername > -1 Then
                        UseUserName = Values(i_OPCUAUseUsername)
                    End If
                    If i_OPCUAUsername > -1 Then
                        Username = Values(i_OPCUAUsername)
                    End If
                    If i_OPCUAPassword > -1 Then
                        Password = Values(i_OPCUAPassword)
                    End If
                    If i_OPCUAEndPoint > -1 Then
                        EndPoint = Values(i_OPCUAEndPoint)
                    End If
                End If


                If ServerName = "" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Server URL was blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

                Dim NodeID As String = PropertyForm.m_controls(Prefix + "OPCUANodeID").Prop.PropValue
                Dim Namespace0 As String = PropertyForm.m_controls(Prefix + "OPCUANamespace").Prop.PropValue
                Dim Description As String = PropertyForm.m_controls(Prefix + "Desc").Prop.PropValue
                Dim HadStaticIDArray As Boolean = False
                Dim StaticIDArray() As String = Nothing
                If PropertyForm.m_controls(Prefix + "OPCUAIdType").Prop.PropValue IsNot Nothing Then
                    StaticIDArray = PropertyForm.m_controls(Prefix + "OPCUAIdType").Prop.PropValue
                    HadStaticIDArray = True
                End If

                Dim HadStaticDataTypeArray As Boolean = False
                Dim StaticDataTypeArray() As String = Nothing
                If Prefix = "Value_" Then

                    If PropertyForm.m_controls("Value_DataType").Prop.PropValue IsNot Nothing Then
                        StaticDataTypeArray = PropertyForm.m_controls("Value_DataType").Prop.PropValue
                        HadStaticDataTypeArray = True
                    End If
                End If

                ' The browse dialog gets the same connection object and version that were used to
                ' fetch the settings.
                frmBrowseOPCUA.OPCWCF = PropertyForm.m_OPCWCF
                frmBrowseOPCUA.m_LastSelectedWelreZoVersion = PropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA

                ' The fetched server settings go to CheckIfNewServer, together with the node and
                ' remote host, before the dialog is filled with the field's current text.
                frmBrowseOPCUA.CheckIfNewServer(PropertyForm.m_SelectedNetworkNode, PropertyForm.m_RemoteSCADAHostNameSelected, ServerName, UseSecurity, Domain, UseUserName, Username, Password, EndPoint)
                frmBrowseOPCUA.TextBoxNodeID.Text = PropertyForm.m_controls(Prefix + "OPCUANodeID").GetTextBoxText
                frmBrowseOPCUA.TextBoxNamespace.Text = PropertyForm.m_controls(Prefix + "OPCUANamespace").GetTextBoxText
                frmBrowseOPCUA.TextBoxDescription.Text = PropertyForm.m_controls(Prefix + "Desc").GetTextBoxText
                ' Only the Value_ group has a data type, so the data-type combo and its checkbox
                ' are hidden for alarm groups such as "Hi_" or "ROC_".
                If Prefix = "Value_" Then
                    frmBrowseOPCUA.ComboBox_Value_DataType.SelectedIndex = PropertyForm.m_controls(Prefix + "DataType").SelectedIndex


                    frmBrowseOPCUA.ComboBox_Value_DataType.Visibility = Visibility.Visible

                    frmBrowseOPCUA.CheckBoxSetDataType.Visibility = Visibility.Visible
                Else
                    frmBrowseOPCUA.ComboBox_Value_DataType.Visibility = Visibility.Hidden
                    frmBrowseOPCUA.CheckBoxSetDataType.Visibility = Visibility.Hidden
                End If
                frmBrowseOPCUA.ComboBoxIdType.SelectedIndex = PropertyForm.m_controls(Prefix + "OPCUAIdType").SelectedIndex
                ' Both flags are reset before showing, so the wait loop and the OK check below
                ' reflect this showing and not an earlier one.
                frmBrowseOPCUA.Done = False
                frmBrowseOPCUA.OKSelected = False
                frmBrowseOPCUA.ShowDialog()
                ' After ShowDialog returns, the method polls every 100 ms until the dialog sets
                ' Done.
                While frmBrowseOPCUA.Done = False
                    System.Threading.Thread.Sleep(100)
                End While
                If frmBrowseOPCUA.OKSelected Then
                    ' A confirmed dialog with an empty node ID writes nothing and returns False.
                    If frmBrowseOPCUA.TextBoxNodeID.Text = "" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("NodeID was blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    ' Each write to a PropValue is followed by Refresh on the same control.
                    PropertyForm.m_controls(Prefix + "OPCUANodeID").Prop.PropValue = frmBrowseOPCUA.TextBoxNodeID.Text
                    PropertyForm.m_controls(Prefix + "OPCUANodeID").Refresh()
                    PropertyForm.m_controls(Prefix + "OPCUANamespace").Prop.PropValue = frmBrowseOPCUA.TextBoxNamespace.Text
                    PropertyForm.m_controls(Prefix + "OPCUANamespace").Refresh()

                    If Prefix = "Value_" Then

                        ' The data type is written only when the user ticked the checkbox, so an
                        ' unticked box keeps the form's existing type.
                        If frmBrowseOPCUA.CheckBoxSetDataType.IsChecked Then
                            ' The dialog's type text is translated to the item name passed to
                            ' SetSelectedItem. Most names carry over unchanged, but "Unsigned
                            ' Byte" becomes "Byte", "Array Double" becomes "Array Double Float",
                            ' and "Array Bool" becomes "Array Boolean". Any unlisted text becomes
                            ' "Object".
                            Dim DataTypeName As String = frmBrowseOPCUA.ComboBox_Value_DataType.Text
                            Dim i As String = frmBrowseOPCUA.ComboBox_Value_DataType.Text
                            Select Case i
                                Case "Double Float"
                                    DataTypeName = "Double Float"
                                Case "Single Float"
                                    DataTypeName = "Single Float"
                                Case "Signed Byte"
                                    DataTypeName = "SByte"
                                Case "Unsigned Byte"
                                    DataTypeName = "Byte"
                                Case "Short Integer"
                                    DataTypeName = "Short Integer"
                                Case "Unsigned Short Integer"
                                    DataTypeName = "Unsigned Short Integer"
                                Case "Integer"
                                    DataTypeName = "Integer"
                                Case "Unsigned Integer"
                                    DataTypeName = "Unsigned Integer"
                                Case "Long Integer"
                                    DataTypeName = "Long Integer"
                                Case "Unsigned Long Integer"
                                    DataTypeName = "Unsigned Long Integer"
                                Case "Boolean"
                                    DataTypeName = "Boolean"
                                Case "String"
                                    DataTypeName = "String"
                                Case "Array Double"
                                    DataTypeName = "Array Double Float"
                                Case "Array Integer"
                                    DataTypeName = "Array Integer"
                                Case "Array String"
                                    DataTypeName = "Array String"
                                Case "Array Single"
                                    DataTypeName = "Array Single Float"
                                Case "Array Byte"
                                    DataTypeName = "Array Byte"
                                Case "Array Bool"
                                    DataTypeName = "Array Boolean"
                                Case Else
                                    DataTypeName = "Object"

                            End Select
                            ' SetSelectedItem builds the property value from the form's data-type
                            ' list and the chosen name.
                            PropertyForm.m_controls("Value_DataType").Prop.PropValue = SetSelectedItem(PropertyForm.Enum_DataTypes, DataTypeName)
                            PropertyForm.m_controls("Value_DataType").Refresh()
                        End If

                    End If

                    ' The dialog's description is copied only when the form's description is
                    ' empty, so text the user already typed is never overwritten.
                    If PropertyForm.m_controls(Prefix + "Desc").Prop.PropValue = "" Then
                        PropertyForm.m_controls(Prefix + "Desc").Prop.PropValue = frmBrowseOPCUA.TextBoxDescription.Text
                        PropertyForm.m_controls(Prefix + "Desc").Refresh()

                    End If

                    ' The ID type is always written back from the dialog's combo text, unlike the
                    ' data type.
                    PropertyForm.m_controls(Prefix + "OPCUAIdType").Prop.PropValue = SetSelectedItem(PropertyForm.Enum_OPCUAIdTypes, frmBrowseOPCUA.ComboBoxIdType.Text)
                    PropertyForm.m_controls(Prefix + "OPCUAIdType").Refresh()

                    If NodeID <> PropertyForm.m_controls(Prefix + "OPCUANodeID").Prop.PropValue Then Return True
                    If Namespace0 <> PropertyForm.m_controls(Prefix + "OPCUANamespace").Prop.PropValue Then Return True
                    If Description <> PropertyForm.m_controls(Prefix + "Desc").Prop.PropValue Then Return True
                    ' The ID-type arrays are compared only if one existed beforehand: first by
                    ' length, then element by element. The first difference returns True.
                    If HadStaticIDArray Then

                        Dim IDArray() As String = PropertyForm.m_controls(Prefix + "OPCUAIdType").Prop.PropValue
                        If IDArray.Length <> StaticIDArray.Length Then Return True
                        For i As Integer = 0 To IDArray.Length - 1
                            If IDArray(i) <> StaticIDArray(i) Then Return True
                        Next
                    End If

                    ' HadStaticDataTypeArray is set only for the Value_ group, so the data-type
                    ' comparison applies only there.
                    If HadStaticDataTypeArray Then
                        If Prefix = "Value_" Then
                            Dim DataTypeArray() As String = PropertyForm.m_controls("Value_DataType").Prop.PropValue
                            If DataTypeArray.Length <> StaticDataTypeArray.Length Then Return True
                            For i As Integer = 0 To DataTypeArray.Length - 1
                                If DataTypeArray(i) <> StaticDataTypeArray(i) Then Return True
                            Next
                        End If
                    End If

                End If
            Catch ex As Exception
                ' Any other exception is reported and yields False. This includes a prefix key
                ' missing from m_controls or a failed conversion. Unlike the inner Catch, the
                ' connection state is left alone.
                Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error Accessing Driver Interface", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End Try
            ' Reached when the dialog was cancelled or nothing differs from the recorded values.
            ' Both cases return False.
            Return False
        End If
    End Function
End Class
