' Handles the property form's load-time setup, the highlighting of the alarm tab headers,
' dirty-state tracking when a name changes, and the Delete and arrow keys. These methods share
' form state. m_controls maps property names to their controls. TV and LV are the tree and list
' views, and m_MyTab and m_LastTabSelected are the alarm tabs. Flags such as m_NameChanged,
' m_ApplyChanges, m_UpKey and m_DownKey record what happened. PropertyForm_Loaded fills the
' network node list, settles the TCP port and then selects a node. CloseProperties reverses setup
' by stopping timers, clearing collections and dropping m_controls, which must be rebuilt before
' any method that indexes it runs again.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports FENREVEL_DriverLibrary

Partial Public Class PropertyForm
    Inherits Control

    ''' <summary>
    ''' Recolours the "lblTag" label in the header of m_LastTabSelected after one alarm-enable
    ''' property changes, so that tab must be the one showing the changed property. Each alarm level
    ''' has a plain flag and a WithTag flag, and the header turns green if either is set. For
    ''' example, HiHi_AlarmEnable False with HiHi_AlarmEnableWithTag True gives True Or False =
    ''' True, so the label becomes LimeGreen. Any exception, such as a missing key in m_controls, is
    ''' swallowed and leaves the colours as they were.
    ''' </summary>
    Private Sub TabEnableChanged(sender As Object, e As RoutedEventArgs)
        Dim ChangedProp = DirectCast(sender, FENREVELProp)

        Try
            ' The header is treated late-bound as a panel whose Children include a label named
            ' "lblTag"; other children are skipped.
            For Each frmElement In m_LastTabSelected.Header.Children
                Dim ChildName = frmElement.Name
                ' Reset for every child, so a property name matching no Case leaves it False and
                ' restores the default colour.
                Dim tabEnabled = False

                If ChildName = "lblTag" Then

                    Select Case ChangedProp.Prop.PropName
                        Case "HiHi_AlarmEnable", "HiHi_AlarmEnableWithTag"
                            If m_controls("HiHi_AlarmEnable").Prop.PropValue Or m_controls("HiHi_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        Case "Hi_AlarmEnable", "Hi_AlarmEnableWithTag"
                            If m_controls("Hi_AlarmEnable").Prop.PropValue Or m_controls("Hi_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        Case "Lo_AlarmEnable", "Lo_AlarmEnableWithTag"
                            If m_controls("Lo_AlarmEnable").Prop.PropValue Or m_controls("Lo_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        Case "LoLo_AlarmEnable", "LoLo_AlarmEnableWithTag"
                            If m_controls("LoLo_AlarmEnable").Prop.PropValue Or m_controls("LoLo_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        Case "Dig_AlarmEnable", "Dig_AlarmEnableWithTag"
                            If m_controls("Dig_AlarmEnable").Prop.PropValue Or m_controls("Dig_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        Case "ROC_AlarmEnable", "ROC_AlarmEnableWithTag"
                            If m_controls("ROC_AlarmEnable").Prop.PropValue Or m_controls("ROC_AlarmEnableWithTag").Prop.PropValue Then
                                tabEnabled = True
                            End If
                        ' The value target has only one flag, so no WithTag variant is combined
                        ' here.
                        Case "Value_TargetEnable"
                            If m_controls("Value_TargetEnable").Prop.PropValue Then
                                tabEnabled = True
                            End If
                    End Select

                    If tabEnabled Then
                        frmElement.Foreground = Brushes.LimeGreen
                    Else
                        ' Restores the form's own foreground rather than a fixed colour, so the
                        ' normal header follows the form's styling.
                        frmElement.Foreground = Me.Foreground
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recolours all seven alarm tab headers at once, using fixed positions. Item 1 is HiHi, 2 Hi,
    ''' 3 Lo, 4 LoLo, 5 digital, 6 ROC and 7 the value target, and item 0 is never touched.
    ''' Reordering the tabs means changing these indices. Nothing happens while m_MyTab is Nothing.
    ''' There is no Try here, so a missing m_controls entry raises to the caller.
    ''' </summary>
    Private Sub UpdateEnabledTabs()
        If m_MyTab IsNot Nothing Then
            SetHeaderLabel(CType(m_MyTab.Items(1), TabItem), m_controls("HiHi_AlarmEnable").Prop.PropValue Or m_controls("HiHi_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(2), TabItem), m_controls("Hi_AlarmEnable").Prop.PropValue Or m_controls("Hi_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(3), TabItem), m_controls("Lo_AlarmEnable").Prop.PropValue Or m_controls("Lo_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(4), TabItem), m_controls("LoLo_AlarmEnable").Prop.PropValue Or m_controls("LoLo_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(5), TabItem), m_controls("Dig_AlarmEnable").Prop.PropValue Or m_controls("Dig_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(6), TabItem), m_controls("ROC_AlarmEnable").Prop.PropValue Or m_controls("ROC_AlarmEnableWithTag").Prop.PropValue)
            SetHeaderLabel(CType(m_MyTab.Items(7), TabItem), m_controls("Value_TargetEnable").Prop.PropValue)
        End If
    End Sub

    ''' <summary>
    ''' Shared by UpdateEnabledTabs: makes the tab's "lblTag" label LimeGreen when Enabled,
    ''' otherwise the form foreground. Exceptions, such as a header without Children, are swallowed
    ''' and leave the colour unchanged.
    ''' </summary>
    Private Sub SetHeaderLabel(ByVal TabItem As TabItem, ByVal Enabled As Boolean)
        Try
            For Each frmElement In TabItem.Header.Children
                If frmElement.Name = "lblTag" Then
                    If Enabled Then
                        frmElement.Foreground = Brushes.LimeGreen
                    Else
                        frmElement.Foreground = Me.Foreground
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks the form as needing Apply after a name edit. Edits made while properties are being
    ''' loaded programmatically are ignored, so filling the form does not make it dirty.
    ''' </summary>
    Private Sub NameChanged()
        If m_LoadingProperites Then Exit Sub

        ' In Tags mode the Apply state is set even when nothing is selected, before the selection
        ' checks below can exit.
        If ConfigurationType = ConfigType.Tags Then
            m_NameChanged = True
            btnApplyChanges.IsEnabled = True
            m_ApplyChanges = True
        End If

        ' Outside Tags mode a real selection is required: a list item in list mode, or, in groups
        ' mode, a tree item whose Tag is set and is not a folder.
        If m_IsGroupsMode = False Then
            If LV.SelectedItem Is Nothing Then Exit Sub
        Else
            If TV.SelectedItem Is Nothing Then Exit Sub
            If DirectCast(TV.SelectedItem, TreeViewItem).Tag Is Nothing Then Exit Sub
            ' Tree items tagged "@#+Folder" are folders, and a name change on them never enables
            ' Add, Apply or Clear.
            If DirectCast(TV.SelectedItem, TreeViewItem).Tag.ToString = "@#+Folder" Then Exit Sub
        End If

        m_NameChanged = True

        ' Only this path, reached with a valid selection, also enables Add and Clear.
        btnAddTag.IsEnabled = True
        btnApplyChanges.IsEnabled = True
        btnClearForm.IsEnabled = True
        m_ApplyChanges = True
    End Sub

    ''' <summary>
    ''' Runs in the preview (tunnelling) phase, so it sees keys before the focused child handles
    ''' them. Delete removes the selected item only when that item itself has keyboard focus, so
    ''' Delete typed in an editor keeps editing text. For most types btnAddGroup must also be
    ''' enabled. Each configuration type routes to its own delete routine, and e.Handled stops the
    ''' key from going further.
    ''' </summary>
    Private Sub MePreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Delete Then
            Select Case ConfigurationType
                Case ConfigType.Tags

                    ' With no remembered tag name, the tree's selected item must exist and have
                    ' focus. With a name, the control stored for it in m_TagTreeViewItems must
                    ' have focus, and an unknown name cancels the delete.
                    If m_TreeViewLastSelectedTag = "" AndAlso TV.SelectedItem Is Nothing Then
                        Exit Sub
                    ElseIf m_TreeViewLastSelectedTag = "" Then
                        ' Late-bound access to IsFocused on the selected item.
                        If Not TV.SelectedItem.IsFocused Then
                            Exit Sub
                        End If
                    Else
                        If m_TagTreeViewItems.ContainsKey(m_TreeViewLastSelectedTag) Then
                            Dim c = DirectCast(m_TagTreeViewItems(m_TreeViewLastSelectedTag), ContentControl)
                            If c.IsFocused = False Then Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                    DeleteTag()
                    ' Marking the key handled keeps Delete from also reaching the tree or other
                    ' handlers after the tag is removed.
                    e.Handled = True
                Case ConfigType.Drivers
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDriver()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDriver()
                        e.Handled = True
                    End If
                Case ConfigType.DataLogging
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDBLoggingGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDBLoggingGroup()
                        e.Handled = True
                    End If
                Case ConfigType.AlarmLogging
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteAlarmLoggingGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteAlarmLoggingGroup()
                        e.Handled = True
                    End If
                Case ConfigType.AlarmNotification
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteAlarmNotificationGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteAlarmNotificationGroup()
                        e.Handled = True
                    End If
                ' Alarm and events has no groups-mode branch and always checks the list view.
                Case ConfigType.AlarmAndEvents
                    If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                    DeleteAlarmAndEventGroup()
                    e.Handled = True
                Case ConfigType.Reports
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteReportGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteReportGroup()
                        e.Handled = True
                    End If
                Case ConfigType.Recipe
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteRecipeGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteRecipeGroup()
                        e.Handled = True
                    End If
                Case ConfigType.DataRoute
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDataRouteGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteDataRouteGroup()
                        e.Handled = True
                    End If
                Case ConfigType.LiveDataCloud
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteLiveDataCloud()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteLiveDataCloud()
                        e.Handled = True
                    End If
                Case ConfigType.Security
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteSecurityGroup()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteSecurityGroup()
                        e.Handled = True
                    End If
                Case ConfigType.Users
                    If m_IsGroupsMode Then
                        If TV.SelectedItem Is Nothing OrElse DirectCast(TV.SelectedItem, TreeViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteUser()
                        e.Handled = True
                    Else
                        If LV.SelectedItem Is Nothing OrElse DirectCast(LV.SelectedItem, ListViewItem).IsFocused = False OrElse btnAddGroup.IsEnabled = False Then Exit Sub
                        DeleteUser()
                        e.Handled = True
                    End If
            End Select

        End If

        ' In Tags mode with a selection, Up and Down only record the direction in m_UpKey or
        ' m_DownKey. The key is not marked handled, so the tree's own navigation still moves the
        ' selection.
        If e.Key = Key.Up Then
            Try
                If ConfigurationType = ConfigType.Tags Then
                    If TV.SelectedItem Is Nothing Then Exit Sub
                    m_UpKey = True
                End If
            Catch ex As Exception
            End Try
        End If
        If e.Key = Key.Down Then
            Try
                If ConfigurationType = ConfigType.Tags Then
                    If TV.SelectedItem Is Nothing Then Exit Sub
                    m_DownKey = True
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Merges the saved node list into m_NetworkNodesList without duplicates and binds it to the
    ''' node combo box. It then settles the TCP port and selects a node. Last, it installs a tooltip
    ''' style and virtualization settings once.
    ''' </summary>
    Private Sub PropertyForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Settings_NodeList.Count > 0 Then
            For Each node In Settings_NodeList
                If m_NetworkNodesList.Contains(CStr(node)) = False Then
                    m_NetworkNodesList.Add(CStr(node))
                End If
            Next
        End If
        cbNetworkNode.ItemsSource = m_NetworkNodesList


        Dim LastSelectedNode As String = ""

        Try
            ' Reading the setting may throw; the value then stays "" and falls back to localhost
            ' below.
            LastSelectedNode = Settings_LastSelectedNodeForAutoSelect
        Catch
        End Try

        If LastSelectedNode = "" Then
            LastSelectedNode = "localhost"
        End If

        ' Starts True and is cleared only when the port file is read and parsed, so any failure
        ' falls back to the saved port setting.
        Dim CustomPortNumber As Boolean = True

        If LastSelectedNode.ToLower = "localhost" Then
            Try

                Dim reader As StreamReader = Nothing

                Try
                    ' For localhost the port comes from the first line of
                    ' ConfigFiles\TCPPortNumber.txt, under the OEM folder in common application
                    ' data.
                    reader = New StreamReader(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles\TCPPortNumber.txt")
                    Dim s1 As String = reader.ReadLine()
                    ' The parsed value is discarded. The call only throws on a bad first line,
                    ' such as "abc", or on an empty file where ReadLine returns Nothing. The catch
                    ' then closes the reader and the saved setting is used.
                    Integer.Parse(s1)
                    tbTCPPort.Text = s1
                    LastUsedTCPPort = s1
                    CustomPortNumber = False
                    reader.Close()
                Catch
                    Try
                        ' The reader is closed on the failure path too, so a parse error does not
                        ' leave the file open.
                        If reader IsNot Nothing Then
                            reader.Close()
                        End If
                    Catch
                    End Try
                End Try
            Catch
            End Try
        End If

        If CustomPortNumber = True Then
            Try
                tbTCPPort.Text = Settings_LastSelectedTCPPort.ToString
                LastUsedTCPPort = Settings_LastSelectedTCPPort.ToString
            Catch
            End Try
        End If

        ' IsNumeric accepts text such as "58727.5", but Convert.ToInt32 then throws. The catch
        ' leaves m_TCPPortNumber at its previous value.
        If IsNumeric(tbTCPPort.Text) Then
            Try
                m_TCPPortNumber = Convert.ToInt32(tbTCPPort.Text)
            Catch
            End Try
        End If
        ' Any port text other than exactly "58727" gets a Firebrick background to flag it
        ' visually, and "58727" restores the transparent background.
        If tbTCPPort.Text <> "58727" Then
            tbTCPPort.Background = Brushes.Firebrick
        Else
            tbTCPPort.Background = Brushes.Transparent
        End If

        ' PreSelectNode is one-shot. It is cleared before SelectNetworkNode runs, so later loads
        ' go through AutoSelectNode.
        If PreSelectNode Then
            PreSelectNode = False
            m_AutoLoadCalled = True
            SelectNetworkNode(True, False, "", "")
        Else
            AutoSelectNode()
        End If

        Try
            ' Loaded can fire more than once for the same control. The flag keeps Resources.Add
            ' from being called again with the ToolTip type key, which would throw on a duplicate
            ' key.
            If m_ToolTipStyleLoaded = False Then
                m_ToolTipStyleLoaded = True

                ' An implicit ToolTip style that sets Visibility to Collapsed hides every tooltip
                ' inside this form. Items' ToolTip values still exist and are read as markers, as
                ' in PropsLoaded.
                Dim toolTipStyle As New Style(GetType(ToolTip))
                Dim setterCollapsed = New Setter(UIElement.VisibilityProperty, Visibility.Collapsed)
                toolTipStyle.Setters.Add(setterCollapsed)
                ' Sealing makes the style read-only before it is shared through the resource
                ' dictionary.
                toolTipStyle.Seal()
                Me.Resources.Add(GetType(ToolTip), toolTipStyle)
            End If
            ' Virtualization with recycling reuses tree item containers while scrolling, so
            ' per-item visual state must be set from the data, not left on containers.
            TV.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)


            TV.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the tree's current selection, which must not be Nothing. An item whose runtime
    ''' type name equals m_TagControlType calls TagSelected unless a tag is already marked selected.
    ''' An item whose header ToolTip is "Group" calls GroupSelected. Any other item does nothing.
    ''' </summary>
    Private Sub PropsLoaded()
        If TV.SelectedItem.GetType.FullName = m_TagControlType Then
            If Not m_TagSelected Then
                TagSelected()
            End If
            Exit Sub
        ElseIf TV.SelectedItem.Header.ToolTip = "Group" Then
            GroupSelected()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Tears down the loaded properties. The timers are stopped first, so no tick runs against the
    ''' collections cleared next. m_controls becomes Nothing, so the tab-highlighting methods need
    ''' it rebuilt. Resetting m_TagSelected lets PropsLoaded call TagSelected again.
    ''' </summary>
    Private Sub CloseProperties()
        TimerGetSystemStatus.Enabled = False
        m_UpdateValueTimer.Enabled = False
        GridProps.Children.Clear()
        ' Forces a collection after the property grid's children are released, before the tree and
        ' property list are cleared.
        GC.Collect()
        TV.Items.Clear()
        m_Props.Clear()
        m_controls = Nothing
        m_TagSelected = False
    End Sub
End Class
