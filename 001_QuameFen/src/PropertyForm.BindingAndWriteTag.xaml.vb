' Turns binding strings into one-way WPF bindings from named form controls onto a FENREVELProp's
' Input properties, writes a user-entered value to the last selected tag, and handles the apply
' and clear buttons, incoming parameter updates and tab tracking. BindControl parses a binding,
' strips operator characters through RemoveSpecialCharacters when it is an expression, and hands
' each source to SetBindingControl, which looks the source control up by name. The m_controls
' dictionary is the shared state: binding, DisplayWriteTag (Value_DataQuality, Value_ActualValue,
' Value_DataType) and UpdateOPCItemParams all reach controls through it by name. DisplayWriteTag
' converts the entry by the selected data type and sends it as a protobuf or object-array message,
' chosen by the selected server's version.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports FENREVEL_DriverLibrary
Imports QuameFen.ABFunctions
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' Parses "value,binding" and binds each referenced Control.Property to the next free Input
    ''' slot of Ctrl, numbered in order of appearance. Any comma-separated items after the second
    ''' are ignored.
    ''' </summary>
    Private Sub BindControl(ControlBinding As String, ByRef Ctrl As FENREVELProp)
        Dim ControlName As String = ""
        Dim ControlProperty As String = ""
        Dim ControlPropertyFromBinding As String = ""
        Dim isExpression As Boolean = False

        ' A binding holding &, | or ! is treated as an expression, and those characters are
        ' removed before the control names are read.
        If ControlBinding.Contains("&") Or ControlBinding.Contains("|") Or ControlBinding.Contains("!") Then
            isExpression = True
        End If

        Dim BindingItems As String() = ControlBinding.Split(","c) '0 will be property value. 1 will be binding property.datatype

        If BindingItems.Length < 2 Then
            MessageBox.Show("Binding String is in an incorrect format. Binding: " & ControlBinding, "Control Binding", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Example: "Chk1.IsChecked & Chk2.IsChecked" splits into "Chk1", "IsChecked & Chk2" and
        ' "IsChecked", three parts, so it takes the multi-source path; "Chk1.IsChecked" gives two
        ' parts and takes the single-source path.
        Dim BindingSources As String() = BindingItems(1).Split({"."c}) 'if Binding sources is greater than two then one or more binding sources are specified


        ' The whole original string, operators included, is kept in Logic before any stripping.
        Ctrl.Logic = ControlBinding

        If BindingSources.Length > 2 Then
            'get and remove key words if Binding is an expression

            If isExpression Then
                BindingItems(1) = RemoveSpecialCharacters(BindingItems(1))

            End If
            BindingSources(1) = BindingItems(1).Replace("  ", " ")
            ' Stripping leaves a double space where " & " stood, so this split can yield empty
            ' entries; the loop below skips them.
            BindingSources = BindingItems(1).Split(" "c)

            Dim xBinding As Integer
            Dim InputNum = 0
            ' Traced example: "Chk1.IsChecked  Chk2.IsChecked" splits into "Chk1.IsChecked", ""
            ' and "Chk2.IsChecked"; Input0 is bound to Chk1's IsChecked and Input1 to Chk2's,
            ' because InputNum only advances on non-empty entries.
            For xBinding = 0 To BindingSources.Length - 1
                If BindingSources(xBinding) <> "" Then
                    Dim PropertySourceBindingObjects As String() = BindingSources(xBinding).Split("."c) 'form control [0] = ControlName [1] = control Property
                    ControlPropertyFromBinding = "Input" & InputNum
                    ControlName = PropertySourceBindingObjects(0)
                    ControlProperty = PropertySourceBindingObjects(1)
                    SetBindingControl(Ctrl, ControlProperty, ControlName, ControlPropertyFromBinding)
                    InputNum += 1
                End If
            Next

        Else
            ' Only the control-name part is stripped here, so "!Chk1.IsChecked" becomes "Chk1"
            ' plus "IsChecked".
            If isExpression Then
                BindingSources(0) = RemoveSpecialCharacters(BindingSources(0))
            End If
            ' A binding with no period names no property, so it is reported and nothing is bound.
            If BindingSources.Length = 1 Then
                MessageBox.Show("Incorrect Binding String on Control: " & Ctrl.Prop.PropName & vbNewLine & " Binding String: " & ControlBinding, "BindControl", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The name is trimmed to drop spaces left after an operator; the property part is used
            ' as split.
            ControlPropertyFromBinding = "Input0"
            ControlName = BindingSources(0).Trim
            ControlProperty = BindingSources(1)
            SetBindingControl(Ctrl, ControlProperty, ControlName, ControlPropertyFromBinding)
        End If
    End Sub

    ''' <summary>
    ''' Keeps ASCII digits, the character range "A" through "z", underscore, space and period, and
    ''' drops everything else. That range also lets through the characters between "Z" and "a", and
    ''' an empty input gives an empty result.
    ''' </summary>
    Public Function RemoveSpecialCharacters(ByVal str As String) As String
        Dim sb As New StringBuilder(str.Length)
        For i As Integer = 0 To str.Length - 1
            ' Example: "!Chk1.IsChecked" keeps every character except "!" and returns
            ' "Chk1.IsChecked".
            If (str(i) >= "0"c AndAlso str(i) <= "9"c) OrElse (str(i) >= "A"c AndAlso str(i) <= "z"c) OrElse
                    str(i) = "_"c OrElse str(i) = " "c OrElse str(i) = "."c Then
                sb.Append(str(i))
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a one-way binding from the named control in m_controls to the DestinationProperty of
    ''' Ctrl. A name not found is reported and nothing is bound.
    ''' </summary>
    Private Sub SetBindingControl(Ctrl As Control, SourceProperty As String, ControlName As String, DestinationProperty As String)
        Dim ctrlBinding As New Binding() With {.Mode = BindingMode.OneWay}
        ' VB writes the found dictionary value back into the Source property after TryGetValue
        ' returns, so the lookup also sets the binding source.
        If m_controls.TryGetValue(ControlName, ctrlBinding.Source) = False Then
            MessageBox.Show("Control Name " & ControlName & " not found in dictionary", "Set Binding ", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Only IsChecked and IsEnabled are bound by name; any other property text in the binding
        ' string binds to the source's SelectedItem instead.
        If SourceProperty = "IsChecked" Or SourceProperty = "IsEnabled" Then 'mostly used for checkboxes
            ctrlBinding.Path = New PropertyPath(SourceProperty)
        Else
            ctrlBinding.Path = New PropertyPath("SelectedItem")
        End If

        ' Exact type match, so controls derived from FENREVELProp are never bound.
        If Ctrl.GetType = GetType(FENREVELProp) Then

            ' Matching is case-insensitive through ToUpper. A name matching no case, such as
            ' Input41 from a binding with more than 41 sources, sets no binding and raises no
            ' error.
            Select Case DestinationProperty.ToUpper
                Case "ISENABLED"
                    Ctrl.SetBinding(IsEnabledProperty, ctrlBinding)
                Case "VISIBLE"
                    Ctrl.SetBinding(FENREVELProp.Visibile_Property, ctrlBinding)
                Case "INPUT0"
                    Ctrl.SetBinding(FENREVELProp.Input0_Property, ctrlBinding)
                Case "INPUT1"
                    Ctrl.SetBinding(FENREVELProp.Input1_Property, ctrlBinding)
                Case "INPUT2"
                    Ctrl.SetBinding(FENREVELProp.Input2_Property, ctrlBinding)
                Case "INPUT3"
                    Ctrl.SetBinding(FENREVELProp.Input3_Property, ctrlBinding)
                Case "INPUT4"
                    Ctrl.SetBinding(FENREVELProp.Input4_Property, ctrlBinding)
                Case "INPUT5"
                    Ctrl.SetBinding(FENREVELProp.Input5_Property, ctrlBinding)
                Case "INPUT6"
                    Ctrl.SetBinding(FENREVELProp.Input6_Property, ctrlBinding)
                Case "INPUT7"
                    Ctrl.SetBinding(FENREVELProp.Input7_Property, ctrlBinding)
                Case "INPUT8"
                    Ctrl.SetBinding(FENREVELProp.Input8_Property, ctrlBinding)
                Case "INPUT9"
                    Ctrl.SetBinding(FENREVELProp.Input9_Property, ctrlBinding)
                Case "INPUT10"
                    Ctrl.SetBinding(FENREVELProp.Input10_Property, ctrlBinding)
                Case "INPUT11"
                    Ctrl.SetBinding(FENREVELProp.Input11_Property, ctrlBinding)
                Case "INPUT12"
                    Ctrl.SetBinding(FENREVELProp.Input12_Property, ctrlBinding)
                Case "INPUT13"
                    Ctrl.SetBinding(FENREVELProp.Input13_Property, ctrlBinding)
                Case "INPUT14"
                    Ctrl.SetBinding(FENREVELProp.Input14_Property, ctrlBinding)
                Case "INPUT15"
                    Ctrl.SetBinding(FENREVELProp.Input15_Property, ctrlBinding)
                Case "INPUT16"
                    Ctrl.SetBinding(FENREVELProp.Input16_Property, ctrlBinding)
                Case "INPUT17"
                    Ctrl.SetBinding(FENREVELProp.Input17_Property, ctrlBinding)
                Case "INPUT18"
                    Ctrl.SetBinding(FENREVELProp.Input18_Property, ctrlBinding)
                Case "INPUT19"
                    Ctrl.SetBinding(FENREVELProp.Input19_Property, ctrlBinding)
                Case "INPUT20"
                    Ctrl.SetBinding(FENREVELProp.Input20_Property, ctrlBinding)
                Case "INPUT21"
                    Ctrl.SetBinding(FENREVELProp.Input21_Property, ctrlBinding)
                Case "INPUT22"
                    Ctrl.SetBinding(FENREVELProp.Input22_Property, ctrlBinding)
                Case "INPUT23"
                    Ctrl.SetBinding(FENREVELProp.Input23_Property, ctrlBinding)
                Case "INPUT24"
                    Ctrl.SetBinding(FENREVELProp.Input24_Property, ctrlBinding)
                Case "INPUT25"
                    Ctrl.SetBinding(FENREVELProp.Input25_Property, ctrlBinding)
                Case "INPUT26"
                    Ctrl.SetBinding(FENREVELProp.Input26_Property, ctrlBinding)
                Case "INPUT27"
                    Ctrl.SetBinding(FENREVELProp.Input27_Property, ctrlBinding)
                Case "INPUT28"
                    Ctrl.SetBinding(FENREVELProp.Input28_Property, ctrlBinding)
                Case "INPUT29"
                    Ctrl.SetBinding(FENREVELProp.Input29_Property, ctrlBinding)
                Case "INPUT30"
                    Ctrl.SetBinding(FENREVELProp.Input30_Property, ctrlBinding)
                Case "INPUT31"
                    Ctrl.SetBinding(FENREVELProp.Input31_Property, ctrlBinding)
                Case "INPUT32"
                    Ctrl.SetBinding(FENREVELProp.Input32_Property, ctrlBinding)
                Case "INPUT33"
                    Ctrl.SetBinding(FENREVELProp.Input33_Property, ctrlBinding)
                Case "INPUT34"
                    Ctrl.SetBinding(FENREVELProp.Input34_Property, ctrlBinding)
                Case "INPUT35"
                    Ctrl.SetBinding(FENREVELProp.Input35_Property, ctrlBinding)
                Case "INPUT36"
                    Ctrl.SetBinding(FENREVELProp.Input36_Property, ctrlBinding)
                Case "INPUT37"
                    Ctrl.SetBinding(FENREVELProp.Input37_Property, ctrlBinding)
                Case "INPUT38"
                    Ctrl.SetBinding(FENREVELProp.Input38_Property, ctrlBinding)
                Case "INPUT39"
                    Ctrl.SetBinding(FENREVELProp.Input39_Property, ctrlBinding)
                Case "INPUT40"
                    Ctrl.SetBinding(FENREVELProp.Input40_Property, ctrlBinding)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Shows the sender's help text in the help flyout, opening the flyout first if it is closed.
    ''' </summary>
    Private Sub DisplayHelp(sender As Object, e As RoutedEventArgs)

        If HelpFlyout.IsOpen = False Then
            HelpFlyout.IsOpen = True

        End If
        ' The sender must be a FENREVELProp.
        Dim myCtrl As FENREVELProp = sender

        FlyoutHelp.Text = myCtrl.HelpText
    End Sub

    ''' <summary>
    ''' Lets the user enter a value for the last selected tag, converts it to the type selected in
    ''' Value_DataType, and sends a secure write when the server version is 128 or higher; below
    ''' that nothing is sent.
    ''' </summary>
    Private Sub DisplayWriteTag(sender As Object, e As RoutedEventArgs)
        ' The current value is only offered in the dialog when the quality control's Tag reads
        ' "Good Quality"; otherwise the box starts empty.
        Dim IsLoaded As Boolean = (m_controls("Value_DataQuality").Tag = "Good Quality")

        Dim dlgWT As New dlgWriteTag
        Dim VTagValue As Object
        ' The write always targets the tag's .Value member.
        Dim tagName As String = m_LastSelectedTagName & ".Value"

        If IsLoaded Then
            dlgWT.tbValue.Text = m_controls("Value_ActualValue").Prop.PropValue
        Else
            dlgWT.tbValue.Text = ""
        End If

        If dlgWT.ShowDialog.Value = True Then
            ' Indices 0 to 9 are the numeric types, so text that is not numeric is rejected before
            ' conversion.
            If m_controls("Value_DataType").SelectedIndex < 10 Then
                If IsNumeric(dlgWT.tbValue.Text) = False Then
                    MessageBox.Show("Value entered is not a number", "Cannot Write to Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
            Try
                ' Conversion failures land in the Catch below. Example: index 3 with "300" passes
                ' IsNumeric but Convert.ToByte throws an overflow; index 6 with "2.5" fails,
                ' because Convert.ToInt32 does not parse a decimal string.
                Select Case m_controls("Value_DataType").SelectedIndex
                    Case 0
                        VTagValue = Convert.ToDouble(dlgWT.tbValue.Text)
                    Case 1
                        VTagValue = Convert.ToSingle(dlgWT.tbValue.Text)
                    Case 2
                        VTagValue = Convert.ToSByte(dlgWT.tbValue.Text)
                    Case 3
                        VTagValue = Convert.ToByte(dlgWT.tbValue.Text)
                    Case 4
                        VTagValue = Convert.ToInt16(dlgWT.tbValue.Text)
                    Case 5
                        VTagValue = Convert.ToUInt16(dlgWT.tbValue.Text)
                    Case 6
                        VTagValue = Convert.ToInt32(dlgWT.tbValue.Text)
                    Case 7
                        VTagValue = Convert.ToUInt32(dlgWT.tbValue.Text)
                    Case 8
                        VTagValue = Convert.ToInt64(dlgWT.tbValue.Text)
                    Case 9
                        VTagValue = Convert.ToUInt64(dlgWT.tbValue.Text)
                    ' Boolean accepts "0" and "1" as well as the text Convert.ToBoolean parses,
                    ' such as "True" or "false".
                    Case 10
                        If dlgWT.tbValue.Text = "0" Then
                            VTagValue = False
                        ElseIf dlgWT.tbValue.Text = "1" Then
                            VTagValue = True
                        Else
                            VTagValue = Convert.ToBoolean(dlgWT.tbValue.Text)
                        End If

                    ' Indices 11 and 18 pass the text through unchanged; any other index leaves
                    ' VTagValue as Nothing, which the null check below reports.
                    Case 11
                        VTagValue = dlgWT.tbValue.Text
                    Case 18
                        VTagValue = dlgWT.tbValue.Text

                End Select

            Catch ex As Exception
                MessageBox.Show("Value cannot be converted to Data Type " & m_controls("Value_DataType").SelectedItem & vbNewLine & ex.Message, "Cannot Write to Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try

            If VTagValue Is Nothing Then
                MessageBox.Show("Value is null", "Cannot Write to Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The write messages take parallel arrays of names and values, so the single tag is
            ' wrapped in one-element arrays.
            Dim tagNames(0) As String
            Dim tagValues(0) As Object
            tagNames(0) = tagName
            tagValues(0) = VTagValue

            ' Credentials for the selected node and remote host are read before the version check,
            ' so they are fetched even when no write is sent.
            Dim UsernameandPasword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim Networklogon = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                Try
                    ' Version 300 or higher with protobuf enabled uses the nested protobuf packet;
                    ' otherwise the object-array message below is used.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then
                        Dim bSerialized As MemoryStream = New MemoryStream()
                        Dim SendPacketAsProtoBuf As New Write_Tag_Values
                        SendPacketAsProtoBuf.Version = 1
                        ' Below 311 the user name and encrypted password go as they are; from 311
                        ' with a remote host the user name is blank and the password field carries
                        ' ComputeABAsString of both; from 311 without a remote host neither field
                        ' is assigned.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            SendPacketAsProtoBuf.UserName = UsernameandPasword.User
                            SendPacketAsProtoBuf.EncryptedPassword = UsernameandPasword.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            SendPacketAsProtoBuf.UserName = ""
                            SendPacketAsProtoBuf.EncryptedPassword = ComputeABAsString(UsernameandPasword.User, UsernameandPasword.PasswordEncrypted)
                        End If
                        SendPacketAsProtoBuf.TagNames = tagNames
                        ' One FENREVEL_Value per value, in the same order as TagNames.
                        Dim fenrevelValues(tagValues.Length - 1) As FENREVEL_Value
                        For i = 0 To fenrevelValues.Length - 1
                            fenrevelValues(i) = New FENREVEL_Value(tagValues(i))
                        Next
                        SendPacketAsProtoBuf.FENREVELValues = fenrevelValues
                        ' The tag write is serialized first and its bytes become DataAsBytes of
                        ' the outer FENREVELPacket, so the inner message must be complete before
                        ' wrapping.
                        ProtoBuf.Serializer.Serialize(Of Write_Tag_Values)(bSerialized, SendPacketAsProtoBuf)
                        Dim OutBytes As Byte() = bSerialized.ToArray

                        Dim bSerializedFENREVEL As MemoryStream = New MemoryStream()
                        ' A remote host selects the remote-host packet version with a remote LDC
                        ' request naming that host; without one the main-plugin version is used.
                        Dim SendPacketFENREVELPacketAsProtoBuf As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            SendPacketFENREVELPacketAsProtoBuf.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            SendPacketFENREVELPacketAsProtoBuf.LDCMode = LDC_Handling_Modes.Remote_Request
                            SendPacketFENREVELPacketAsProtoBuf.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            SendPacketFENREVELPacketAsProtoBuf.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        SendPacketFENREVELPacketAsProtoBuf.CommandNumber = 361
                        SendPacketFENREVELPacketAsProtoBuf.DataAsBytes = OutBytes
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(bSerializedFENREVEL, SendPacketFENREVELPacketAsProtoBuf)
                        Dim OutBytesFENREVEL As Byte() = bSerializedFENREVEL.ToArray
                        ' The outer packet goes out with the network logon, and the last argument
                        ' tells the call whether a remote host is involved.
                        m_OPCWCF.SecureFENREVELProtobuf(OutBytesFENREVEL, Networklogon.User, Networklogon.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Else
                        ' With a remote host the same write request is nested inside an outer
                        ' array that also carries the host name.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(
                                                      New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureWriteTagValues", New Object() {1, UsernameandPasword.User, UsernameandPasword.PasswordEncrypted, tagNames, tagValues}}))
                        Else
                            m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureWriteTagValues", New Object() {1, UsernameandPasword.User, UsernameandPasword.PasswordEncrypted, tagNames, tagValues}}))

                        End If
                    End If

                Catch ex As Exception
                    ' Any failure while building or sending the write marks the form offline
                    ' instead of showing an error.
                    SetAsOffline()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' ApplyChanges always runs first; the save prompt flag is then raised only when the
    ''' configuration-type test passes, and it is not cleared here.
    ''' </summary>
    Private Sub btnApplyChanges_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyChanges.Click
        ApplyChanges()
        ' In the second clause And binds tighter than Or, so the Security and Users pages pass it
        ' only when the selected version is below 312.
        If (ConfigurationType = ConfigType.License Or ConfigType.ContainerHostLicense Or ConfigurationType = ConfigType.Options _
            Or ConfigurationType = ConfigType.SystemErrors Or ConfigurationType = ConfigType.SystemStatus) = 0 _
            AndAlso (Not ConfigurationType = ConfigType.Security And Not ConfigurationType = ConfigType.Users _
            Or m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312) Then
            PromptForSaveChanges = True
        End If
    End Sub

    Private Sub btnClearForm_Click(sender As Object, e As RoutedEventArgs) Handles btnClearForm.Click
        ClearForm()
    End Sub
    ''' <summary>
    ''' Resets selection and change flags and empties the defaults before
    ''' GetDefaultPropertiesForNode reloads them, so the reload starts from an empty set.
    ''' </summary>
    Private Sub ClearForm()
        m_TagSelected = False
        m_DefaultProps.Clear()
        btnApplyChanges.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        GetDefaultPropertiesForNode()
    End Sub

    ''' <summary>
    ''' Items is a flat list of name/value pairs: even indices hold a control name and the following
    ''' item holds its new value.
    ''' </summary>
    Private Sub UpdateOPCItemParams(Sender As Object, Items As List(Of Object))
        For x = 0 To Items.Count - 1 Step 2
            Try
                If Items(x).ToString.Contains("_DataType") Then
                    ' Data-type names are stored with spaces as "_x_" and hyphens as "_y_", so
                    ' "Unsigned Int" is matched as "Unsigned_x_Int".
                    Dim SelectedItemReformatted As String = Items(x + 1).ToString.Replace(" ", "_x_").Replace("-", "_y_")
                    Dim propertyCtrl As ClassProperty
                    Dim DataTypeWasFound As Boolean = False
                    propertyCtrl = m_controls(Items(x).ToString).Prop
                    ' PropValue is a flat array of triples, with the entry name at y+1 and its
                    ' selected flag at y+2. Exactly the matching entries get "1", and all others get
                    ' "0": the array holds strings, so the flags go as text.
                    For y = 0 To CType(propertyCtrl.PropValue, Object()).Length - 1 Step 3
                        If CType(propertyCtrl.PropValue, Object())(y + 1).ToString = SelectedItemReformatted Then
                            CType(propertyCtrl.PropValue, Object())(y + 2) = "1"
                            DataTypeWasFound = True
                        Else
                            CType(propertyCtrl.PropValue, Object())(y + 2) = "0"
                        End If
                    Next
                    ' The property object is written back only when some entry matched; the flags
                    ' in the array have already been changed either way.
                    If DataTypeWasFound = True Then
                        m_controls(Items(x).ToString).Prop = propertyCtrl
                    End If
                Else
                    ' Non-data-type controls take the incoming value directly as their PropValue.
                    m_controls(Items(x).ToString).Prop.PropValue = Items(x + 1)
                End If
                ' Each control is refreshed after its update, and an error on one pair is reported
                ' without stopping the remaining pairs.
                m_controls(Items(x).ToString).Refresh()
            Catch ex As Exception
                MessageBox.Show("Error updating " & Items(x).ToString & " With Value " & Items(x + 1).ToString, "UpdateOPCItemParams", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Records the sender's selected tab item, read late-bound from the sender.
    ''' </summary>
    Private Sub TabSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        m_LastTabSelected = sender.SelectedItem
    End Sub

End Class
