' Window that browses Logix tags on a service node through BeldaTo.Config, then either saves them
' as a CSV file or imports them into a chosen tag group on that node. Loading the window or
' pressing Select checks the node's version, fills the driver-interface combo with ABLogix and
' ABSmart interfaces, and builds the root of the group tree. Choosing an interface lists its
' programs, and choosing a program fetches its tags into AB_Tags. AB_Tags is the shared working
' list: ApplyFilter copies matching items into FilteredTags, which the list view shows, and the
' export and upload routines turn AB_Tags into CSV rows under the same header. A group picked in
' the tree sets SelectTagGroup, which prefixes each tag name and gates the add buttons, and
' several routines log in first while NeedsLogin is still True.
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Documents
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class FormAB_Browse
    ''' <summary>
    ''' Working list rebuilt by UpdateOASTagList. It holds only tags with a known data type and no
    ''' "Hidden Field" address, and it feeds the filter, the CSV export and both uploads.
    ''' </summary>
    Dim AB_Tags As New List(Of OAS_Tag)
    ''' <summary>
    ''' Number of tags returned by the last fetch or selection, counted before the Unknown and
    ''' hidden tags are skipped, so it can be larger than AB_Tags.Count.
    ''' </summary>
    Dim Count As Integer
    Dim NodeText As String = ""
    ''' <summary>
    ''' Set while treeView_Groups_SelectedItemChanged is loading subgroups, so a selection change
    ''' raised during that load does not start a second load.
    ''' </summary>
    Dim AddingGroups As Boolean
    ''' <summary>
    ''' Every name registered for a tree item, kept so UnRegItems can unregister them all when the
    ''' node is selected again.
    ''' </summary>
    Dim RegisteredItems As New List(Of String)
    ''' <summary>
    ''' Dotted path of the selected tree group, taken from the item's Tag. When not empty, it is put
    ''' in front of each exported or uploaded tag name.
    ''' </summary>
    Dim SelectTagGroup As String
    Dim OASGroupAdded As Boolean = False
    ''' <summary>
    ''' Tracks whether the Log In button currently means Log Off. Each login block and
    ''' button_LogIn_Click keep it in step with the button caption.
    ''' </summary>
    Private m_LoggedIn As Boolean
    Private m_Programs As New List(Of String)
    Private m_NetworkNodeToUse As String
    ''' <summary>
    ''' Client for the service node. Every call passes TextBox_Node.Text as the node to query.
    ''' </summary>
    Dim BeldaTo As New BeldaTo.Config
    ''' <summary>
    ''' Items shown in ABTagListView. ApplyFilter clears and refills it from AB_Tags instead of
    ''' setting a filter predicate on the view.
    ''' </summary>
    Private FilteredTags As New ObservableCollection(Of OAS_Tag)
    Private TagsCollectionView As ICollectionView
    ''' <summary>
    ''' DriverSource is the driver interface name like "AB"
    ''' </summary>
    ''' <remarks></remarks>
    Dim DriverSource As String = String.Empty
    Private m_UserName As String
    Private m_Password As String

    ''' <summary>
    ''' Node address supplied by the caller. Me_Loaded copies it into TextBox_Node when it is not
    ''' empty, before the first connection attempt.
    ''' </summary>
    Public Property NetworkNodeToUse() As String
        Get
            Return m_NetworkNodeToUse
        End Get
        Set(ByVal value As String)
            m_NetworkNodeToUse = value
        End Set
    End Property

    ''' <summary>
    ''' Passed with Password to BeldaTo.LogIn on each login and shown in the window title.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property

    ''' <summary>
    ''' True until the first login. Each block that checks it sets it to False before calling LogIn,
    ''' so only the first such block logs in.
    ''' </summary>
    Dim NeedsLogin As Boolean = True

    'Load Tags for the selected ABLogix Program.
    Private Sub listBox_programs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles listBox_Programs.SelectionChanged
        ' Selection buttons stay disabled until items are selected in the freshly loaded list,
        ' because the old selection no longer applies.
        button_AddSelected.IsEnabled = False
        button_CSV_Export_Selected.IsEnabled = False
        UpdateOASTagList(False)
        ' The custom format drops leading zeros and adds group separators. 12345 shows as
        ' "12,345", and a count of 0 gives an empty number before " Tags".
        label_TagCount.Content = Count.ToString("#,###,###") + " Tags"
        button_CSV_Export.IsEnabled = True
    End Sub

    'Create CSV of All the Tags and may Create Tags in OAS Service for all Tags.
    Private Sub button_CSV_Export_Click(sender As Object, e As RoutedEventArgs) Handles button_CSV_Export.Click
        ' Rebuilds AB_Tags from the whole program, so the file holds all valid tags, not only the
        ' filtered ones.
        UpdateOASTagList(False)
        If AB_Tags.Count >= 1 Then
            CSVExport()
        End If
    End Sub

    'Create CSV of Selected Tags from List view and may create Tags in OAS Service.
    Private Sub button_CSV_Export_Selected_Click(sender As Object, e As RoutedEventArgs) Handles button_CSV_Export_Selected.Click
        ' Rebuilds AB_Tags from the list view's selection only. The list view then shows just
        ' those tags, because ApplyFilter refills it from AB_Tags.
        UpdateOASTagList(True)
        If AB_Tags.Count >= 1 Then
            CSVExport()
        End If
    End Sub

    'Write Tags to csv file and open dialog to save file.
    Private Sub CSVExport()

        ' A VB array bound is the upper index, so this holds AB_Tags.Count + 1 strings: the header
        ' at index 0 and one row per tag after it. For example, 3 tags give lines(0) to lines(3).
        Dim lines(AB_Tags.Count) As String
        lines(0) = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - AB Address,Value - AB Logix Data Type,Last Column"
        Dim lineCount As Integer = 0

        For Each tag As OAS_Tag In AB_Tags
            lineCount += 1
            ' Columns follow the header order. The address is wrapped in quotes so commas inside
            ' it stay in one field, and the name already had its commas replaced. Driver interface
            ' and poll rate come from the controls as they are now.
            lines(lineCount) = tag.FENREVELTagName & "," & GetWelreZoDataType(tag.TagDataType) & "," & tag.Source & "," & comboBox_DriverInterface.SelectedValue & "," + textBox_PollRate.Text + ",""" & tag.TagAddress & """," & GetLogixDataType(tag.TagDataType) + ",Last Column"
        Next

        Dim Save_Dialg As New Microsoft.Win32.SaveFileDialog()
        Save_Dialg.Filter = "Text Files(*.csv)|*.csv|All(*.*)|*"

        Dim result As Boolean? = Save_Dialg.ShowDialog()

        ' ShowDialog returns Nothing or False on cancel, so nothing is written unless the user
        ' confirmed a file name.
        If result = True Then

            Try 'Save csv content to file.
                IO.File.WriteAllLines(Save_Dialg.FileName, lines)

            Catch ex As Exception
                ' Any write failure is only reported, and the file may be left unwritten.
                Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "CSV Export", MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End If
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' An unset property is Nothing, which VB compares equal to "", so the text box keeps its
        ' XAML value.
        If NetworkNodeToUse <> "" Then
            TextBox_Node.Text = m_NetworkNodeToUse
        End If

        ' Connects before the view is bound, so drivers, programs and groups load as soon as the
        ' window appears.
        SelectNetworkNode()

        'Filter is accomplished using ICollectionView object.
        TagsCollectionView = CollectionViewSource.GetDefaultView(FilteredTags)
        ABTagListView.ItemsSource = TagsCollectionView
        ' The filter handler is attached only here, after the view is bound, so text changes
        ' before loading do not call ApplyFilter.
        AddHandler textBox_Filter.TextChanged, AddressOf textBox_Filter_TextChanged

    End Sub

    'Add Checkd Tags from List View to the OAS Service.
    Private Sub button_AddSelected_Click(sender As Object, e As RoutedEventArgs) Handles button_AddSelected.Click

        ' SelectNetworkNode clears this label, and only selecting a tree group that has a Tag sets
        ' it, so this demands a group chosen since the last connect.
        If labelSelectedGroup.Content = "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please select a OAS Folder first.", "Add Selected Items", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        UploadSelectedTags()

    End Sub

    'Add All tags listed for ABLogix Program to the Selected OAS Group.
    Private Sub button_AddAll_Click(sender As Object, e As RoutedEventArgs) Handles button_AddAll.Click

        UploadTags()

    End Sub

    ''' <summary>
    ''' Adds Logix tags to to the observable list Filteredtags that automatically updates the listView.
    ''' </summary>
    ''' <param name="SelectedOnly">Adds Logix tags to to the observable list or the filtered list Filteredtags that automatically updates the listView.</param>
    ''' <remarks></remarks>
    Private Sub UpdateOASTagList(ByVal SelectedOnly As Boolean)

        ' Holds either the list view's selection or a fresh fetch from the service, before the
        ' filtering below.
        Dim OASTags As New List(Of OAS_Tag)
        Dim OASTag As OAS_Tag

        label_TagCount.Content = ""

        If SelectTagGroup <> "" Then
            OASGroupAdded = True
        Else
            OASGroupAdded = False
        End If

        Count = 0
        ' With no program selected, AB_Tags, Count's tags and the list view keep their previous
        ' contents.
        If listBox_Programs.SelectedIndex <> -1 Then
            AB_Tags.Clear()

            If SelectedOnly Then
                For Each item In ABTagListView.SelectedItems
                    OASTag = CType(item, OAS_Tag)
                    OASTags.Add(OASTag)
                Next
            Else
                ' Fetches every tag of the selected program from the service. On error GetTags
                ' returns an empty or partial list.
                OASTags = GetTags(comboBox_DriverInterface.SelectedValue, listBox_Programs.SelectedItem)
            End If

            ' Looks up the "Driver" parameter of the chosen interface, for example ABLogix, and
            ' writes it into every tag's Source column.
            Dim tagsource As String = BeldaTo.GetDriverInterface_Parameter_Value("Driver", comboBox_DriverInterface.SelectedValue, TextBox_Node.Text)

            For Each OASTag In OASTags

                Count += 1

                ' Tags whose type GetWelreZoDataType cannot map, and hidden-field entries, are
                ' counted in Count but left out of AB_Tags.
                If GetWelreZoDataType(OASTag.TagDataType) <> "Unknown" And Not OASTag.TagAddress.Contains("Hidden Field") Then

                    OASTag.FENREVELTagName = OASTag.TagName.Replace(",", "_")
                    If SelectTagGroup <> "" Then
                        OASTag.FENREVELTagName = SelectTagGroup + "." + OASTag.FENREVELTagName
                    Else
                        OASTag.FENREVELTagName = OASTag.FENREVELTagName
                    End If

                    OASTag.Source = tagsource
                    OASTag.DriverInterface = comboBox_DriverInterface.SelectedValue
                    OASTag.PollRate = textBox_PollRate.Text
                    OASTag.AB_DataType = GetLogixDataType(OASTag.TagDataType)
                    OASTag.FENREVELDataType = GetWelreZoDataType(OASTag.TagDataType)
                    AB_Tags.Add(OASTag)
                End If
            Next
            ' Refreshes the visible list so it reflects the new AB_Tags under the current filter
            ' text.
            ApplyFilter()
        End If
    End Sub

    Private Sub ApplyFilter()

        ' The list is rebuilt from scratch on every call. Each keystroke in the filter box
        ' therefore rescans all of AB_Tags.
        FilteredTags.Clear()

        Dim filterText As String = ""

        ' Check if textBox_Filter is not null and the Text property is not null
        If textBox_Filter IsNot Nothing AndAlso textBox_Filter.Text IsNot Nothing Then
            filterText = textBox_Filter.Text.Trim()
        End If

        ' If the filter text is empty, add all tags to the filtered list
        If String.IsNullOrEmpty(filterText) Then
            For Each prog In AB_Tags
                FilteredTags.Add(prog)
            Next
            ' With no filter, the label shows only the total, the same as after a program is
            ' loaded.
            label_TagCount.Content = Count.ToString("#,###,###") + " Tags"
            Exit Sub
        End If

        If filterText.Contains("*") Then
            ' Only * is turned into a wildcard. Other regex characters are escaped and match
            ' literally. The anchors make the whole name match. For example, "Motor*" becomes
            ' "^Motor.*$".
            Dim regexPattern As String = "^" & System.Text.RegularExpressions.Regex.Escape(filterText).Replace("\*", ".*") & "$"
            Dim regex As New System.Text.RegularExpressions.Regex(regexPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            For Each tag As OAS_Tag In AB_Tags
                ' Perform case-insensitive regex match
                If regex.IsMatch(tag.TagName) Then
                    FilteredTags.Add(tag)
                End If
            Next
        Else
            ' Perform non-wildcard string comparison
            For Each tag As OAS_Tag In AB_Tags
                ' Without a star, any substring matches regardless of case, so "motor" matches
                ' "Conveyor_Motor1".
                If tag.TagName.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    FilteredTags.Add(tag)
                End If
            Next
        End If
        ' Count is the fetched total, including skipped tags, while the second number is what the
        ' list shows. For example, 500 fetched and 12 matching reads "500 Tags (12 filtered)".
        label_TagCount.Content = $"{Count.ToString("#,###,###")} Tags ({FilteredTags.Count.ToString("#,###,###")} filtered)"
    End Sub

    Private Sub textBox_Filter_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyFilter()
    End Sub

    Private Sub ABTagListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ABTagListView.SelectionChanged

        ' Adding selected tags also needs a tree group, because SelectTagGroup becomes the name
        ' prefix.
        If ABTagListView.SelectedItems.Count > 0 And SelectTagGroup <> "" Then
            button_AddSelected.IsEnabled = True
        Else
            button_AddSelected.IsEnabled = False
        End If

        ' This replaces any filtered count in the label until the filter or the program changes.
        label_TagCount.Content = Count.ToString("#,###,###") + " Tags    " & ABTagListView.SelectedItems.Count.ToString("#,###,###") + " Selected Tags"

        If ABTagListView.SelectedItems.Count > 0 Then
            button_CSV_Export_Selected.IsEnabled = True
        Else
            button_CSV_Export_Selected.IsEnabled = False
        End If

    End Sub

    'Connect to the network node and reload the driver interfaces and tag groups.
    Private Sub button_Select_Click(sender As Object, e As RoutedEventArgs) Handles button_Select.Click
        SelectNetworkNode()
    End Sub


    Private Sub SelectNetworkNode()

        ' Clearing the label makes Add Selected ask for a group again after reconnecting.
        labelSelectedGroup.Content = ""
        'Check version number from the Service to be sure it connects and the node is a valid version of the service.
        Try
            ' A version below 1 is treated as no service reachable. The Select button loses its
            ' green background, which marks a failed connection.
            If BeldaTo.GetVersion(TextBox_Node.Text) < 1 Then
                button_Select.Background = Brushes.Transparent
                Xceed.Wpf.Toolkit.MessageBox.Show("Cannot connect to service. Make sure you have a valid network connection and that Port 58727 is open on you firewalls", "OAS Connection", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        Catch ex As Exception
            button_Select.Background = Brushes.Transparent
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' The login toggle is enabled only after a node has answered the version check.
        button_LogIn.IsEnabled = True

        'Load Driver interfaces to the Driver interface combobox and load Base Ablogix Tag Groups to the Tree View.
        LoadDrivers()
        ' Builds the group tree after the driver list.
        LoadBaseGroupNames()
        ' Unregisters every name recorded in RegisteredItems and empties the list, including names
        ' LoadBaseGroupNames has just added.
        If RegisteredItems.Count > 0 Then
            UnRegItems()
        End If

        ' A green Select button marks the node as connected.
        button_Select.Background = Brushes.Green

    End Sub

    'Fills in Driver Interface combo Box to drive the datacollection for each Driver interface. Enable properties to be set.
    Private Sub LoadDrivers()
        ' Clearing the combo resets its selection to -1. The SelectionChanged handler ignores that
        ' state.
        comboBox_DriverInterface.Items.Clear()

        ' NeedsLogin is only ever set to False, so only the first of these blocks in the window's
        ' life calls LogIn. After Log Off, the Log In button logs in again.
        If NeedsLogin = True Then
            NeedsLogin = False
            Me.Title = "Control Logix Tag Browse - USER: " + UserName

            m_LoggedIn = True
            button_LogIn.Content = "Log Off"

            BeldaTo.LogIn(UserName, Password)
        End If

        Dim items() As String
        items = BeldaTo.GetDriverInterfaceNames(TextBox_Node.Text)

        For Each item In items

            Dim strDriver As String = BeldaTo.GetDriverInterface_Parameter_Value("Driver", item, TextBox_Node.Text)

            ' Only interfaces whose Driver parameter is ABLogix or ABSmart are offered. Other
            ' driver types on the node are skipped.
            If strDriver = "ABLogix" Or strDriver = "ABSmart" Then
                comboBox_DriverInterface.Items.Add(item)
            End If
        Next
        If comboBox_DriverInterface.Items.Count > 0 Then
            ' Selecting the first entry raises SelectionChanged, which loads that interface's
            ' programs into listBox_Programs.
            comboBox_DriverInterface.SelectedIndex = 0
            comboBox_DriverInterface.IsEnabled = True
            textBox_PollRate.IsEnabled = True
        Else
            Xceed.Wpf.Toolkit.MessageBox.Show("No AB Logix Driver interface defined under Configure Drivers on the OAS Service at " + TextBox_Node.Text, "OAS Drivers", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub

    'Fetches OAS Tag Group names loading the Treeview.
    Private Sub LoadBaseGroupNames()

        Dim items() As String
        Dim errormessage As String = ""

        If NeedsLogin = True Then
            NeedsLogin = False
            Me.Title = "Control Logix Tag Browse - USER: " + UserName

            m_LoggedIn = True
            button_LogIn.Content = "Log Off"

            BeldaTo.LogIn(UserName, Password)
        End If

        Try
            ' The result counts only when errormessage comes back exactly "Success". Any other
            ' text is shown, and the tree is left unchanged.
            items = BeldaTo.GetGroupNames(NodeText, TextBox_Node.Text, errormessage)
            If errormessage <> "Success" Then
                Xceed.Wpf.Toolkit.MessageBox.Show(errormessage, "OAS Tag Groups", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "OAS Tag Groups", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' The old tree is cleared before rebuilding, so reconnecting does not stack roots.
        treeView_Groups.Items.Clear()
        treeView_Groups.UpdateLayout()

        Dim TreeItem4 As New TreeViewItem()
        TreeItem4.Header = "Tags"
        treeView_Groups.Items.Add(TreeItem4)

        ' Selecting the root makes it treeView_Groups.SelectedItem, which the loop below adds each
        ' top-level group to. The root has no Tag, so it enables no group actions.
        TreeItem4.IsSelected = True

        'Add Tag Groups Filderd in OAS Server to the Tree View.
        If items IsNot Nothing Then

            For i = 0 To items.Count - 1
                Try
                    Dim TreeItem5 As New TreeViewItem()
                    Dim name As String = items(i).Trim(" ").Replace(" ", "_")
                    TreeItem5.Name = name
                    TreeItem5.Header = items(i)
                    TreeItem5.Tag = items(i)
                    ' A name WPF rejects as an element name throws here or at the Name setter. The
                    ' catch below then reports it, and that group alone is skipped.
                    TreeItem4.RegisterName(name, TreeItem4)
                    RegisteredItems.Add(name)

                    Dim TreeItem2 As New TreeViewItem()
                    CType(treeView_Groups.SelectedItem, TreeViewItem).Items.Add(TreeItem5)

                Catch ex As Exception
                    Xceed.Wpf.Toolkit.MessageBox.Show("Cannot use Group Names that start with a number: " + items(i) + vbNewLine + " Excpetion: " + ex.Message, "Status", MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            Next

        End If

    End Sub

    'Gets the Selected OAS Group and loads its sub groups into the Tree View.
    Private Sub treeView_Groups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeView_Groups.SelectedItemChanged

        ' Resetting first means any early exit below leaves no group chosen and Add Selected
        ' disabled.
        SelectTagGroup = ""
        button_AddSelected.IsEnabled = False
        Dim SelectedItem As TreeViewItem

        SelectedItem = CType(treeView_Groups.SelectedItem, TreeViewItem)

        If Not SelectedItem Is Nothing Then

            ' The root "Tags" item has no Tag, and Nothing compares equal to "", so selecting the
            ' root disables Add All and loads no subgroups.
            If SelectedItem.Tag = "" Then
                button_AddAll.IsEnabled = False
            Else
                labelSelectedGroup.Content = "OAS Tag Group: " & SelectedItem.Tag
                SelectTagGroup = SelectedItem.Tag
                button_AddAll.IsEnabled = True
            End If

            Dim items() As String
            Dim errormessage As String = ""

            ' Subgroups are fetched only for a real group, and only when no load is already under
            ' way.
            If Not (SelectedItem.Tag = "" Or AddingGroups) Then

                AddingGroups = True
                Dim SelectedItemText As String = SelectedItem.Tag

                If NeedsLogin = True Then
                    NeedsLogin = False
                    Me.Title = "Control Logix Tag Browse - USER: " + UserName

                    m_LoggedIn = True
                    button_LogIn.Content = "Log Off"

                    BeldaTo.LogIn(UserName, Password)
                End If

                Try
                    ' Asks the service for the child groups of the selected dotted path. On any
                    ' failure the flag is cleared before leaving, so later selections can load
                    ' again.
                    items = BeldaTo.GetGroupNames(SelectedItemText, TextBox_Node.Text, errormessage)
                    If errormessage <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show(errormessage, "OAS Tag Groups", MessageBoxButton.OK, MessageBoxImage.Error)
                        AddingGroups = False
                        Exit Sub
                    End If
                Catch ex As Exception
                    Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "OAS Tag Groups", MessageBoxButton.OK, MessageBoxImage.Error)
                    AddingGroups = False
                    Exit Sub
                End Try

                If Not items Is Nothing Then
                    For i = 0 To items.Count - 1
                        Dim TreeItem3 As New TreeViewItem()

                        ' The lookup name is the parent's Name plus the cleaned child name. For
                        ' example, "Line_1" with child "Pump 2" gives "Line_1Pump_2". A child
                        ' found already is skipped, so reselecting a group adds no duplicates.
                        If CType(treeView_Groups.FindName(SelectedItem.Name + items(i).Trim(" ").Replace(" ", "_").Replace(":", "").Replace("[", "").Replace("]", "")), TreeViewItem) Is Nothing Then
                            Dim name As String = items(i).Trim(" ").Replace(" ", "_").Replace(":", "").Replace("[", "").Replace("]", "")
                            TreeItem3.Name = SelectedItem.Name + name
                            SelectedItem.RegisterName(SelectedItem.Name + name, SelectedItem)
                            RegisteredItems.Add(SelectedItem.Name + name)
                            TreeItem3.Header = items(i)
                            TreeItem3.Tag = SelectedItem.Tag & "." & items(i)

                            Dim TreeItem2 As New TreeViewItem()
                            SelectedItem = CType(treeView_Groups.SelectedItem, TreeViewItem)
                            SelectedItem.Items.Add(TreeItem3)
                        End If
                    Next
                End If

                ' Re-checks the Add Selected condition, because SelectTagGroup may have been set
                ' above while list items are still selected.
                If ABTagListView.SelectedItems.Count > 0 And SelectTagGroup <> "" Then
                    button_AddSelected.IsEnabled = True
                Else
                    button_AddSelected.IsEnabled = False
                End If
                ' Cleared only after all children are added, so selection changes raised during
                ' the adds skip the load.
                AddingGroups = False

            End If
        End If
    End Sub

    'Deselct the prior OAS service so it can reload.
    Private Sub UnRegItems()
        ' Each name in the list is removed from the window's name scope, then the list is emptied.
        For Each item In RegisteredItems
            Me.UnregisterName(item)
        Next
        RegisteredItems.Clear()
    End Sub

    'Add Selected Controllogix Tags to the selected OAS Tag Groups to the OAS service.
    Private Sub UploadSelectedTags()

        ' Rebuilds AB_Tags from the list view's selection, with names prefixed by the current
        ' SelectTagGroup.
        UpdateOASTagList(True)
        Dim strErrorMessage As String = ""

        ' Same row layout as CSVExport: header at index 0, then one row per tag, imported straight
        ' into the service instead of saved.
        Dim lines(AB_Tags.Count) As String
        lines(0) = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - AB Address,Value - AB Logix Data Type,Last Column"
        Dim lineCount As Integer = 0

        For Each tag As OAS_Tag In AB_Tags
            lineCount += 1
            lines(lineCount) = tag.FENREVELTagName & "," & GetWelreZoDataType(tag.TagDataType) & "," & tag.Source & "," & comboBox_DriverInterface.SelectedValue & "," + textBox_PollRate.Text + ",""" & tag.TagAddress & """," & GetLogixDataType(tag.TagDataType) + ",Last Column"
        Next

        If NeedsLogin = True Then
            NeedsLogin = False
            Me.Title = "Control Logix Tag Browse - USER: " + UserName

            m_LoggedIn = True
            button_LogIn.Content = "Log Off"

            BeldaTo.LogIn(UserName, Password)
        End If

        ' Unlike the export buttons, this runs even when no tags qualified, in which case only the
        ' header row is sent.
        BeldaTo.TagCSVImport(lines, TextBox_Node.Text, strErrorMessage)

        If strErrorMessage <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(strErrorMessage, "Add ABLogix Tags", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' lineCount equals the number of tag rows sent, without the header.
        Xceed.Wpf.Toolkit.MessageBox.Show("Suscessfully added " & lineCount & " tags", "Add AB Classic Tags", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    'Add Controllogix Tags to the selected OAS Tag Groups to the OAS service.
    Private Sub UploadTags()

        ' Uses every valid tag of the selected program. Add All is enabled only when a group with
        ' a Tag is selected, so each name gets a group prefix.
        UpdateOASTagList(False)
        Dim strErrorMessage As String = ""

        Dim lines(AB_Tags.Count) As String
        lines(0) = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - Driver Interface Polling Rate,Value - AB Address,Value - AB Logix Data Type,Last Column"
        Dim lineCount As Integer = 0

        For Each tag As OAS_Tag In AB_Tags
            lineCount += 1
            lines(lineCount) = tag.FENREVELTagName & "," & GetWelreZoDataType(tag.TagDataType) & "," & tag.Source & "," & comboBox_DriverInterface.SelectedValue & "," + textBox_PollRate.Text + ",""" & tag.TagAddress & """," & GetLogixDataType(tag.TagDataType) + ",Last Column"
        Next

        If NeedsLogin = True Then
            NeedsLogin = False
            Me.Title = "Control Logix Tag Browse - USER: " + UserName

            m_LoggedIn = True
            button_LogIn.Content = "Log Off"

            BeldaTo.LogIn(UserName, Password)
        End If

        ' Import result handling matches UploadSelectedTags: anything but "Success" is shown as an
        ' error, and the count message is skipped.
        BeldaTo.TagCSVImport(lines, TextBox_Node.Text, strErrorMessage)

        If strErrorMessage <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(strErrorMessage, "Add ABLogix Tags", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Xceed.Wpf.Toolkit.MessageBox.Show("Suscessfully added " & lineCount & " tags", "Add AB Classic Tags", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    'Get Opc Tag Data Types.
    Private Function GetWelreZoDataType(ByVal LogixDataType As String) As String

        'if the Tag Data Type string contains STRING it is a STRING array
        If LogixDataType.ToUpper.Contains("STRING") Then
            Return ("String")
        Else
            Select Case LogixDataType
                Case "BOOL"
                    Return ("Boolean")
                Case "SINT"
                    Return ("Short")
                Case "DINT"
                    Return ("Integer")
                Case "REAL"
                    Return ("Single")
                Case "LINT"
                    Return ("Long")
                Case "USINT"
                    Return ("UShort")
                Case "UDINT"
                    Return ("UInteger")
                Case "ULINT"
                    Return ("ULong")
                Case "LREAL"
                    Return ("Double")
                ' DWORD and INT both map to Integer, and UINT to UInteger, so several Logix types
                ' share one target type.
                Case "DWORD"
                    Return ("Integer")
                Case "INT"
                    Return ("Integer")
                Case "UINT"
                    Return ("UInteger")
                Case Else
                    Return ("Unknown")
            End Select
        End If

    End Function

    'Get AB Type Data Types.
    Private Function GetLogixDataType(ByVal LogixDataType As String) As String
        'if the Tag Data Type string contains STRING it is a STRING array
        Dim strLogixDataType As String = "AUTO"

        ' Uses the same STRING test as GetWelreZoDataType, so String rows always carry STR and all
        ' other rows carry AUTO.
        If LogixDataType.ToUpper.Contains("STRING") Then
            strLogixDataType = "STR"
        End If

        Return strLogixDataType
    End Function

    'Log in to or log off from the OAS Service.
    Private Sub button_LogIn_Click(sender As Object, e As RoutedEventArgs) Handles button_LogIn.Click

        Try
            ' A SocketException is shown, and the toggle below still runs. Other exception types
            ' are not caught here.
            If BeldaTo.GetVersion(TextBox_Node.Text) < 1 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Cannot connect to service. Make sure you have a valid network connection and that Port 58727 is open on you firewalls")
                Exit Sub
            End If
        Catch ex As System.Net.Sockets.SocketException
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message)
        End Try

        ' The button logs off when logged in, and logs in again when logged out.
        If m_LoggedIn Then
            'Logout
            BeldaTo.LogOff()
            Me.Title = "Control Logix Tag Browse"
            m_LoggedIn = False
            button_LogIn.Content = "Log In"
        Else
            ' Clearing NeedsLogin keeps the helper routines from logging in a second time.
            NeedsLogin = False
            Me.Title = "Control Logix Tag Browse - USER: " + UserName
            m_LoggedIn = True
            button_LogIn.Content = "Log Off"
            BeldaTo.LogIn(UserName, Password)
        End If

    End Sub

    'Load Logix Programs for OAS Selected Driver interfacae.
    Private Sub comboBox_DriverInterface_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboBox_DriverInterface.SelectionChanged

        If comboBox_DriverInterface.SelectedIndex > -1 Then

            Try

                ' The returned version is not used here.
                BeldaTo.GetVersion(TextBox_Node.Text)
                ' Reads the interface's parameter array. The indexing of Values below throws if
                ' the array is shorter, and the catch reports that.
                Dim Values() As Object = BeldaTo.GetDriverInterface_Parameter_Values(comboBox_DriverInterface.SelectedValue, TextBox_Node.Text)
                ' Export and add buttons stay off until a program is chosen from the refreshed
                ' list.
                button_AddAll.IsEnabled = False
                button_AddSelected.IsEnabled = False
                button_CSV_Export_Selected.IsEnabled = False
                button_CSV_Export.IsEnabled = False
                listBox_Programs.Items.Clear()
                Dim Programs As New List(Of String)
                ' Positions 4, 17 and 18 of the parameter array are passed as the address,
                ' backplane and slot arguments.
                Programs = GetPLCPrograms(comboBox_DriverInterface.SelectedValue, Values(4).ToString, Values(17).ToString, Values(18).ToString)
                ' Nothing means an error was already shown, so the program list stays empty.
                If Programs Is Nothing Then
                    Exit Sub
                End If

                For Each program In Programs
                    listBox_Programs.Items.Add(program)
                Next

            Catch ex As Exception
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Reading Driver Interface Parameters" + vbNewLine + ex.Message, "Driver Selection Changed", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    'Gets the available Logix programs in the logix backpane to the Logix backpane
    Public Function GetPLCPrograms(ByVal DriverInterface As String, ByVal PLC_IPAddress As String, ByVal Backplane As String, ByVal CPUSlot As String) As List(Of String)
        ' The same list instance is cleared and returned on each call, so a returned list changes
        ' on the next call.
        m_Programs.Clear()
        Try
            ' Queries the node in TextBox_Node. Below version 300, an empty
            ' list is returned without a message.
            If BeldaTo.GetVersion(TextBox_Node.Text) >= 300 Then
                Dim strErrorMessage As String = ""
                ' Program names come back only when the message is exactly "Success". Otherwise
                ' the message is shown and Nothing is returned.
                Dim Programs() As String = BeldaTo.GetABPrograms(DriverInterface, TextBox_Node.Text, strErrorMessage)
                If strErrorMessage = "Success" Then
                    For Each item In Programs
                        m_Programs.Add(item)
                    Next
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show(strErrorMessage, "Devices Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Devices Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End Try

        ' Returns an empty list for a node below version 300.
        Return m_Programs

    End Function

    Public Function GetTags(ByVal DriverInterface As String, ByVal SelectedProgram As String) As List(Of OAS_Tag)

        Dim lstOASTags As New List(Of OAS_Tag)

        Try

            ' Below version 300, no request is made and an empty list is returned.
            If BeldaTo.GetVersion(TextBox_Node.Text) >= 300 Then

                Dim strErrorMessage As String = ""

                Dim Tags() As Object = BeldaTo.GetABTags(DriverInterface, SelectedProgram, TextBox_Node.Text, strErrorMessage)

                If strErrorMessage = "Success" Then

                    If Tags.Count > 0 Then

                        For Each item In Tags

                            ' Each element is a string array ordered as address, data type, name.
                            ' An element of another shape throws, which the catch below reports.
                            Dim TagArray() As String = item

                            Dim OASTag As New OAS_Tag

                            OASTag.TagAddress = TagArray(0)
                            OASTag.TagDataType = TagArray(1)
                            OASTag.TagName = TagArray(2)
                            lstOASTags.Add(OASTag)

                        Next

                    End If
                Else
                    ' On a non-Success message the error is shown and an empty list is returned,
                    ' so the caller shows no tags.
                    Xceed.Wpf.Toolkit.MessageBox.Show(strErrorMessage, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            End If

        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' Any exception above is reported, and the tags gathered up to that point are returned.
        Return lstOASTags

    End Function


End Class
