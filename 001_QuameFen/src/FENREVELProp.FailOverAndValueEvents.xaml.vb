' Handles the UI events of a property editor control. One part keeps a list of primary and backup
' OPC server failover pairs. The other part copies checkbox, combo box and text box edits into
' Prop.PropValue. Every change to the failover list rebuilds Prop.PropValue from the list, then
' raises PropValueChanged and sets HasChanged. Value edits are stored only while
' m_EnableChangedEvent is true. Checking an alarm enable box can also fill in blank alarm
' description and units fields on the parent PropertyForm, and alarm or target enable toggles
' raise TagTabEnabled.
Imports FENREVEL_DriverLibrary
Imports Newtonsoft
Imports bcVisualLookupNET
Imports bcParserNET
Imports Xceed.Wpf.Toolkit
Imports QuameFen.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class FENREVELProp
    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' Removes the selected row and republishes the remaining pairs. Any exception is caught and
    ''' ignored, so a failing step silently skips the steps after it.
    ''' </summary>
    Private Sub btnDeleteOPCServerFailOver_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteOPCServerFailOver.Click
        Try
            Dim SelectedIndex As Integer = OPCServerFailOverListView.SelectedIndex
            ' SelectedIndex is -1 when nothing is selected, and the handler then returns without
            ' touching PropValue or raising any event.
            If SelectedIndex > -1 Then
                OPCServerFailOverListView.Items.RemoveAt(SelectedIndex)
            Else
                Exit Sub
            End If

            ' Both delete buttons stay disabled until SelectionChanged enables them again.
            btnDeleteOPCServerFailOver.IsEnabled = False
            btnDeleteAllOPCServerFailOver.IsEnabled = False

            Dim len = OPCServerFailOverListView.Items.Count
            ' Dim primary(len - 1) creates len elements, so 3 rows give indices 0 to 2. An emptied
            ' list gives len - 1 = -1, which is a zero-length array, so PropValue holds two empty
            ' arrays rather than Nothing.
            Dim primary(len - 1) As String
            Dim backup(len - 1) As String
            For i = 0 To len - 1
                ' Items are read late-bound, so every item must expose Primary and Backup members.
                ' AddOPCServerFailOvers adds OPCServerFailOver objects.
                primary(i) = OPCServerFailOverListView.Items(i).Primary
                backup(i) = OPCServerFailOverListView.Items(i).Backup
            Next
            ' Element 0 holds the primaries and element 1 the backups, and index i in one pairs
            ' with index i in the other.
            Prop.PropValue = New Object() {primary, backup}

            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnDeleteAllOPCServerFailOver_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteAllOPCServerFailOver.Click
        ' Any answer other than Yes leaves the list and PropValue untouched.
        Dim deleteAll As MessageBoxResult = Xceed.Wpf.Toolkit.MessageBox.Show("Delete All Classic OPC Server Backups?", "", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If deleteAll.Equals(MessageBoxResult.Yes) Then
            OPCServerFailOverListView.Items.Clear()
            btnDeleteOPCServerFailOver.IsEnabled = False
            btnDeleteAllOPCServerFailOver.IsEnabled = False
            ' After Clear the count is 0, so the loop never runs and PropValue becomes two
            ' zero-length arrays.
            Dim len = OPCServerFailOverListView.Items.Count
            Dim primary(len - 1) As String
            Dim backup(len - 1) As String
            For i = 0 To len - 1
                primary(i) = OPCServerFailOverListView.Items(i).Primary
                backup(i) = OPCServerFailOverListView.Items(i).Backup
            Next
            Prop.PropValue = New Object() {primary, backup}

            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' This control only raises the event, and subscribers do the actual CSV work.
    ''' </summary>
    Private Sub btnCSVExportOPCServerFailOver_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVExportOPCServerFailOver.Click
        RaiseEvent CSVExportOPCServerFailOver(Me, e)
    End Sub

    Private Sub btnCSVImportOPCServerFailOver_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVImportOPCServerFailOver.Click
        RaiseEvent CSVImportOPCServerFailOver(Me, e)
    End Sub

    ''' <summary>
    ''' Both buttons are enabled on any selection change, including one that clears the selection.
    ''' LostFocus disables them again if nothing is selected.
    ''' </summary>
    Private Sub OPCServerFailOverListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OPCServerFailOverListView.SelectionChanged
        btnDeleteOPCServerFailOver.IsEnabled = True
        btnDeleteAllOPCServerFailOver.IsEnabled = True
    End Sub

    Private Sub OPCServerFailOverListView_LostFocus(sender As Object, e As RoutedEventArgs) Handles OPCServerFailOverListView.LostFocus
        If OPCServerFailOverListView.SelectedItem Is Nothing Then
            btnDeleteOPCServerFailOver.IsEnabled = False
            btnDeleteAllOPCServerFailOver.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Adds a pair, or replaces the row whose Primary matches. Only the first match is removed, and
    ''' the new pair always goes to the end. For example, [A to B, C to D] plus A to E gives [C to
    ''' D, A to E].
    ''' </summary>
    Public Sub AddOPCServerFailOvers(FailOverParameter As OPCServerFailOver)
        Dim indexexists As Integer = -1
        ' e is never assigned, so PropValueChanged handlers receive Nothing as the event args on
        ' this path.
        Dim e As EventArgs
        For i = 0 To (OPCServerFailOverListView.Items.Count - 1)
            If OPCServerFailOverListView.Items(i).Primary = FailOverParameter.Primary Then
                indexexists = i
                Exit For
            End If
        Next
        If (indexexists > -1) Then
            OPCServerFailOverListView.Items.RemoveAt(indexexists)
        End If

        OPCServerFailOverListView.Items.Add(FailOverParameter)

        Dim len = OPCServerFailOverListView.Items.Count
        Dim primary(len - 1) As String
        Dim backup(len - 1) As String
        For i = 0 To len - 1
            primary(i) = OPCServerFailOverListView.Items(i).Primary
            backup(i) = OPCServerFailOverListView.Items(i).Backup
        Next
        Prop.PropValue = New Object() {primary, backup}

        RaiseEvent PropValueChanged(Me, e)
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Checked is raised and IsChecked is set before any PropValue write, whatever
    ''' m_EnableChangedEvent holds.
    ''' </summary>
    Private Sub cbPropValue_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbPropValue.Checked
        RaiseEvent Checked(Me, e)
        IsChecked = True

        If m_EnableChangedEvent Then
            Prop.PropValue = cbPropValue.IsChecked
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If


        Select Case Prop.PropName
            Case "HiHi_AlarmEnable", "HiHi_AlarmEnableWithTag", "Hi_AlarmEnable", "Hi_AlarmEnableWithTag", "Lo_AlarmEnable", "Lo_AlarmEnableWithTag",
                 "LoLo_AlarmEnable", "LoLo_AlarmEnableWithTag", "Dig_AlarmEnable", "Dig_AlarmEnableWithTag", "ROC_AlarmEnable", "ROC_AlarmEnableWithTag", "Value_TargetEnable"
                If Prop.PropName <> "Value_TargetEnable" Then  ' Not the Value Target
                    ' Takes the text before the first underscore, so "HiHi_AlarmEnableWithTag"
                    ' gives "HiHi". That prefix is then used as the m_controls keys "HiHi_Desc"
                    ' and "HiHi_Units".
                    Dim PropName = Prop.PropName.Split(New Char() {"_"c})(0)
                    ' If no enclosing PropertyForm is found, the auto-fill is skipped, but
                    ' TagTabEnabled is still raised below.
                    Dim FoundForm As PropertyForm = FindParent(Of PropertyForm)(Me)
                    If FoundForm IsNot Nothing Then
                        ' The description is filled only when it is empty, so text the user
                        ' already entered is kept.
                        If CStr(FoundForm.m_controls(PropName & "_Desc").Prop.PropValue) = "" Then
                            Dim nDesc = ""
                            nDesc = FoundForm.m_controls("Value_Desc").Prop.PropValue   ' Try Value_Desc first
                            ' For example, an empty Value_Desc, TagName "Pump1" and prefix "Hi"
                            ' produce "Pump1 High Alarm".
                            If nDesc = "" Then nDesc = FoundForm.m_controls("TagName").Prop.PropValue  ' If Value_Desc is empty use TagName
                            If nDesc <> "" Then
                                '' Create & Set Alarm Description
                                Dim EDesc = ""
                                Select Case PropName
                                    Case "HiHi"
                                        EDesc = " High High Alarm"
                                    Case "Hi"
                                        EDesc = " High Alarm"
                                    Case "Lo"
                                        EDesc = " Low Alarm"
                                    Case "LoLo"
                                        EDesc = " Low Low Alarm"
                                    Case "Dig"
                                        EDesc = " Digital Alarm"
                                    Case "ROC"
                                        EDesc = " Rate of Change Alarm"
                                End Select
                                ' The stored value and the text box are both set so the displayed
                                ' text matches PropValue.
                                FoundForm.m_controls(PropName & "_Desc").Prop.PropValue = nDesc & EDesc ' Set Description
                                FoundForm.m_controls(PropName & "_Desc").tbPropValue.Text = nDesc & EDesc
                            End If
                        End If
                        '' Units Section
                        If CStr(FoundForm.m_controls(PropName & "_Units").Prop.PropValue) = "" Then
                            ' Units are copied from Value_Units only when this alarm's own units
                            ' are blank and Value_Units is not empty.
                            Dim nUnits As String = FoundForm.m_controls("Value_Units").Prop.PropValue   ' Get Units
                            If nUnits <> "" Then
                                FoundForm.m_controls(PropName & "_Units").Prop.PropValue = nUnits
                                FoundForm.m_controls(PropName & "_Units").tbPropValue.Text = nUnits
                            End If
                        End If
                    End If
                End If
                ' Raised for every listed name, including Value_TargetEnable, whether or not a
                ' form was found.
                RaiseEvent TagTabEnabled(Me, e)
        End Select
    End Sub

    ''' <summary>
    ''' Unlike the Checked handler, there is no description or units auto-fill here. IsChecked is
    ''' also set after the PropValue write rather than before it.
    ''' </summary>
    Private Sub cbPropValue_UnChecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbPropValue.Unchecked
        RaiseEvent UnChecked(Me, e)
        If m_EnableChangedEvent Then
            Prop.PropValue = cbPropValue.IsChecked
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
        IsChecked = False
        Select Case Prop.PropName
            Case "HiHi_AlarmEnable", "HiHi_AlarmEnableWithTag", "Hi_AlarmEnable", "Hi_AlarmEnableWithTag", "Lo_AlarmEnable", "Lo_AlarmEnableWithTag",
                 "LoLo_AlarmEnable", "LoLo_AlarmEnableWithTag", "Dig_AlarmEnable", "Dig_AlarmEnableWithTag", "ROC_AlarmEnable", "ROC_AlarmEnableWithTag", "Value_TargetEnable"
                RaiseEvent TagTabEnabled(Me, e)
        End Select
    End Sub

    ''' <summary>
    ''' Runs on Loaded and syncs IsChecked and PropValue with the checkbox's initial state.
    ''' PropValue is written only when PropType is Boolean and changed events are enabled. It
    ''' neither raises PropValueChanged nor sets HasChanged.
    ''' </summary>
    Private Sub cbPropValue_CheckedStateChanged(Sender As Object, e As RoutedEventArgs) Handles cbPropValue.Loaded
        If m_Prop.PropType Is GetType(Boolean) Then
            If cbPropValue.IsChecked Then
                RaiseEvent Checked(Me, e)
                IsChecked = True
                If m_EnableChangedEvent = True Then
                    Prop.PropValue = cbPropValue.IsChecked
                End If
            Else
                RaiseEvent UnChecked(Me, e)
                If m_EnableChangedEvent = True Then
                    Prop.PropValue = cbPropValue.IsChecked
                End If
                IsChecked = False
            End If
        End If

        Select Case Prop.PropName
            Case "HiHi_AlarmEnable", "HiHi_AlarmEnableWithTag", "Hi_AlarmEnable", "Hi_AlarmEnableWithTag", "Lo_AlarmEnable", "Lo_AlarmEnableWithTag",
                 "LoLo_AlarmEnable", "LoLo_AlarmEnableWithTag", "Dig_AlarmEnable", "Dig_AlarmEnableWithTag", "ROC_AlarmEnable", "ROC_AlarmEnableWithTag", "Value_TargetEnable"
                ' TagTabEnabled is raised for the alarm names even when PropType is not Boolean.
                RaiseEvent TagTabEnabled(Me, e)
        End Select
    End Sub

    Private Sub cmbEnum_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbEnum.SelectionChanged
        ' SelectedValue is Nothing when the selection is cleared, and that case is ignored.
        If cmbEnum.SelectedValue IsNot Nothing Then
            SelectedItem = cmbEnum.SelectedValue.ToString()
            SelectedIndex = cmbEnum.SelectedIndex
            If m_EnableChangedEvent Then
                ' PropValue receives the selected item object, while the SelectedItem property
                ' holds the string form of SelectedValue.
                Prop.PropValue = cmbEnum.SelectedItem
                RaiseEvent PropValueChanged(Me, e)
                HasChanged = True
            End If
        End If
    End Sub

    Private Sub tbPropValue_Changed(sender As Object, e As TextChangedEventArgs) Handles tbPropValue.TextChanged
        If m_EnableChangedEvent Then
            Prop.PropValue = tbPropValue.Text
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
        ' LicenseCode is stored and announced even while changed events are disabled, and
        ' HasChanged is not set. When changed events are enabled, the value is written and the
        ' event raised twice.
        If Prop.PropName = "LicenseCode" Then
            Prop.PropValue = tbPropValue.Text
            RaiseEvent PropValueChanged(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' There is no Handles clause, so this runs only if attached with AddHandler. It raises
    ''' TagNameChangedEvent but never writes PropValue.
    ''' </summary>
    Private Sub TagNameChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        If m_EnableChangedEvent Then
            RaiseEvent TagNameChangedEvent(Me, e)
            HasChanged = True
        End If
    End Sub

End Class
