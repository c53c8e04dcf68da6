' Handles selection in the tag tree view and keeps the property grid in step with it. TagSelected
' and GroupSelected fill the grid for a tag or a group, CreateTagContextMenu builds the three
' right-click menus, and the recursive ExpandAll and CollapseAll helpers walk the tree's item
' containers. The Update*DriverInterfaces methods rebuild each driver-interface dropdown from its
' matching parameter-source choice. They share m_LoadingProperites with the selection code:
' TagSelected holds it True while it calls them, so they only refresh controls and do not report
' PropValueChanged during a load. m_TagSelected, m_SelectedGroup and m_LastSelectedTagName record
' what is currently shown.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


#Region "HMI Control Window Properties"

#End Region


    ''' <summary>
    ''' Works from m_TreeViewLastSelectedTag, which must already hold the tag's full path and be a
    ''' key of m_TagTreeViewItems, since the lookup below uses it directly.
    ''' </summary>
    Private Sub TagSelected()
        ' see if we need to prompt to save the current changes
        If m_ApplyChanges = True Then
            If m_NameChanged Then
                Xceed.Wpf.Toolkit.MessageBox.Show("New Tag Name was not saved.", "Name Change Aborted", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                Dim apply As New dlgApplyChanges
                If apply.ShowDialog = True Then
                    ApplyChanges()
                End If
            End If
            btnApplyChanges.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
        End If
        ' Set before any control is touched so that refreshes fired during the load are not
        ' treated as user edits.
        m_LoadingProperites = True
        'set the selected Tag TextBOX 
        lblSelectedTag.Text = m_TreeViewLastSelectedTag
        ' set the properties for the selected tag
        Dim SelectedTag As String = m_TreeViewLastSelectedTag
        Dim tvItem As ContentControl
        tvItem = m_TagTreeViewItems(SelectedTag)
        BringIntoView(tvItem)
        ' The previous highlight is cleared before the new item is styled, and m_LastSelectedCC
        ' keeps the styled item for the next clear.
        clearPrevForeground()
        'set the  style
        If DarkTheme = True Then
            tvItem.Style = FindResource("TVTagSelectedDark")
        Else
            tvItem.Style = FindResource("TVTagSelectedLight")
        End If
        m_LastSelectedCC = tvItem
        GridProps.Visibility = Visibility.Visible
        m_TagSelected = True
        'fill in the properites grid
        GetProperties(lblSelectedTag.Text)
        ' Stays True through the TagName update and the driver-interface refreshes below, until
        ' all of them have run.
        m_LoadingProperites = True
        Dim TagNameProp As ClassProperty
        TagNameProp = m_controls("TagName").Prop 'gets the local prop to set

        ' Only the last dotted segment is shown as the name, e.g. "Area1.Pump.Speed" splits into
        ' three parts and the TagName control shows "Speed"; a path without a dot is shown whole.
        If SelectedTag.Contains(".") Then
            Dim arr() = SelectedTag.Split(".")
            TagNameProp.PropValue = arr(arr.Length - 1)
        Else
            TagNameProp.PropValue = SelectedTag
        End If

        TagNameProp.PropDescription = "Tag Name"
        m_controls("TagName").Visibility = Visibility.Visible
        m_controls("TagName").Prop = TagNameProp
        m_controls("TagName").Refresh()
        ' A star height shows the property row for a tag; GroupSelected sets this row to height 0
        ' to hide it.
        grdPropRow.Height = New GridLength(1, GridUnitType.Star)
        m_LastSelectedTagName = lblSelectedTag.Text

        m_controls("Value_ParameterSource").Refresh()
        ' Each Update call first checks that ConfigurationType is Tags; with the loading flag
        ' still True, none of them calls PropValueChanged.
        UpdateValueDriverInterfaces()
        UpdateHiHiDriverInterfaces()
        UpdateHiDriverInterfaces()
        UpdateLoDriverInterfaces()
        UpdateLoLoDriverInterfaces()
        UpdateDigDriverInterfaces()
        UpdateROCDriverInterfaces()
        UpdateTargetDriverInterfaces()
        ' Loading is finished, so later control changes count as edits; the value timer is then
        ' started with an interval of 100.
        m_LoadingProperites = False
        m_UpdateValueTimer.Interval = 100
        m_UpdateValueTimer.Enabled = True
        ' An empty m_SelectedGroup marks a tag, not a group, as the current selection.
        m_SelectedGroup = ""
        btnAddTag.IsEnabled = True
        btnAddGroup.IsEnabled = True
        m_TVIChangeHandled = False
        m_TagSelected = True
        UpdateEnabledTabs()
    End Sub
    ''' <summary>
    ''' Fills the grid for a group node. It reads the selected TreeViewItem's Tag as the group's
    ''' full path instead of using m_TreeViewLastSelectedTag.
    ''' </summary>
    Private Sub GroupSelected()
        ' set the properties for the selected tag
        m_LoadingProperites = True
        ' With nothing selected, the method clears the loading flag and leaves without changing
        ' the grid.
        If TV.SelectedItem Is Nothing Then
            m_LoadingProperites = False
            Exit Sub
        End If
        'set the selected Tag TextBOX 
        lblSelectedTag.Text = TV.SelectedItem.Tag.Replace(m_RootNameGroup & ".", "")
        lblSelectedTag.Text = lblSelectedTag.Text.Replace(m_RootNameGroup, "")
        'find the selected group in the TV
        Dim GroupName As String = TV.SelectedItem.Tag
        Dim TVI As TreeViewItem = TV.SelectedItem

        ' If no tag has been shown yet, the property controls may not exist. They are rebuilt from
        ' the default properties for "" and SetUpUIProps, so that m_controls("TagName") is
        ' available below. Setting m_TagSelected keeps this rebuild from running again. If the
        ' defaults come back as Nothing, the method leaves.
        If m_TagSelected = False Then
            If Not m_Props Is Nothing Then
                m_Props.Clear()
            End If
            m_Props = GetDefaultProperties("")
            GridProps.Children.Clear()
            SetUpUIProps()
            If m_Props Is Nothing Then
                m_LoadingProperites = False
                Exit Sub
            End If
            btnAddTag.IsEnabled = True
            btnAddGroup.IsEnabled = True
            m_TagSelected = True
        End If

        Dim TagNameProp As ClassProperty
        ' The group name is written only when the TagName control exists.
        If Me.m_controls.ContainsKey("TagName") = True Then
            TagNameProp = m_controls("TagName").Prop 'gets the local prop to set

            ' The root node shows the fixed name "Tags"; any other group shows its last dotted
            ' segment, the same way TagSelected shows a tag.
            If GroupName <> m_RootNameGroup Then
                If GroupName.Contains(".") Then
                    Dim arr() = GroupName.Split(".")
                    TagNameProp.PropValue = arr(arr.Length - 1)
                Else
                    TagNameProp.PropValue = GroupName
                End If
            Else
                TagNameProp.PropValue = "Tags"
            End If


            TagNameProp.PropDescription = "Group Name"
            ' Groups have no editable property row, so the row is hidden, the TagName control is
            ' collapsed and m_LastSelectedTagName is cleared. The full path is kept in
            ' m_SelectedGroup for later group actions.
            grdPropRow.Height = New GridLength(0)
            m_LastSelectedTagName = ""
            m_SelectedGroup = GroupName
            m_controls("TagName").Visibility = Visibility.Collapsed
            m_controls("TagName").Prop = TagNameProp
            m_controls("TagName").Refresh()
            btnAddTag.IsEnabled = True
            btnAddGroup.IsEnabled = True
            m_TVIChangeHandled = False
            ' Selecting a group also opens it in the tree.
            TV.SelectedItem.IsExpanded = True


            m_LoadingProperites = False

        End If
    End Sub

#Region "Component routines"

    ' create the tag box context menu 
    Private Sub CreateTagContextMenu()
        ' Builds three menus: one for tags, one for ordinary groups and one for the root group.
        ' Some handlers serve more than one item: DeleteTag handles both "Delete Tag" and "Delete
        ' Group", and DeletewithCSV, AddToWatch, ExpandGroup, CollaspeGroup and ExportToCSV are
        ' shared across menus.
        TagContextMenu = New ContextMenu
        Dim MnuDuplicateTag As New MenuItem
        MnuDuplicateTag.Header = "Duplicate Tag"
        AddHandler MnuDuplicateTag.Click, AddressOf DuplicateTag
        TagContextMenu.Items.Add(MnuDuplicateTag)
        TagContextMenu.Items.Add(New Separator)
        Dim MnuDeleteTag As New MenuItem
        MnuDeleteTag.Header = "Delete Tag"
        AddHandler MnuDeleteTag.Click, AddressOf DeleteTag
        TagContextMenu.Items.Add(MnuDeleteTag)
        Dim MnuDeleteTagCSV As New MenuItem
        MnuDeleteTagCSV.Header = "Delete with CSV"
        AddHandler MnuDeleteTagCSV.Click, AddressOf DeletewithCSV
        TagContextMenu.Items.Add(MnuDeleteTagCSV)
        TagContextMenu.Items.Add(New Separator)
        Dim MnuAddToWatchTag As New MenuItem
        MnuAddToWatchTag.Header = "Add to Watch"
        AddHandler MnuAddToWatchTag.Click, AddressOf AddToWatch
        TagContextMenu.Items.Add(MnuAddToWatchTag)
        TagContextMenu.Items.Add(New Separator)

        ' "Expand All" and "Collapse All" appear only on the tag menu; the group menus offer only
        ' group-level expand and collapse.
        Dim MnuExpandAll As New MenuItem
        MnuExpandAll.Header = "Expand All"
        AddHandler MnuExpandAll.Click, AddressOf ExpandAll
        TagContextMenu.Items.Add(MnuExpandAll)
        Dim MnuCollapseAll As New MenuItem
        MnuCollapseAll.Header = "Collapse All"
        AddHandler MnuCollapseAll.Click, AddressOf CollaspeAll
        TagContextMenu.Items.Add(MnuCollapseAll)

        GroupContextMenu = New ContextMenu
        Dim MnuAddTagToGroup As New MenuItem
        MnuAddTagToGroup.Header = "Add Tag"
        AddHandler MnuAddTagToGroup.Click, AddressOf AddTag
        GroupContextMenu.Items.Add(MnuAddTagToGroup)
        Dim MnuAddGroup As New MenuItem
        MnuAddGroup.Header = "Add Group"
        AddHandler MnuAddGroup.Click, AddressOf AddGroup
        GroupContextMenu.Items.Add(MnuAddGroup)

        GroupContextMenu.Items.Add(New Separator)
        Dim MnuDuplicateGroup As New MenuItem
        MnuDuplicateGroup.Header = "Duplicate Group"
        AddHandler MnuDuplicateGroup.Click, AddressOf DuplicateGroup
        GroupContextMenu.Items.Add(MnuDuplicateGroup)

        GroupContextMenu.Items.Add(New Separator)
        Dim MnuDeleteGroup As New MenuItem
        MnuDeleteGroup.Header = "Delete Group"
        AddHandler MnuDeleteGroup.Click, AddressOf DeleteTag
        GroupContextMenu.Items.Add(MnuDeleteGroup)
        Dim MnuDeleteGroupCSV As New MenuItem
        MnuDeleteGroupCSV.Header = "Delete with CSV"
        AddHandler MnuDeleteGroupCSV.Click, AddressOf DeletewithCSV
        GroupContextMenu.Items.Add(MnuDeleteGroupCSV)
        GroupContextMenu.Items.Add(New Separator)
        Dim MnuAddToWatchGroup As New MenuItem
        MnuAddToWatchGroup.Header = "Add to Watch"
        AddHandler MnuAddToWatchGroup.Click, AddressOf AddToWatch
        GroupContextMenu.Items.Add(MnuAddToWatchGroup)
        GroupContextMenu.Items.Add(New Separator)
        Dim MnuExpandGroup As New MenuItem
        MnuExpandGroup.Header = "Expand Group"
        AddHandler MnuExpandGroup.Click, AddressOf ExpandGroup
        GroupContextMenu.Items.Add(MnuExpandGroup)
        Dim MnuCollaspeGroup As New MenuItem
        MnuCollaspeGroup.Header = "Collapse Group"
        AddHandler MnuCollaspeGroup.Click, AddressOf CollaspeGroup
        GroupContextMenu.Items.Add(MnuCollaspeGroup)
        GroupContextMenu.Items.Add(New Separator)
        Dim MnuExportGroupCSV As New MenuItem
        MnuExportGroupCSV.Header = "Export to CSV"
        AddHandler MnuExportGroupCSV.Click, AddressOf ExportToCSV
        GroupContextMenu.Items.Add(MnuExportGroupCSV)


        ' The root menu has no duplicate or single-group delete and instead offers "Delete All".
        RootGroupContextMenu = New ContextMenu
        Dim MnuAddTagToRootGroup As New MenuItem
        MnuAddTagToRootGroup.Header = "Add Tag"
        AddHandler MnuAddTagToRootGroup.Click, AddressOf AddTag
        RootGroupContextMenu.Items.Add(MnuAddTagToRootGroup)
        Dim MnuAddRootGroup As New MenuItem
        MnuAddRootGroup.Header = "Add Group"
        AddHandler MnuAddRootGroup.Click, AddressOf AddGroup
        RootGroupContextMenu.Items.Add(MnuAddRootGroup)
        RootGroupContextMenu.Items.Add(New Separator)

        Dim MnuDeleteRootGroupCSV As New MenuItem
        MnuDeleteRootGroupCSV.Header = "Delete with CSV"
        AddHandler MnuDeleteRootGroupCSV.Click, AddressOf DeletewithCSV
        RootGroupContextMenu.Items.Add(MnuDeleteRootGroupCSV)

        Dim MnuDeleteAll As New MenuItem
        MnuDeleteAll.Header = "Delete All"
        AddHandler MnuDeleteAll.Click, AddressOf DeleteAll
        RootGroupContextMenu.Items.Add(MnuDeleteAll)
        RootGroupContextMenu.Items.Add(New Separator)
        Dim MnuAddToRootWatchGroup As New MenuItem
        MnuAddToRootWatchGroup.Header = "Add to Watch"
        AddHandler MnuAddToRootWatchGroup.Click, AddressOf AddToWatch
        RootGroupContextMenu.Items.Add(MnuAddToRootWatchGroup)
        RootGroupContextMenu.Items.Add(New Separator)
        Dim MnuExpandRootGroup As New MenuItem
        MnuExpandRootGroup.Header = "Expand Group"
        AddHandler MnuExpandRootGroup.Click, AddressOf ExpandGroup
        RootGroupContextMenu.Items.Add(MnuExpandRootGroup)
        Dim MnuCollaspeRootGroup As New MenuItem
        MnuCollaspeRootGroup.Header = "Collapse Group"
        AddHandler MnuCollaspeRootGroup.Click, AddressOf CollaspeGroup
        RootGroupContextMenu.Items.Add(MnuCollaspeRootGroup)
        RootGroupContextMenu.Items.Add(New Separator)
        Dim MnuExportRootGroupCSV As New MenuItem
        MnuExportRootGroupCSV.Header = "Export to CSV"
        AddHandler MnuExportRootGroupCSV.Click, AddressOf ExportToCSV
        RootGroupContextMenu.Items.Add(MnuExportRootGroupCSV)


    End Sub
    ''' <summary>
    ''' Walks the tree depth-first and expands each TreeViewItem container it finds, with children
    ''' handled before their parent. ContainerFromItem returns Nothing for items whose containers
    ''' have not been generated, so those branches are skipped. Any exception ends the walk
    ''' silently.
    ''' </summary>
    Private Sub ExpandAll(ByVal items As ItemsControl, ByVal expand As Boolean)
        Try
            For Each obj In items.Items
                Dim childItemsControl As ItemsControl = TryCast(items.ItemContainerGenerator.ContainerFromItem(obj), ItemsControl)
                If Not childItemsControl Is Nothing Then
                    ExpandAll(childItemsControl, expand)
                End If
                Dim childTreeViewItem = TryCast(childItemsControl, TreeViewItem)

                If Not childTreeViewItem Is Nothing Then
                    childTreeViewItem.IsExpanded = True
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Does the same walk as ExpandAll but sets each found container to collapsed. It has no
    ''' exception handler, so a failure reaches the caller.
    ''' </summary>
    Private Sub CollapseAll(ByVal items As ItemsControl, ByVal collapse As Boolean)
        For Each obj In items.Items
            Dim childItemsControl As ItemsControl = TryCast(items.ItemContainerGenerator.ContainerFromItem(obj), ItemsControl)
            If Not childItemsControl Is Nothing Then
                CollapseAll(childItemsControl, collapse)
            End If
            Dim childTreeViewItem = TryCast(childItemsControl, TreeViewItem)

            If Not childTreeViewItem Is Nothing Then
                childTreeViewItem.IsExpanded = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' For tag configuration, reads the HiHi parameter source. When the source is anything other
    ''' than "Value", the HiHi driver-interface property is rebuilt by Refresh_DriverInterface from
    ''' that source, the current property and the current selection, then stored back and redrawn.
    ''' When the source is "Value", the dropdown keeps the state from the first Refresh.
    ''' PropValueChanged is called only outside a load.
    ''' </summary>
    Private Sub UpdateHiHiDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("HiHi_DriverInterface").Refresh()
            Dim psItem As String = m_controls("HiHi_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("HiHi_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("HiHi_DriverInterface").Prop
                m_controls("HiHi_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("HiHi_DriverInterface").Refresh()
            End If
            If Not m_LoadingProperites Then
                PropValueChanged()

            End If

        End If
    End Sub
    ''' <summary>
    ''' Same steps as the HiHi version, using the Hi_ParameterSource and Hi_DriverInterface
    ''' controls.
    ''' </summary>
    Private Sub UpdateHiDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("Hi_DriverInterface").Refresh()
            Dim psItem As String = m_controls("Hi_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("Hi_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Hi_DriverInterface").Prop
                m_controls("Hi_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("Hi_DriverInterface").Refresh()
            End If

            If Not m_LoadingProperites Then
                PropValueChanged()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the HiHi version, using the Lo controls.
    ''' </summary>
    Private Sub UpdateLoDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("Lo_DriverInterface").Refresh()
            Dim psItem As String = m_controls("Lo_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("Lo_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Lo_DriverInterface").Prop
                m_controls("Lo_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("Lo_DriverInterface").Refresh()
            End If
            If Not m_LoadingProperites Then
                PropValueChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the HiHi version, using the LoLo controls.
    ''' </summary>
    Private Sub UpdateLoLoDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("LoLo_DriverInterface").Refresh()
            Dim psItem As String = m_controls("LoLo_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("LoLo_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("LoLo_DriverInterface").Prop
                m_controls("LoLo_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("LoLo_DriverInterface").Refresh()
            End If
            If Not m_LoadingProperites Then
                PropValueChanged()

            End If

        End If
    End Sub
    ''' <summary>
    ''' Same steps as the HiHi version, using the Dig controls.
    ''' </summary>
    Private Sub UpdateDigDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("Dig_DriverInterface").Refresh()

            Dim psItem As String = m_controls("Dig_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("Dig_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Dig_DriverInterface").Prop
                m_controls("Dig_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("Dig_DriverInterface").Refresh()
            End If

            If Not m_LoadingProperites Then
                PropValueChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the HiHi version, using the ROC controls.
    ''' </summary>
    Private Sub UpdateROCDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("ROC_DriverInterface").Refresh()
            Dim psItem As String = m_controls("ROC_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diitem As String = m_controls("ROC_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("ROC_DriverInterface").Prop
                m_controls("ROC_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diitem)
                m_controls("ROC_DriverInterface").Refresh()
            End If

            If Not m_LoadingProperites Then
                PropValueChanged()

            End If

        End If
    End Sub
    ''' <summary>
    ''' The target has two driver-interface dropdowns, MQTT and AzureIoT, both driven by
    ''' Value_TargetDestinationType. When the destination is not "Tag", each is rebuilt with the
    ''' same destination value but its own current selection. When it is "Tag", both keep the state
    ''' from their first Refresh.
    ''' </summary>
    Private Sub UpdateTargetDriverInterfaces()
        Dim DriverInterfaceProp As ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("Value_TargetAzureIoTDriverInterface").Refresh()
            m_controls("Value_TargetMQTTDriverInterface").Refresh()
            Dim psItem As String = m_controls("Value_TargetDestinationType").SelectedItem
            If psItem <> "Tag" Then
                Dim diItem As String = m_controls("Value_TargetMQTTDriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Value_TargetMQTTDriverInterface").Prop
                m_controls("Value_TargetMQTTDriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diItem)
                m_controls("Value_TargetMQTTDriverInterface").Refresh()
                diItem = m_controls("Value_TargetAzureIoTDriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Value_TargetAzureIoTDriverInterface").Prop
                m_controls("Value_TargetAzureIoTDriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diItem)
                m_controls("Value_TargetAzureIoTDriverInterface").Refresh()
            End If
            If Not m_LoadingProperites Then
                PropValueChanged()
            End If
        End If
    End Sub

#End Region


End Class
