' Backs the list editors and simple inputs of a property editor control: database logging fields
' and tags, security tag or alarm group name lists, classic OPC server primary and backup pairs,
' and date, time and password values. Each edit changes the on-screen list first and then rebuilds
' Prop.PropValue from the whole list, in the array shape the property's input type calls for. It
' then raises PropValueChanged and sets HasChanged. Browse dialogs are cached per network node and
' remote host key, so a browser keeps its state between clicks. AddDBLoggingTags and AddSecTags
' merge whole arrays of entries and end with the same rebuild.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls

Imports Xceed.Wpf.Toolkit
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Text.RegularExpressions
Imports System.Threading
Imports FENREVEL_DriverLibrary

Partial Public Class FENREVELProp
    Inherits Control

    ''' <summary>
    ''' Asks for confirmation, with the wording chosen by input type, then empties the list and
    ''' writes an empty value in the matching array shape. Declining the prompt leaves the list and
    ''' Prop untouched.
    ''' </summary>
    Private Sub btnDeleteAllDBTag_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteAllDBTag.Click
        Dim answer As MessageBoxResult
        If m_Prop.PropInputType = ClassProperty.ePropInputType.dbTagField Or m_Prop.PropInputType = ClassProperty.ePropInputType.dbFieldWithCustomField Then
            answer = Xceed.Wpf.Toolkit.MessageBox.Show("Delete All Tags?", "", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Not answer.Equals(MessageBoxResult.Yes) Then Return
        Else
            answer = Xceed.Wpf.Toolkit.MessageBox.Show("Delete All Fields?", "", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Not answer.Equals(MessageBoxResult.Yes) Then Return
        End If
        ' The three buttons are disabled because nothing is left to select;
        ' PropListView_SelectionChanged turns them back on.
        PropListView.Items.Clear()
        btnDeleteDBTag.IsEnabled = False
        btnDeleteAllDBTag.IsEnabled = False
        btnEditDBField.IsEnabled = False

        ' The list was just cleared, so iLen is 0 here and every branch below builds the empty
        ' form of its layout.
        Dim iLen As Integer = PropListView.Items.Count
        If m_Prop.PropInputType = ClassProperty.ePropInputType.dbFieldWithCustomField Then
            ' With iLen = 0 this declares sValue(-1), a zero-length String array rather than
            ' Nothing.
            Dim sValue(iLen * 2 - 1) As String
            Prop.PropValue = sValue
        ElseIf m_Prop.PropInputType = ClassProperty.ePropInputType.dbTagField Then
            ' dbTagField reserves six slots per item after the two header slots; with iLen = 0 the
            ' array is just the header {3, 0}.
            Dim sValue(iLen * 6 + 1) As Object
            sValue(0) = 3  'Array Dimension
            sValue(1) = iLen  'Array lower bound
            Prop.PropValue = sValue
        Else
            ' Same two-slot header as below in AddDBLoggingTags, with five slots per item; with
            ' iLen = 0 it is {3, 0}.
            Dim sValue(iLen * 5 + 1) As Object
            sValue(0) = 3  'Array Dimension
            sValue(1) = iLen  'Array lower bound
            Prop.PropValue = sValue
        End If


        RaiseEvent PropValueChanged(Me, e)
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Forwards the text change as PropValueChanged without writing Prop or setting HasChanged.
    ''' </summary>
    Private Sub AlarmGroupTextChanged(sender As Object, e As RoutedEventArgs)
        RaiseEvent PropValueChanged(Me, e)
    End Sub


    Private Sub btnCSVExportDBTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVExportDBTag.Click
        RaiseEvent CSVExportDBTags(Me, e)
    End Sub

    Private Sub btnCSVImportDBTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVImportDBTag.Click
        RaiseEvent CSVImportDBTags(Me, e)
    End Sub

    ''' <summary>
    ''' Merges incoming entries by FieldName: an entry whose name already appears in the list
    ''' replaces that row in place, and any other entry is appended. After any change, the full list
    ''' is reserialized into Prop.PropValue.
    ''' </summary>
    Public Sub AddDBLoggingTags(ByVal TagParameters() As TagLoggingParameter)
        Dim ValueChange As Boolean = False
        Dim LogTagParameter As TagLoggingParameter

        ' Maps FieldName to the first row index holding it; later rows with the same name are not
        ' indexed, so only the first is ever replaced.
        Dim lvTagList As New Hashtable
        Dim lvNewTag As New ArrayList
        Dim ResizeColumnWidth As Boolean = False
        Dim OrgFieldNameLen As String = ""
        Dim OrgTagParameterLen As String = ""

        ' Loop through PropListView and create a faster access hashtable
        For iIndex As Integer = 0 To PropListView.Items.Count - 1
            If Not lvTagList.Contains(PropListView.Items(iIndex).FieldName) Then lvTagList.Add(PropListView.Items(iIndex).FieldName, iIndex)
        Next
        ' Loop through new tags, update PropListView (Subtitution ) and create new tag array (New)
        For Each LogTagParameter In TagParameters
            ' Only existing rows are looked up; new entries are not added to the map, so two new
            ' entries with the same FieldName are both appended.
            If lvTagList.Contains(LogTagParameter.FieldName) Then ' TagName exist Update 
                Dim iItem As Integer = lvTagList(LogTagParameter.FieldName)
                PropListView.Items(iItem) = LogTagParameter
                ValueChange = True
            Else
                lvNewTag.Add(LogTagParameter) ' Tag Does not exist add
            End If
        Next
        ' Add new tags to PropListView
        For Each LogTagParameter In lvNewTag
            PropListView.Items.Add(LogTagParameter)
            ValueChange = True
            ' Picks the longest new strings by character count, not pixel width, as candidates for
            ' resizing the columns; replaced rows are not considered.
            If OrgFieldNameLen.Length < LogTagParameter.FieldName.Length Then OrgFieldNameLen = LogTagParameter.FieldName
            If OrgTagParameterLen.Length < LogTagParameter.TagParameterName.Length Then OrgTagParameterLen = LogTagParameter.TagParameterName
        Next

        ' Columns only grow, to the measured width plus 40 padding. With no new entries the
        ' strings stay "", so the test compares about 40 to the current width.
        If MeasureString(OrgFieldNameLen).Width + 40 > LvDBColFieldName.Width Then
            LvDBColFieldName.Width = MeasureString(OrgFieldNameLen).Width + 40
            ResizeColumnWidth = True
        End If
        If MeasureString(OrgTagParameterLen).Width + 40 > LvDBColTagParmater.Width Then
            LvDBColTagParmater.Width = MeasureString(OrgTagParameterLen).Width + 40
            ResizeColumnWidth = True
        End If

        If ResizeColumnWidth Then PropListView.UpdateLayout()

        ' An empty TagParameters array leaves ValueChange False, so Prop and HasChanged are
        ' untouched and no event is raised.
        If ValueChange Then
            If m_Prop.PropInputType = ClassProperty.ePropInputType.dbFieldWithCustomField Then
                Dim DBFieldNameTagParameterName As Boolean = False
                'Check if we are in the Drivers tab or the Driver Tags tab
                Dim PropForm As PropertyForm = FindParent(Of PropertyForm)(Me)
                If Not PropForm Is Nothing Then
                    If PropForm.ConfigurationType = PropertyForm.ConfigType.Tags Then
                        DBFieldNameTagParameterName = True
                    End If
                End If
                Dim iListViewCount As Integer = PropListView.Items.Count
                If DBFieldNameTagParameterName Then
                    Dim sValue(iListViewCount - 1) As String
                    For i = 0 To iListViewCount - 1
                        ' For example, FieldName "F1" with TagParameterName "P1" gives "F1 _:_
                        ' P1".
                        Dim sPropValue As String = (PropListView.Items(i).FieldName + " _:_ " + PropListView.Items(i).TagParameterName)
                        sValue(i) = sPropValue
                    Next
                    Prop.PropValue = sValue
                Else
                    ' Pairs are interleaved: two rows give {F0, P0, F1, P1}, with ipos stepping
                    ' one row for every two array slots.
                    Dim sValue(iListViewCount * 2 - 1) As String
                    Dim ipos As Integer = 0
                    For i = 0 To iListViewCount * 2 - 1 Step 2
                        sValue(i) = PropListView.Items(ipos).FieldName
                        sValue(i + 1) = PropListView.Items(ipos).TagParameterName
                        ipos = ipos + 1
                    Next
                    Prop.PropValue = sValue
                End If

            Else
                'Add new DB field headers
                Dim iListViewCount As Integer = PropListView.Items.Count
                ' The layout is a two-slot header followed by five column blocks of n entries
                ' each. For n = 2 the array has 12 slots: names at 2–3, tag parameters at 4–5,
                ' data types at 6–7, string lengths at 8–9, insert-only flags at 10–11.
                Dim sValue(iListViewCount * 5 + 1) As Object
                Dim iCurrentValue As Integer = 2
                sValue(0) = 3  'Array Dimension
                sValue(1) = iListViewCount  'Array lower bound
                For i = 0 To iListViewCount - 1
                    sValue(iCurrentValue) = PropListView.Items(i).FieldName
                    ' This layout stores TagParameter, while the custom-field branches above store
                    ' TagParameterName.
                    sValue(iCurrentValue + iListViewCount) = PropListView.Items(i).TagParameter
                    sValue(iCurrentValue + iListViewCount * 2) = PropListView.Items(i).DataTypeString
                    sValue(iCurrentValue + iListViewCount * 3) = PropListView.Items(i).StringLen
                    sValue(iCurrentValue + iListViewCount * 4) = PropListView.Items(i).InsertOnly
                    iCurrentValue = iCurrentValue + 1
                Next
                Prop.PropValue = sValue

            End If
            ' Raised with Nothing as the event args, since no routed event caused this change.
            RaiseEvent PropValueChanged(Me, Nothing)
            HasChanged = True
        End If

    End Sub


    ''' <summary>
    ''' Enables the buttons on any selection change, including one that leaves nothing selected;
    ''' LostFocus disables them again when no item is selected.
    ''' </summary>
    Private Sub PropListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PropListView.SelectionChanged
        btnDeleteDBTag.IsEnabled = True
        btnDeleteAllDBTag.IsEnabled = True
        btnEditDBField.IsEnabled = True

    End Sub


    Private Sub PropListView_LostFocus(sender As Object, e As RoutedEventArgs) Handles PropListView.LostFocus
        If PropListView.SelectedItem Is Nothing Then
            btnDeleteDBTag.IsEnabled = False
            btnDeleteAllDBTag.IsEnabled = False
            btnEditDBField.IsEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' The date, time and password handlers copy the control value into Prop only while
    ''' m_EnableChangedEvent is True; otherwise the control changes but Prop and HasChanged do not.
    ''' </summary>
    Private Sub dtPropValue_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles dtPropValue.ValueChanged
        If m_EnableChangedEvent = True Then
            Prop.PropValue = dtPropValue.Value
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub

    Private Sub timePropValue_Changed(sender As Object, e As RoutedEventArgs) Handles timePropValue.ValueChanged
        If m_EnableChangedEvent = True Then
            Prop.PropValue = timePropValue.Value
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub


    Private Sub tbPassword_Changed(sender As Object, e As RoutedEventArgs) Handles tbPassword.PasswordChanged
        If m_EnableChangedEvent = True Then
            Prop.PropValue = tbPassword.Password
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub


    ''' <summary>
    ''' Gets one name, from a browser or a free-text dialog depending on the input type, and appends
    ''' it to the security tag list if it is not already there.
    ''' </summary>
    Private Sub btnAddSecTag_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSecTag.Click
        Dim TagName As String
        Dim MadeSelection As Boolean = False
        Select Case Prop.PropInputType
            Case ClassProperty.ePropInputType.dbField
                Dim PropForm As PropertyForm
                PropForm = FindParent(Of PropertyForm)(Me)
                Dim BrowserKey As String
                ' Without a PropertyForm ancestor, no dialog opens and MadeSelection stays False.
                If Not PropForm Is Nothing Then
                    ' Browsers are cached per node and remote host pair, so reopening for the same
                    ' pair reuses the earlier instance and its state.
                    BrowserKey = PropForm.m_SelectedNetworkNode & "_+_" & PropForm.m_RemoteSCADAHostNameSelected
                    Dim tagBrowse As DBFieldBrowser
                    If ColDBFieldBrowseProp.Contains(BrowserKey) Then
                        tagBrowse = ColDBFieldBrowseProp.Item(BrowserKey)
                    Else
                        tagBrowse = New DBFieldBrowser
                        tagBrowse.Init()
                        tagBrowse.parentMainWindow = PropForm.parentMainWindow
                        ' A new browser is pointed at the form's node, and at the remote SCADA
                        ' host when one is set, only if its node box is still empty.
                        If tagBrowse.ComboBoxNetworkNodes.Text = "" Then
                            tagBrowse.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                            tagBrowse.SelectNetworkNode()
                            If (PropForm.m_RemoteSCADAHostNameSelected <> "") Then
                                tagBrowse.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                tagBrowse.SelectRemoteSCADANode()
                            End If
                        End If
                        ColDBFieldBrowseProp.Add(BrowserKey, tagBrowse)
                    End If
                    ' Both flags are reset before showing the dialog, so values left from a
                    ' previous use of a cached browser cannot be read as this selection.
                    tagBrowse.Done = False
                    tagBrowse.OKSelected = False
                    tagBrowse.ShowDialog()
                    ' After ShowDialog returns, this waits in 100 ms steps until the browser sets
                    ' Done, and only then reads OKSelected.
                    While tagBrowse.Done = False
                        Thread.Sleep(100)
                    End While

                    If tagBrowse.OKSelected = True Then
                        ' The field text is taken as is; an empty result is filtered out at the
                        ' add step below.
                        TagName = tagBrowse.TextBoxField.Text
                        MadeSelection = True

                    End If
                End If
            Case ClassProperty.ePropInputType.GroupEagleTagList, ClassProperty.ePropInputType.GroupEagleTagList_Alarms, ClassProperty.ePropInputType.SparkPlugDeviceList, ClassProperty.ePropInputType.SparkPlugNodeList
                ' SparkPlug list types and these named properties take free text rather than
                ' browsing; any other property in this case uses the cached TagBrowser.
                If (Prop.PropInputType = ClassProperty.ePropInputType.SparkPlugDeviceList) Or
                   (Prop.PropInputType = ClassProperty.ePropInputType.SparkPlugNodeList) Or
                      (m_Prop.PropName = "DriversThatStartWithIncludeList") Or
                      (m_Prop.PropName = "DriversThatStartWithDisableList") Or
                      (m_Prop.PropName = "SpBFilterGroups") Or
                      (m_Prop.PropName = "SpBFilterEdgeNodes") Or
                      (m_Prop.PropName = "SpBFilterDevices") Then
                    Dim browser As New dlgAddTag
                    ' The dialog's title and label are set to match what the name identifies:
                    ' group, edge node, device, or otherwise a driver name.
                    If m_Prop.PropName = "SpBFilterGroups" Or
                       m_Prop.PropName = "SpBFilterEdgeNodes" Or
                       m_Prop.PropName = "SpBFilterDevices" Then
                        If m_Prop.PropName = "SpBFilterGroups" Then
                            browser.Title = "Group"
                            browser.label.Content = "Group"
                        ElseIf m_Prop.PropName = "SpBFilterEdgeNodes" Then
                            browser.Title = "Edge Node"
                            browser.label.Content = "Edge Node"
                        Else
                            browser.Title = "Device"
                            browser.label.Content = "Device"
                        End If
                    Else
                        browser.Title = "Driver Name"
                        browser.label.Content = "Driver Name"
                    End If

                    If browser.ShowDialog = True Then
                        TagName = browser.tbTag.Text
                        If TagName <> "" Then
                            MadeSelection = True
                        End If
                    End If
                Else
                    Dim PropForm As PropertyForm
                    PropForm = FindParent(Of PropertyForm)(Me)
                    Dim BrowserKey As String
                    If Not PropForm Is Nothing Then
                        BrowserKey = PropForm.m_SelectedNetworkNode & "_+_" & PropForm.m_RemoteSCADAHostNameSelected
                        Dim tagBrowse As TagBrowser
                        If ColTagBrowsePropSecTag.Contains(BrowserKey) Then
                            tagBrowse = ColTagBrowsePropSecTag.Item(BrowserKey)
                        Else
                            tagBrowse = New TagBrowser
                            tagBrowse.Init()
                            tagBrowse.parentMainWindow = PropForm.parentMainWindow
                            ' Multiple-tag adding is switched off because this handler takes a
                            ' single name from TextBoxTag.
                            tagBrowse.EnableAddMultipleTags(False, False)
                            tagBrowse.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                            tagBrowse.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                            If tagBrowse.ComboBoxNetworkNodes.Text = "" Then
                                tagBrowse.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                tagBrowse.SelectNetworkNode()
                                If (PropForm.m_RemoteSCADAHostNameSelected <> "") Then
                                    tagBrowse.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                    tagBrowse.SelectRemoteSCADANode()
                                End If
                            End If
                            ColTagBrowsePropSecTag.Add(BrowserKey, tagBrowse)
                        End If
                        tagBrowse.Done = False
                        tagBrowse.OKSelected = False
                        tagBrowse.ShowDialog()
                        While tagBrowse.Done = False
                            Thread.Sleep(100)
                        End While

                        If tagBrowse.OKSelected = True Then
                            TagName = tagBrowse.TextBoxTag.Text
                            MadeSelection = True
                        End If
                    End If
                End If
            ' This input type opens no dialog, so MadeSelection stays False and the list is not
            ' changed.
            Case ClassProperty.ePropInputType.EaglePasswordTagNames
        End Select
        If MadeSelection = True Then
            ' TagName is read only when MadeSelection is True, which happens only after one of the
            ' branches above assigned it.
            If Not TagName Is Nothing AndAlso TagName <> "" AndAlso Not ListSecTagListView Is Nothing Then
                ' A name that is already listed ends the handler without changing Prop or raising
                ' an event.
                For Each item As ClassSecTag In ListSecTagListView.Items
                    If item.SecTagName = TagName Then
                        ' Tag is already in the list - do not add
                        Return
                    End If
                Next
                ListSecTagListView.Items.Add(New ClassSecTag(TagName))

                ' iLen is at least 1 here because an item was just added, so the array holds every
                ' listed name in display order.
                Dim iLen = ListSecTagListView.Items.Count
                Dim strArray(iLen - 1) As String
                If iLen > 0 Then
                    For iIndex = 0 To iLen - 1
                        strArray(iIndex) = ListSecTagListView.Items(iIndex).SecTagName
                    Next
                End If
                Prop.PropValue = strArray
                RaiseEvent PropValueChanged(Me, e)
                HasChanged = True
            End If
        End If

    End Sub

    Private Sub ListSecTagListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListSecTagListView.SelectionChanged
        If ListSecTagListView.SelectedItem Is Nothing Then
            btnDeleteSecTag.IsEnabled = False
        Else
            btnDeleteSecTag.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Removes all selected items, then always rewrites Prop and raises the change, even if nothing
    ''' was selected.
    ''' </summary>
    Private Sub btnDeleteSecTag_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteSecTag.Click
        If Not ListSecTagListView Is Nothing Then
            Dim RemoveItems As New ArrayList
            ' Selected items are copied first, because removing items updates SelectedItems and
            ' would break an enumeration of it in progress.
            For Each item In CType(ListSecTagListView.SelectedItems, IEnumerable)
                RemoveItems.Add(item)
            Next
            For Each item In CType(RemoveItems, IEnumerable)
                ListSecTagListView.Items.Remove(item)
            Next
            Dim iLen = ListSecTagListView.Items.Count
            ' When every item was removed, iLen is 0 and strArray(-1) is a zero-length array, so
            ' Prop holds an empty array.
            Dim strArray(iLen - 1) As String
            If iLen > 0 Then

                For iIndex = 0 To iLen - 1
                    strArray(iIndex) = ListSecTagListView.Items(iIndex).SecTagName
                Next
            End If
            Prop.PropValue = strArray
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub


    Private Sub btnCSVImportSecTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVImportSecTag.Click
        RaiseEvent CSVImportSecTags(Me, e)
    End Sub

    Private Sub btnCSVExportSecTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVExportSecTag.Click
        RaiseEvent CSVExportSecTags(Me, e)
    End Sub

    ''' <summary>
    ''' The alarm group CSV buttons raise the same events as the security tag buttons.
    ''' </summary>
    Private Sub btnCSVImportAG_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVImportAG.Click
        RaiseEvent CSVImportSecTags(Me, e)
    End Sub


    Private Sub btnCSVExportAG_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVExportAG.Click
        RaiseEvent CSVExportSecTags(Me, e)
    End Sub


    ''' <summary>
    ''' Adds each non-empty name to the alarm group list when the input type is
    ''' SelectAlarmGroupListView, and to the security tag list otherwise, skipping names already
    ''' shown.
    ''' </summary>
    Friend Sub AddSecTags(ByVal TagNames() As String)
        Dim secTagValueChange As Boolean = False
        For Each TagName In TagNames             '  get next tag name
            If TagName <> "" Then
                Dim DuplicateTag As Boolean = False
                If Prop.PropInputType = ClassProperty.ePropInputType.SelectAlarmGroupListView Then
                    If Not AlarmGroupListView Is Nothing Then
                        ' Duplicates are checked against the live list, which includes items added
                        ' earlier in this call, so a name repeated in TagNames is added once.
                        For Each item As ClassAlarmGroup In AlarmGroupListView.Items
                            If item.AlarmGroupName = TagName Then
                                DuplicateTag = True
                                Exit For
                            End If
                        Next
                        If DuplicateTag = False Then
                            AlarmGroupListView.Items.Add(New ClassAlarmGroup(TagName))
                            secTagValueChange = True
                        End If
                    End If
                ElseIf Not ListSecTagListView Is Nothing Then
                    For Each item As ClassSecTag In ListSecTagListView.Items
                        If item.SecTagName = TagName Then
                            DuplicateTag = True
                            Exit For
                        End If
                    Next
                    If DuplicateTag = False Then
                        ListSecTagListView.Items.Add(New ClassSecTag(TagName))
                        secTagValueChange = True
                    End If
                End If
            End If
        Next

        ' Prop is rebuilt only if at least one name was added; an input of only empty strings or
        ' duplicates changes nothing.
        If secTagValueChange = True Then
            If Prop.PropInputType = ClassProperty.ePropInputType.SelectAlarmGroupListView Then
                If Not AlarmGroupListView Is Nothing Then
                    Dim iLen = AlarmGroupListView.Items.Count
                    Dim strArray(iLen - 1) As String
                    If iLen > 0 Then
                        For iIndex = 0 To iLen - 1
                            strArray(iIndex) = AlarmGroupListView.Items(iIndex).AlarmGroupName
                        Next
                    End If
                    Prop.PropValue = strArray
                    RaiseEvent PropValueChanged(Me, Nothing)
                    HasChanged = True
                End If
            ElseIf Not ListSecTagListView Is Nothing Then
                Dim iLen = ListSecTagListView.Items.Count
                Dim strArray(iLen - 1) As String
                If iLen > 0 Then
                    For iIndex = 0 To iLen - 1
                        strArray(iIndex) = ListSecTagListView.Items(iIndex).SecTagName
                    Next
                End If
                Prop.PropValue = strArray
                RaiseEvent PropValueChanged(Me, Nothing)
                HasChanged = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses the directory dialog, relabeled as Primary and Backup, to add one failover pair.
    ''' </summary>
    Private Sub btnAddOPCServerFailOver_Click(sender As Object, e As RoutedEventArgs) Handles btnAddOPCServerFailOver.Click
        Dim dlg As New FormCreateDirectory
        dlg.Title = "Add Classic OPC Server Backup"
        dlg.LabelDirectory.Content = "Primary"
        dlg.label1.Content = "Backup"
        Dim Primary = ""
        Dim Backup = ""
        If dlg.ShowDialog = True Then
            Primary = dlg.TextBoxDirectory.Text
            Backup = dlg.TextBoxDirectoryToCreate.Text
            ' Both fields must be non-empty; otherwise the dialog result is dropped without a
            ' message.
            If Primary <> "" And Backup <> "" Then
                For i = 0 To OPCServerFailOverListView.Items.Count - 1
                    ' Primary names must be unique; a repeated primary is reported and nothing is
                    ' added, while backups may repeat.
                    If OPCServerFailOverListView.Items(i).Primary = Primary Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Primary " & Primary & " already exists.", "Backup was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                Next

                OPCServerFailOverListView.Items.Add(New OPCServerFailOver(Primary, Backup))
                Dim iLen = OPCServerFailOverListView.Items.Count
                Dim PrimaryArray(iLen - 1) As String
                Dim BackupArray(iLen - 1) As String
                For iIndex = 0 To iLen - 1
                    PrimaryArray(iIndex) = OPCServerFailOverListView.Items(iIndex).Primary
                    BackupArray(iIndex) = OPCServerFailOverListView.Items(iIndex).Backup
                Next
                ' The value is a two-element Object array of parallel String arrays; with pairs
                ' (A, B) and (C, D) it is {{"A","C"}, {"B","D"}}.
                Dim PrimaryBackup(1) As Object
                PrimaryBackup(0) = PrimaryArray
                PrimaryBackup(1) = BackupArray
                Prop.PropValue = PrimaryBackup
                RaiseEvent PropValueChanged(Me, e)
                HasChanged = True
            End If
        End If


    End Sub


End Class
