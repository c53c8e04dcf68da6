' Opens a tag browser for the owning property form, turns the chosen tag or group of tags into
' rows of PropListView, and writes every row back into Prop.PropValue in a layout that depends on
' the property's input type. Tag browsers are cached in shared collections of
' ModuleNetworkConnect, one collection per configuration table, keyed by network node and remote
' SCADA host. Repeated clicks for the same node and host therefore reopen the same browser
' instance with its earlier state. A single chosen tag either goes straight into the list or
' through a second dialog (FormDBField or FormDataRouteField). A group selection is merged in
' without that second dialog. Both paths end by rebuilding PropValue from the whole list, raising
' PropValueChanged and setting HasChanged.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports Xceed
Imports Xceed.Wpf.Toolkit

Partial Public Class FENREVELProp
    Inherits Control

    ''' <summary>
    ''' Runs on the add button's click. It does nothing when the control is not hosted inside a
    ''' PropertyForm, because every later step reads the selected node, host, configuration type,
    ''' main window and sibling controls from that form.
    ''' </summary>
    Private Sub btnAddTagDB_Click(sender As Object, e As RoutedEventArgs) Handles btnAddDBTag.Click
        'Launch the tag browser to select the tag
        Dim TagBrowser As TagBrowser
        Dim DBField As FormDBField
        Dim DataRouteField As FormDataRouteField
        Dim ParentPropertyWindow As PropertyForm = FindParent(Of PropertyForm)(Me)

        If ParentPropertyWindow Is Nothing Then Exit Sub
        Dim EnableMultiTagSelection As Boolean = False
        Dim UseKeyAndTopics As Boolean = False
        ' DataRouteDBList properties take the data route path. They use the DataRoute browser
        ' cache, unless the configuration type picks another table, and they use
        ' FormDataRouteField instead of FormDBField.
        If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DataRouteDBList Then UseKeyAndTopics = True

        Dim UseSPLogging As Boolean = False
        ' Only data logging configurations allow picking several tags at once. They also copy the
        ' current value of the form's StoredProcedureLogging control so the field dialog can
        ' follow it.
        If ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.DataLogging Then
            EnableMultiTagSelection = True
            UseSPLogging = ParentPropertyWindow.m_controls("StoredProcedureLogging").Prop.PropValue
        End If
        ' Cache key for the browser collections, joining node and host with "_+_". For node NodeA
        ' and no remote host the key is "NodeA_+_", so each node and host pair gets its own
        ' browser.
        Dim sTagSelected As String = ParentPropertyWindow.m_SelectedNetworkNode & "_+_" & ParentPropertyWindow.m_RemoteSCADAHostNameSelected

        ' The configuration type is checked before the input type. Tags, Drivers and Options
        ' configurations pick their own table. Otherwise a DataRouteDBList property picks
        ' DataRoute, and everything else, data logging included, stays on DataLog.
        Dim TagTable As String = "DataLog"
        If ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Tags Then
            TagTable = "Tags"
        ElseIf ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Drivers Then
            TagTable = "Drivers"
        ElseIf ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Options Then
            TagTable = "Options"
        ElseIf UseKeyAndTopics Then
            TagTable = "DataRoute"
        End If

        ' Each case reuses the cached browser for this key when there is one. Otherwise it builds
        ' a browser, points it at the form's main window, node and host, and stores it, so the
        ' node setup runs only when a browser is first created.
        Select Case TagTable
            Case "DataLog"
                If ModuleNetworkConnect.ColTagBrowsePropDataLog.Contains(sTagSelected) Then
                    TagBrowser = ModuleNetworkConnect.ColTagBrowsePropDataLog(sTagSelected)
                Else
                    TagBrowser = New TagBrowser()
                    TagBrowser.Init()
                    TagBrowser.parentMainWindow = ParentPropertyWindow.parentMainWindow
                    If EnableMultiTagSelection = True Then
                        TagBrowser.EnableAddMultipleTags(True, False)
                    Else
                        TagBrowser.EnableAddMultipleTags(False, False)
                    End If
                    'Set the network node in the tag browser
                    TagBrowser.FENREVELEngineNetworkNode = ParentPropertyWindow.m_SelectedNetworkNode
                    TagBrowser.FENREVELEngineRemoteSCADAHost = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                    ' The node combo box is filled and selected only while it is still empty. The
                    ' remote SCADA host is selected after the node, and only when a host name is
                    ' set.
                    If TagBrowser.ComboBoxNetworkNodes.Text = "" Then
                        TagBrowser.ComboBoxNetworkNodes.Text = ParentPropertyWindow.m_SelectedNetworkNode
                        TagBrowser.SelectNetworkNode()
                        If Not ParentPropertyWindow.m_RemoteSCADAHostNameSelected = "" Then
                            TagBrowser.ComboBoxRemoteSCADANodes.Text = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                            TagBrowser.SelectRemoteSCADANode()
                        End If
                    End If
                    ' Stored only after setup, so a browser taken from the cache has already been
                    ' initialised and pointed at its node.
                    ModuleNetworkConnect.ColTagBrowsePropDataLog.Add(sTagSelected, TagBrowser)
                End If
                ' A cached browser keeps whatever multi-selection mode it was last given, so data
                ' logging switches it back on for every open, not only at creation.
                If EnableMultiTagSelection = True Then
                    TagBrowser.EnableAddMultipleTags(True, False)
                End If
            Case "DataRoute"
                If ModuleNetworkConnect.ColTagBrowsePropDataRoute.Contains(sTagSelected) Then
                    TagBrowser = ModuleNetworkConnect.ColTagBrowsePropDataRoute(sTagSelected)
                Else
                    TagBrowser = New TagBrowser()
                    TagBrowser.Init()
                    TagBrowser.parentMainWindow = ParentPropertyWindow.parentMainWindow
                    ' Data route browsers are created with multi-selection off.
                    TagBrowser.EnableAddMultipleTags(False, False)

                    'Set the network node in the tag browser
                    TagBrowser.FENREVELEngineNetworkNode = ParentPropertyWindow.m_SelectedNetworkNode
                    TagBrowser.FENREVELEngineRemoteSCADAHost = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                    If TagBrowser.ComboBoxNetworkNodes.Text = "" Then
                        TagBrowser.ComboBoxNetworkNodes.Text = ParentPropertyWindow.m_SelectedNetworkNode
                        TagBrowser.SelectNetworkNode()
                        If Not ParentPropertyWindow.m_RemoteSCADAHostNameSelected = "" Then
                            TagBrowser.ComboBoxRemoteSCADANodes.Text = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                            TagBrowser.SelectRemoteSCADANode()
                        End If
                    End If
                    ModuleNetworkConnect.ColTagBrowsePropDataRoute.Add(sTagSelected, TagBrowser)

                End If
            Case "Tags"
                ' Tags and Options browsers are also created single-selection. For DBFields inputs
                ' the mode is set again further down.
                If ModuleNetworkConnect.ColTagBrowsePropTags.Contains(sTagSelected) Then
                    TagBrowser = ModuleNetworkConnect.ColTagBrowsePropTags(sTagSelected)
                Else
                    TagBrowser = New TagBrowser()
                    TagBrowser.Init()
                    TagBrowser.parentMainWindow = ParentPropertyWindow.parentMainWindow
                    TagBrowser.EnableAddMultipleTags(False, False)

                    'Set the network node in the tag browser
                    TagBrowser.FENREVELEngineNetworkNode = ParentPropertyWindow.m_SelectedNetworkNode
                    TagBrowser.FENREVELEngineRemoteSCADAHost = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                    If TagBrowser.ComboBoxNetworkNodes.Text = "" Then
                        TagBrowser.ComboBoxNetworkNodes.Text = ParentPropertyWindow.m_SelectedNetworkNode
                        TagBrowser.SelectNetworkNode()
                        If Not ParentPropertyWindow.m_RemoteSCADAHostNameSelected = "" Then
                            TagBrowser.ComboBoxRemoteSCADANodes.Text = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                            TagBrowser.SelectRemoteSCADANode()
                        End If
                    End If
                    ModuleNetworkConnect.ColTagBrowsePropTags.Add(sTagSelected, TagBrowser)
                End If
            Case "Drivers"
                If ModuleNetworkConnect.ColTagBrowsePropDrivers.Contains(sTagSelected) Then
                    TagBrowser = ModuleNetworkConnect.ColTagBrowsePropDrivers(sTagSelected)
                Else
                    TagBrowser = New TagBrowser()
                    TagBrowser.Init()
                    TagBrowser.parentMainWindow = ParentPropertyWindow.parentMainWindow
                    ' Drivers browsers allow several tags, with the second flag also true.
                    TagBrowser.EnableAddMultipleTags(True, True)

                    'Set the network node in the tag browser
                    TagBrowser.FENREVELEngineNetworkNode = ParentPropertyWindow.m_SelectedNetworkNode
                    TagBrowser.FENREVELEngineRemoteSCADAHost = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                    If TagBrowser.ComboBoxNetworkNodes.Text = "" Then
                        TagBrowser.ComboBoxNetworkNodes.Text = ParentPropertyWindow.m_SelectedNetworkNode
                        TagBrowser.SelectNetworkNode()
                        If Not ParentPropertyWindow.m_RemoteSCADAHostNameSelected = "" Then
                            TagBrowser.ComboBoxRemoteSCADANodes.Text = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                            TagBrowser.SelectRemoteSCADANode()
                        End If
                    End If
                    ModuleNetworkConnect.ColTagBrowsePropDrivers.Add(sTagSelected, TagBrowser)
                End If
                ' Reapplied on every open because a cached Drivers browser may have been switched
                ' to another mode since it was created.
                TagBrowser.EnableAddMultipleTags(True, True)
            Case "Options"
                If ModuleNetworkConnect.ColTagBrowsePropOptions.Contains(sTagSelected) Then
                    TagBrowser = ModuleNetworkConnect.ColTagBrowsePropOptions(sTagSelected)
                Else
                    TagBrowser = New TagBrowser()
                    TagBrowser.Init()
                    TagBrowser.parentMainWindow = ParentPropertyWindow.parentMainWindow
                    TagBrowser.EnableAddMultipleTags(False, False)

                    'Set the network node in the tag browser
                    TagBrowser.FENREVELEngineNetworkNode = ParentPropertyWindow.m_SelectedNetworkNode
                    TagBrowser.FENREVELEngineRemoteSCADAHost = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                    If TagBrowser.ComboBoxNetworkNodes.Text = "" Then
                        TagBrowser.ComboBoxNetworkNodes.Text = ParentPropertyWindow.m_SelectedNetworkNode
                        TagBrowser.SelectNetworkNode()
                        If Not ParentPropertyWindow.m_RemoteSCADAHostNameSelected = "" Then
                            TagBrowser.ComboBoxRemoteSCADANodes.Text = ParentPropertyWindow.m_RemoteSCADAHostNameSelected
                            TagBrowser.SelectRemoteSCADANode()
                        End If
                    End If
                    ModuleNetworkConnect.ColTagBrowsePropOptions.Add(sTagSelected, TagBrowser)
                End If
        End Select

        ' Only one of the two field dialogs is created, chosen by the same DataRouteDBList test
        ' that set UseKeyAndTopics. The single-tag branches below rely on this: the
        ' DataRouteDBList branch uses DataRouteField and the final branch uses DBField.
        If UseKeyAndTopics Then
            DataRouteField = New FormDataRouteField
            If Not ParentPropertyWindow Is Nothing Then DataRouteField.parentMainWindow = ParentPropertyWindow.parentMainWindow

        Else

            DBField = New FormDBField

            DBField.parentMainWindow = ParentPropertyWindow.parentMainWindow
            ' Carries the StoredProcedureLogging value read from the form, which stays False
            ' outside data logging configurations.
            DBField.StoredProcedureLogging = UseSPLogging
        End If


        Dim TagName, TagParameterName As String
        Dim UseKeyAndTags As Boolean = False
        Dim UseKeyAndTopic As Boolean = False
        ' For DBFields this overrides the mode set during the cache lookup. Data logging or
        ' Drivers allow groups, with the second flag true only for Drivers, and every other table
        ' goes back to single selection. The alias box is then shown and relabelled by
        ' configuration type.
        If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DBFields Then
            If EnableMultiTagSelection Or TagTable = "Drivers" Then
                TagBrowser.EnableAddMultipleTags(True, TagTable = "Drivers")
            Else
                TagBrowser.EnableAddMultipleTags(False, False)
            End If
            TagBrowser.TextBoxAlias.Visibility = Windows.Visibility.Visible
            TagBrowser.LabelAlias.Visibility = Visibility.Visible
            ' Tags configurations use the alias box as the key and later swap the roles of the two
            ' boxes (UseKeyAndTags). Options configurations use it as the topic and later add a
            ' duplicate-topic check (UseKeyAndTopic).
            If ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Tags Then
                TagBrowser.LabelAlias.Content = "Key"
                TagBrowser.ForKeysAndTags = True
                UseKeyAndTags = True
            ElseIf ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Drivers Then
                TagBrowser.LabelAlias.Content = "Id"
                TagBrowser.ForTagAndId = True
            ElseIf ParentPropertyWindow.ConfigurationType = PropertyForm.ConfigType.Options Then
                TagBrowser.LabelAlias.Content = "Topic"
                TagBrowser.ForTagAndTopic = True
                UseKeyAndTopic = True
            Else
                TagBrowser.LabelAlias.Content = "Alias"
            End If
        Else
            TagBrowser.TextBoxAlias.Visibility = Windows.Visibility.Collapsed
            TagBrowser.LabelAlias.Visibility = Visibility.Collapsed
        End If

        ' The browser is reused across clicks, so its completion and OK flags are cleared before
        ' each show. After the modal ShowDialog returns, the loop waits in 100 ms sleeps on the
        ' calling thread until the browser reports Done.
        TagBrowser.Done = False
        TagBrowser.OKSelected = False
        TagBrowser.ShowDialog()
        Do While TagBrowser.Done = False
            System.Threading.Thread.Sleep(100)
        Loop
        If TagBrowser.OKSelected = True Then
            ' UseGroup means the browser returned parallel Bulk arrays instead of a single tag.
            ' These rows are added without a field dialog.
            If TagBrowser.UseGroup = True Then
                'Build the whole new list
                Dim HashOfTagNames As New Hashtable
                For lp As Integer = 0 To Me.PropListView.Items.Count - 1
                    If Not HashOfTagNames.Contains(Me.PropListView.Items(lp).FieldName) Then
                        HashOfTagNames.Add(Me.PropListView.Items(lp).FieldName, Me.PropListView.Items(lp).FieldName)
                    End If
                Next

                If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DBFields Then
                    ' DBFields rows need both names. The display name becomes FieldName and the
                    ' raw name becomes TagParameterName, and an entry with either name empty is
                    ' dropped.
                    For iNum As Integer = 0 To TagBrowser.BulkTagNames.Length - 1
                        If TagBrowser.BulkRawTagNames(iNum) <> "" And TagBrowser.BulkTagNames(iNum) <> "" Then
                            If Not HashOfTagNames.Contains(TagBrowser.BulkTagNames(iNum)) Then
                                HashOfTagNames.Add(TagBrowser.BulkTagNames(iNum), TagBrowser.BulkTagNames(iNum))
                                Me.PropListView.Items.Add(New TagLoggingParameter() With {.TagParameterName = TagBrowser.BulkRawTagNames(iNum), .FieldName = TagBrowser.BulkTagNames(iNum)})
                            End If
                        End If
                    Next
                Else
                    For iNum As Integer = 0 To TagBrowser.BulkTagNames.Length - 1
                        If TagBrowser.BulkTagNames(iNum) <> "" Then
                            ' Other input types clean the tag name for use as a database field
                            ' name and check duplicates against the cleaned name. The row's tag
                            ' array keeps the uncleaned name, and the data type comes from the
                            ' parallel BulkDataTypes entry.
                            Dim sTagName As String = ModuleNetworkConnect.CleanDBFieldName(TagBrowser.BulkTagNames(iNum), False)
                            If Not HashOfTagNames.Contains(sTagName) Then
                                HashOfTagNames.Add(sTagName, sTagName)
                                Dim sTag(0) As String
                                sTag(0) = TagBrowser.BulkTagNames(iNum)
                                Me.PropListView.Items.Add(New TagLoggingParameter(sTagName, TagBrowser.BulkDataTypes(iNum), False, 100, sTag))
                            End If
                        End If
                    Next
                End If

                If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DBFields Then

                    ' PropValue is rebuilt from every row in the list, not just the rows added
                    ' now.
                    Dim iTotalNumberOfTags As Integer = Me.PropListView.Items.Count

                    'Build the SDG pair array
                    If UseKeyAndTags Then
                        ' Key and tag mode stores one string per row: FieldName, then " _:_ ",
                        ' then TagParameterName. A row with key K1 and tag T1 becomes "K1 _:_ T1".
                        Dim SDGPairKeyTagArray(iTotalNumberOfTags - 1) As String
                        For kv As Integer = 0 To iTotalNumberOfTags - 1
                            Dim sKeyAndTagVal As String = Me.PropListView.Items(kv).FieldName & " _:_ " & Me.PropListView.Items(kv).TagParameterName
                            SDGPairKeyTagArray(kv) = sKeyAndTagVal
                        Next
                        Me.Prop.PropValue = SDGPairKeyTagArray
                    Else
                        ' Otherwise field and tag names alternate in one flat array. Rows (F1,T1)
                        ' and (F2,T2) give F1, T1, F2, T2, which is four entries for two rows.
                        ' With no rows the upper bound is -1, so the array is empty.
                        Dim SDGPairArray(iTotalNumberOfTags * 2 - 1) As String
                        Dim iRow As Integer = 0
                        For iPair As Integer = 0 To iTotalNumberOfTags * 2 - 1 Step 2
                            SDGPairArray(iPair) = Me.PropListView.Items(iRow).FieldName
                            SDGPairArray(iPair + 1) = Me.PropListView.Items(iRow).TagParameterName
                            iRow += 1
                        Next
                        Me.Prop.PropValue = SDGPairArray
                    End If
                ElseIf Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DataRouteDBList Then
                    Dim iTotalNumberOfTags As Integer = Me.PropListView.Items.Count
                    ' Two header slots followed by column blocks. Slot 0 holds the constant 3 and
                    ' slot 1 the row count n, then six blocks of n values start at 2, 2+n, 2+2n
                    ' and so on up to 2+5n. For n = 2 the array has 14 slots: destination tags at
                    ' 2 and 3, UseSourceTag at 4 and 5, source tags at 6 and 7, source data types
                    ' at 8 and 9, source values at 10 and 11, and delay times at 12 and 13.
                    Dim DRDestinationTagDelayTimeList((iTotalNumberOfTags * 6) + 1) As Object
                    Dim Count As Integer = 2
                    DRDestinationTagDelayTimeList(0) = 3
                    DRDestinationTagDelayTimeList(1) = iTotalNumberOfTags
                    For kv As Integer = 0 To iTotalNumberOfTags - 1
                        DRDestinationTagDelayTimeList(Count) = Me.PropListView.Items(kv).DestinationTag
                        DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags) = Me.PropListView.Items(kv).UseSourceTag
                        DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 2) = Me.PropListView.Items(kv).SourceTag
                        DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 3) = Me.PropListView.Items(kv).SourceDataType
                        DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 4) = Me.PropListView.Items(kv).SourceValue
                        DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 5) = Me.PropListView.Items(kv).DelayTime
                        Count += 1
                    Next

                    Me.Prop.PropValue = DRDestinationTagDelayTimeList
                Else

                    Dim iTotalNumberOfFields As Integer = Me.PropListView.Items.Count
                    ' Same header and block layout, but with five blocks. For n = 2 the 12 slots
                    ' hold 3 and 2, then field names at 2 and 3, tag parameters at 4 and 5, data
                    ' type strings at 6 and 7, string lengths at 8 and 9, and InsertOnly values at
                    ' 10 and 11.
                    Dim DBFieldsList((iTotalNumberOfFields * 5) + 1) As Object
                    Dim Count As Integer = 2
                    DBFieldsList(0) = 3
                    DBFieldsList(1) = iTotalNumberOfFields
                    For kv As Integer = 0 To iTotalNumberOfFields - 1
                        DBFieldsList(Count) = Me.PropListView.Items(kv).FieldName
                        DBFieldsList(Count + iTotalNumberOfFields) = Me.PropListView.Items(kv).TagParameter
                        DBFieldsList(Count + iTotalNumberOfFields * 2) = Me.PropListView.Items(kv).DataTypeString
                        DBFieldsList(Count + iTotalNumberOfFields * 3) = Me.PropListView.Items(kv).StringLen
                        DBFieldsList(Count + iTotalNumberOfFields * 4) = Me.PropListView.Items(kv).InsertOnly
                        Count += 1
                    Next
                    Me.Prop.PropValue = DBFieldsList

                End If
                ' Listeners are told only after PropValue has been replaced, and they receive the
                ' click's event args.
                RaiseEvent PropValueChanged(Me, e)
                Me.HasChanged = True
            Else
                ' In key and tag mode the tag box feeds TagParameterName and the key box feeds
                ' TagName, the reverse of the other modes. This means the key is what lands in
                ' FieldName and is checked for duplicates.
                If UseKeyAndTags Then
                    TagParameterName = TagBrowser.TextBoxTag.Text.Trim
                    TagName = TagBrowser.TextBoxAlias.Text.Trim
                Else
                    TagName = TagBrowser.TextBoxTag.Text.Trim
                    TagParameterName = TagBrowser.TextBoxAlias.Text.Trim
                End If
                If Not TagName Is Nothing Then
                    ' DBFields rows are added straight from the browser without a field dialog. A
                    ' duplicate FieldName, or in topic mode a duplicate TagParameterName, shows an
                    ' error and leaves the method before the list, PropValue or HasChanged change.
                    If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DBFields Then
                        For iNum As Integer = 0 To Me.PropListView.Items.Count - 1
                            If Me.PropListView.Items(iNum).FieldName = TagName Then
                                If UseKeyAndTags Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Key " & TagName & " already exists.", "Tag was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                                Else
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Tag name " & TagName & " already exists.", "Tag was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                                Exit Sub
                            End If
                            If UseKeyAndTopic Then
                                If Me.PropListView.Items(iNum).TagParameterName = TagParameterName Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Topic " & TagParameterName & " already exists.", "Topic was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If
                            End If
                        Next
                        Me.PropListView.Items.Add(New TagLoggingParameter() With {.TagParameterName = TagParameterName, .FieldName = TagName})

                        'Check if column width need to be adjusted
                        Dim RefreshListView As Boolean = False
                        ' Each column widens to the measured text plus 40 units of padding and is
                        ' never narrowed here. For example, a name measuring 150 against a column
                        ' of 120 sets the width to 190. The layout is refreshed only when a width
                        ' actually changed.
                        Dim NewSize = MeasureString(TagName)
                        If NewSize.Width + 40 > LvDBColFieldName.Width Then
                            LvDBColFieldName.Width = NewSize.Width + 40
                            RefreshListView = True
                        End If
                        NewSize = MeasureString(TagParameterName)
                        If NewSize.Width + 40 > LvDBColTagParmater.Width Then
                            LvDBColTagParmater.Width = NewSize.Width + 40
                            RefreshListView = True
                        End If
                        If RefreshListView = True Then Me.PropListView.UpdateLayout()
                    ElseIf Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DataRouteDBList Then
                        ' The data route dialog starts with the chosen tag as its destination and
                        ' with the form's node and host. It returns its new row through its
                        ' DataRouteField property.
                        DataRouteField.tbDestinationTag.Text = TagName
                        Dim ParentPropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
                        If Not ParentPropertyForm Is Nothing Then
                            DataRouteField.FENREVELEngineNetworkNode = ParentPropertyForm.m_SelectedNetworkNode
                            DataRouteField.FENREVELEngineRemoteSCADAHost = ParentPropertyForm.m_RemoteSCADAHostNameSelected
                        End If
                        Dim Result As Nullable(Of Boolean) = DataRouteField.ShowDialog()
                        ' A row counts as a duplicate only when both its destination tag and its
                        ' delay time match an existing row, so the same destination may appear
                        ' with different delays.
                        If Result = True Then
                            For iNum As Integer = 0 To Me.PropListView.Items.Count - 1
                                If Me.PropListView.Items(iNum).DestinationTag = DataRouteField.DataRouteField.DestinationTag AndAlso
                                Me.PropListView.Items(iNum).DelayTime = DataRouteField.DataRouteField.DelayTime Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Destination Tag and Delay Time " & DataRouteField.DataRouteField.DestinationTag & " " & DataRouteField.DataRouteField.DelayTime.ToString & " already exists.", "Tags was not added", MessageBoxButton.OK, MessageBoxImage.Error)

                                    Exit Sub
                                End If
                            Next
                            Me.PropListView.Items.Add(DataRouteField.DataRouteField)
                            'Check if column width need to be adjusted
                            Dim RefreshListView As Boolean = False
                            ' In this mode the destination tag sizes the field-name column and the
                            ' source tag sizes the tag-parameter column.
                            Dim NewSize = MeasureString(DataRouteField.DataRouteField.DestinationTag)
                            If NewSize.Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = NewSize.Width + 40
                                RefreshListView = True
                            End If
                            NewSize = MeasureString(DataRouteField.DataRouteField.SourceTag)
                            If NewSize.Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = NewSize.Width + 40
                                RefreshListView = True
                            End If
                            If RefreshListView = True Then Me.PropListView.UpdateLayout()
                        End If
                    Else
                        ' The proposed field name is the tag name cleaned by CleanDBFieldName,
                        ' while the dialog's tag parameter list starts with the raw tag name.
                        DBField.tbFieldName.Text = ModuleNetworkConnect.CleanDBFieldName(TagName, False)
                        'Set the database TagName
                        Dim sDataType As String = TagBrowser.GetSingleDataType(TagName)
                        Select Case sDataType
                            Case "Float", "Double"
                                DBField.lbDataType.SelectedIndex = 0
                            Case "Integer"
                                DBField.lbDataType.SelectedIndex = 2
                            Case "Discrete", "Boolean"
                                DBField.lbDataType.SelectedIndex = 1
                            Case "Text", "String"
                                DBField.lbDataType.SelectedIndex = 8
                            Case "JSON", "NVarchar"
                                DBField.lbDataType.SelectedIndex = 11
                            Case "Single"
                                DBField.lbDataType.SelectedIndex = 4
                            Case "SByte"
                                DBField.lbDataType.SelectedIndex = 6
                            Case "Byte"
                                DBField.lbDataType.SelectedIndex = 6
                            Case "Short"
                                DBField.lbDataType.SelectedIndex = 6
                            Case "UShort"
                                DBField.lbDataType.SelectedIndex = 2
                            Case "UInteger"
                                DBField.lbDataType.SelectedIndex = 5
                            Case "Long"
                                DBField.lbDataType.SelectedIndex = 5
                            Case "ULong"
                                DBField.lbDataType.SelectedIndex = 5
                            Case "Date"
                                DBField.lbDataType.SelectedIndex = 3
                        End Select

                        DBField.Tagname = TagName
                        DBField.lbTagParameter.Items.Add(TagName)
                        ' The element count is copied only when the browser's text is numeric;
                        ' otherwise the dialog keeps its own value.
                        If IsNumeric(TagBrowser.TextBoxNumberOfElements.Text) Then
                            DBField.NumberOfElements = TagBrowser.TextBoxNumberOfElements.Text
                        End If
                        'Enable select the database table, if a network node is selected
                        Dim ParentWindow As PropertyForm = FindParent(Of PropertyForm)(Me)
                        If Not ParentWindow Is Nothing Then
                            DBField.FENREVELEngineNetworkNode = ParentWindow.m_SelectedNetworkNode
                            DBField.FENREVELEngineRemoteSCADAHost = ParentWindow.m_RemoteSCADAHostNameSelected
                        End If

                        Dim Result As Nullable(Of Boolean) = DBField.ShowDialog()
                        ' Duplicates are checked after the dialog closes, against the FieldName
                        ' the user may have edited there, not against the cleaned suggestion.
                        If Result = True Then
                            For iNum As Integer = 0 To Me.PropListView.Items.Count - 1
                                If Me.PropListView.Items(iNum).FieldName = DBField.DBField.FieldName Then
                                    Xceed.Wpf.Toolkit.MessageBox.Show("Field name " & DBField.DBField.FieldName & " already exists.", "Field was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If
                            Next

                            Me.PropListView.Items.Add(DBField.DBField)

                            'Check if column width need to be adjusted
                            Dim RefreshListView As Boolean = False
                            Dim NewSize = MeasureString(DBField.DBField.FieldName)
                            If NewSize.Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = NewSize.Width + 40
                                RefreshListView = True
                            End If
                            NewSize = MeasureString(DBField.DBField.TagParameterName)
                            If NewSize.Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = NewSize.Width + 40
                                RefreshListView = True
                            End If
                            If RefreshListView = True Then Me.PropListView.UpdateLayout()
                        End If
                    End If
                    ' This rebuild runs after a DBFields add and after either dialog branch,
                    ' whether or not that dialog returned True. A dialog closed without True
                    ' therefore still rewrites PropValue from the unchanged list, raises
                    ' PropValueChanged and sets HasChanged.
                    If Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DBFields Then
                        Dim iTotalNumberOfTags As Integer = Me.PropListView.Items.Count

                        'Build the SDG pair array
                        If UseKeyAndTags Then
                            Dim SDGPairKeyTagArray(iTotalNumberOfTags - 1) As String
                            For kv As Integer = 0 To iTotalNumberOfTags - 1
                                Dim sKeyAndTagVal As String = Me.PropListView.Items(kv).FieldName & " _:_ " & Me.PropListView.Items(kv).TagParameterName
                                SDGPairKeyTagArray(kv) = sKeyAndTagVal
                            Next
                            Me.Prop.PropValue = SDGPairKeyTagArray
                        Else
                            Dim SDGPairArray(iTotalNumberOfTags * 2 - 1) As String
                            Dim iRow As Integer = 0
                            For iPair As Integer = 0 To iTotalNumberOfTags * 2 - 1 Step 2
                                SDGPairArray(iPair) = Me.PropListView.Items(iRow).FieldName
                                SDGPairArray(iPair + 1) = Me.PropListView.Items(iRow).TagParameterName
                                iRow += 1
                            Next
                            Me.Prop.PropValue = SDGPairArray
                        End If
                    ElseIf Me.m_Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DataRouteDBList Then
                        Dim iTotalNumberOfTags As Integer = Me.PropListView.Items.Count
                        Dim DRDestinationTagDelayTimeList((iTotalNumberOfTags * 6) + 1) As Object
                        Dim Count As Integer = 2
                        DRDestinationTagDelayTimeList(0) = 3
                        DRDestinationTagDelayTimeList(1) = iTotalNumberOfTags
                        For kv As Integer = 0 To iTotalNumberOfTags - 1
                            DRDestinationTagDelayTimeList(Count) = Me.PropListView.Items(kv).DestinationTag
                            DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags) = Me.PropListView.Items(kv).UseSourceTag
                            DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 2) = Me.PropListView.Items(kv).SourceTag
                            DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 3) = Me.PropListView.Items(kv).SourceDataType
                            DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 4) = Me.PropListView.Items(kv).SourceValue
                            DRDestinationTagDelayTimeList(Count + iTotalNumberOfTags * 5) = Me.PropListView.Items(kv).DelayTime
                            Count += 1
                        Next

                        Me.Prop.PropValue = DRDestinationTagDelayTimeList
                    Else
                        Dim iTotalNumberOfFields As Integer = Me.PropListView.Items.Count
                        Dim DBFieldsList((iTotalNumberOfFields * 5) + 1) As Object
                        Dim Count As Integer = 2
                        DBFieldsList(0) = 3
                        DBFieldsList(1) = iTotalNumberOfFields
                        For kv As Integer = 0 To iTotalNumberOfFields - 1
                            DBFieldsList(Count) = Me.PropListView.Items(kv).FieldName
                            DBFieldsList(Count + iTotalNumberOfFields) = Me.PropListView.Items(kv).TagParameter
                            DBFieldsList(Count + iTotalNumberOfFields * 2) = Me.PropListView.Items(kv).DataTypeString
                            DBFieldsList(Count + iTotalNumberOfFields * 3) = Me.PropListView.Items(kv).StringLen
                            DBFieldsList(Count + iTotalNumberOfFields * 4) = Me.PropListView.Items(kv).InsertOnly
                            Count += 1
                        Next
                        Me.Prop.PropValue = DBFieldsList
                    End If

                    RaiseEvent PropValueChanged(Me, e)
                    Me.HasChanged = True

                End If

            End If

        End If

    End Sub


End Class
