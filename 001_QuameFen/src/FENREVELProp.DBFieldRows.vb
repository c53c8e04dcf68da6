' Deletes and edits rows in a list of database-field, tag or data-route entries, and after each
' change rewrites the property value from the whole list. The list view is the working copy: a row
' is removed or replaced in place, then every row is serialized again into Prop.PropValue. The
' format depends on the property's input type and, for field views, on the configuration type of
' the enclosing PropertyForm. Editing opens FormDataRouteField for data-route rows, a cached
' TagBrowser for field views, or FormDBField otherwise. Both handlers end by raising
' PropValueChanged and setting HasChanged.
Imports System.Windows
Imports System.Windows.Controls
Imports FENREVEL_DriverLibrary
Imports bcParser

Partial Public Class FENREVELProp
    Inherits Control

    ''' <summary>
    ''' Removes the selected row, then rebuilds Prop.PropValue from the rows that remain, using the
    ''' same layout btnEditDBField_Click writes for that input type. Nothing happens when no row is
    ''' selected.
    ''' </summary>
    Private Sub btnDeleteDBTag_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteDBTag.Click
        Dim SelInx = PropListView.SelectedIndex
        ' SelectedIndex is -1 when nothing is selected, so a click with no selection changes
        ' neither the list nor the property.
        If SelInx > -1 Then
            PropListView.Items.RemoveAt(SelInx)
            ' Removing the selected row leaves nothing selected, so the buttons that act on a
            ' selection are switched off. Delete-all is switched off here as well.
            btnDeleteDBTag.IsEnabled = False
            btnDeleteAllDBTag.IsEnabled = False
            btnEditDBField.IsEnabled = False
            ' Three layouts follow. Field views get a flat string array, data-route views get six
            ' column blocks, and every other input type gets five column blocks.
            If m_Prop.PropInputType = ClassProperty.ePropInputType.DBFieldsView Then
                Dim Boolean_SaveAsDriverList As Boolean
                Boolean_SaveAsDriverList = False
                Dim PropForm As PropertyForm
                ' The Tags configuration of the parent PropertyForm selects the joined "name _:_
                ' parameter" layout. If no parent form is found, the list falls back to the paired
                ' layout.
                PropForm = FindParent(Of PropertyForm)(Me)
                If PropForm IsNot Nothing Then
                    If PropForm.ConfigurationType = PropertyForm.ConfigType.Tags Then
                        Boolean_SaveAsDriverList = True
                    End If
                End If

                ' Rows are read with late binding, so each item must expose FieldName and
                ' TagParameterName. When the list is empty, nItems is 0 and both layouts produce
                ' an empty array.
                Dim nItems As Integer = PropListView.Items.Count
                If Boolean_SaveAsDriverList Then
                    ' Each row becomes one string. For example, FieldName "Temp" and
                    ' TagParameterName "T1" give "Temp _:_ T1". The separator must match whatever
                    ' later splits these strings.
                    Dim ValuesList(nItems - 1) As String
                    For i As Integer = 0 To nItems - 1
                        Dim str As String = PropListView.Items(i).FieldName + " _:_ " + PropListView.Items(i).TagParameterName
                        ValuesList(i) = str
                    Next
                    Prop.PropValue = ValuesList
                Else
                    ' Each row takes two consecutive slots: field name at an even index, tag
                    ' parameter at the next odd one. For example, 3 rows give 6 entries, and row 1
                    ' sits at indexes 2 and 3.
                    Dim TotValues As Integer = nItems * 2
                    Dim ValuesList(TotValues - 1) As String
                    Dim j As Integer = 0
                    ' i walks the even slots while j counts rows, so j always equals i / 2.
                    For i As Integer = 0 To TotValues - 1 Step 2
                        ValuesList(i) = PropListView.Items(j).FieldName
                        ValuesList(i + 1) = PropListView.Items(j).TagParameterName
                        j += 1
                    Next
                    Prop.PropValue = ValuesList
                End If
            ElseIf m_Prop.PropInputType = ClassProperty.ePropInputType.DataRouteView Then
                Dim TotItems As Integer = PropListView.Items.Count
                ' The upper bound TotItems * 6 + 1 gives TotItems * 6 + 2 slots: a two-slot header
                ' followed by six blocks of TotItems values each. For example, 2 rows give 14
                ' slots.
                Dim ValuesList(TotItems * 6 + 1) As Object
                Dim j As Integer = 2

                ' Slot 0 holds the layout version 3 and slot 1 holds the row count. A reader needs
                ' the count to find where each block starts.
                ValuesList(0) = 3 ' Version 3
                ValuesList(1) = TotItems   ' Item count

                For i As Integer = 0 To TotItems - 1
                    ValuesList(j) = PropListView.Items(i).DestinationTag
                    ' Values are stored column by column, not row by row. Row i's value for block
                    ' k sits at 2 + i + TotItems * k. With 2 rows, DestinationTag fills 2 to 3,
                    ' UseSourceTag 4 to 5, SourceTag 6 to 7, SourceDataType 8 to 9, SourceValue 10
                    ' to 11 and DelayTime 12 to 13.
                    ValuesList(j + TotItems) = PropListView.Items(i).UseSourceTag
                    ValuesList(j + TotItems * 2) = PropListView.Items(i).SourceTag
                    ValuesList(j + TotItems * 3) = PropListView.Items(i).SourceDataType
                    ValuesList(j + TotItems * 4) = PropListView.Items(i).SourceValue
                    ValuesList(j + TotItems * 5) = PropListView.Items(i).DelayTime
                    j += 1
                Next
                Prop.PropValue = ValuesList
            Else
                Dim TotItems As Integer = PropListView.Items.Count
                ' This is the same column-block layout with five blocks, so its size is TotItems *
                ' 5 + 2. With 3 rows there are 17 slots, and InsertOnly occupies 14 to 16.
                Dim ValuesList(TotItems * 5 + 1) As Object
                Dim j As Integer = 2

                ValuesList(0) = 3 ' Version 3
                ValuesList(1) = TotItems   ' Item count

                For i As Integer = 0 To TotItems - 1
                    ' This layout reads TagParameter, not TagParameterName, so the items in this
                    ' view must expose that member.
                    ValuesList(j) = PropListView.Items(i).FieldName
                    ValuesList(j + TotItems) = PropListView.Items(i).TagParameter
                    ValuesList(j + TotItems * 2) = PropListView.Items(i).DataTypeString
                    ValuesList(j + TotItems * 3) = PropListView.Items(i).StringLen
                    ValuesList(j + TotItems * 4) = PropListView.Items(i).InsertOnly
                    j += 1
                Next
                Prop.PropValue = ValuesList
            End If
            ' The event is raised only after PropValue holds the new array, so listeners read the
            ' updated value.
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Opens an editor for the selected row and, if the user confirms, puts the edited row back at
    ''' the same index and reserializes the whole list. Data-route views use FormDataRouteField.
    ''' Field views use a TagBrowser. Every other input type uses FormDBField.
    ''' </summary>
    Private Sub btnEditDBField_Click(sender As Object, e As RoutedEventArgs) Handles btnEditDBField.Click
        Dim NewDBTag As FormDBField
        Dim FormDataRoute As FormDataRouteField
        Dim AddEditTag As TagBrowser

        Dim Boolean_DataRoute As Boolean
        Boolean_DataRoute = False

        Dim PropForm As PropertyForm
        PropForm = FindParent(Of PropertyForm)(Me)
        ' The stored-procedure flag is read from the parent form's "StoredProcedureLogging"
        ' control only in the DataLogging configuration. Otherwise it stays False and FormDBField
        ' receives False.
        Dim StoredProcedureLogging As Boolean
        StoredProcedureLogging = False
        If PropForm IsNot Nothing Then
            If PropForm.ConfigurationType = PropertyForm.ConfigType.DataLogging Then
                StoredProcedureLogging = PropForm.m_controls("StoredProcedureLogging").Prop.PropValue
            End If
        End If

        If m_Prop.PropInputType = ClassProperty.ePropInputType.DataRouteView Then
            Boolean_DataRoute = True
        End If

        ' Only one of the two dialogs is created. The other variable stays Nothing, and later code
        ' uses only the one that matches Boolean_DataRoute.
        If Boolean_DataRoute Then
            FormDataRoute = New FormDataRouteField
            If PropForm IsNot Nothing Then
                FormDataRoute.parentMainWindow = PropForm.parentMainWindow
            End If
        Else
            NewDBTag = New FormDBField
            If PropForm IsNot Nothing Then
                NewDBTag.parentMainWindow = PropForm.parentMainWindow
            End If
            NewDBTag.StoredProcedureLogging = StoredProcedureLogging
        End If
        Dim tagId As String

        If Boolean_DataRoute Then
            Dim drtag As DataRouteTag
            ' The selected item is assumed to be a DataRouteTag. Rows in a data-route view are
            ' read as that type here.
            drtag = PropListView.SelectedItem
            tagId = drtag.DestinationTag
            ' A row whose DestinationTag is Nothing is not edited.
            If tagId IsNot Nothing Then
                FormDataRoute.DataRouteField = drtag
                Dim parentForm = FindParent(Of PropertyForm)(Me)
                If parentForm IsNot Nothing Then
                    FormDataRoute.FENREVELEngineNetworkNode = parentForm.m_SelectedNetworkNode
                    FormDataRoute.FENREVELEngineRemoteSCADAHost = parentForm.m_RemoteSCADAHostNameSelected
                End If
                ' ShowDialog returns a nullable Boolean. Only True, meaning the user confirmed,
                ' passes this test, so a cancelled or closed dialog leaves the list untouched.
                If FormDataRoute.ShowDialog Then
                    Dim SelInx = PropListView.SelectedIndex
                    ' The row is removed and the dialog's DataRouteField is inserted at the same
                    ' index, so the edited row keeps its position in the list.
                    PropListView.Items.RemoveAt(SelInx)
                    PropListView.Items.Insert(SelInx, FormDataRoute.DataRouteField)
                    Dim AdjustWidth As Boolean = False
                    ' Columns only grow. A column is widened when the measured text plus 40 units
                    ' of padding exceeds its width. For example, text measuring 130 against a
                    ' column of width 150 gives 170, so the column becomes 170. The same text
                    ' against a column of width 200 leaves it unchanged.
                    If MeasureString(FormDataRoute.DataRouteField.DestinationTag).Width + 40 > LvDBColFieldName.Width Then
                        LvDBColFieldName.Width = MeasureString(FormDataRoute.DataRouteField.DestinationTag).Width + 40
                        AdjustWidth = True
                    End If
                    If MeasureString(FormDataRoute.DataRouteField.SourceTag).Width + 40 > LvDBColTagParmater.Width Then
                        LvDBColTagParmater.Width = MeasureString(FormDataRoute.DataRouteField.SourceTag).Width + 40
                        AdjustWidth = True
                    End If
                    ' A layout pass is forced only when a column width actually changed.
                    If AdjustWidth Then
                        PropListView.UpdateLayout()
                    End If
                    ' After the remove and re-insert no row is selected, so the
                    ' selection-dependent buttons are turned off.
                    btnDeleteDBTag.IsEnabled = False
                    btnDeleteAllDBTag.IsEnabled = False
                    btnEditDBField.IsEnabled = False
                    Dim nItems = PropListView.Items.Count
                    ' This rebuilds the version-3 data-route layout with six column blocks,
                    ' identical to the one the delete handler writes, so both handlers leave
                    ' PropValue in the same shape.
                    Dim ValuesList(nItems * 6 + 1) As Object
                    Dim j As Integer = 2
                    ValuesList(0) = 3 ' Version 3
                    ValuesList(1) = nItems   ' Item count
                    For i As Integer = 0 To nItems - 1
                        ValuesList(j) = PropListView.Items(i).DestinationTag
                        ValuesList(j + nItems) = PropListView.Items(i).UseSourceTag
                        ValuesList(j + nItems * 2) = PropListView.Items(i).SourceTag
                        ValuesList(j + nItems * 3) = PropListView.Items(i).SourceDataType
                        ValuesList(j + nItems * 4) = PropListView.Items(i).SourceValue
                        ValuesList(j + nItems * 5) = PropListView.Items(i).DelayTime
                        j += 1
                    Next
                    Prop.PropValue = ValuesList
                    RaiseEvent PropValueChanged(Me, e)
                    HasChanged = True
                End If
            End If
        Else
            Dim ItemTag As TagLoggingParameter
            ' The non-data-route path does nothing when no row is selected. It also does nothing
            ' when the row's TagParameterName is Nothing.
            If PropListView.SelectedItem IsNot Nothing Then
                ItemTag = PropListView.SelectedItem
                ' tagId holds the row's TagParameterName and is later placed into one of the
                ' browser's two text boxes.
                tagId = ItemTag.TagParameterName
                If tagId IsNot Nothing Then

                    ' Field views edit through a TagBrowser. Other input types fall to the
                    ' FormDBField branch below. The TagBrowser path runs only when a parent
                    ' PropertyForm was found.
                    If m_Prop.PropInputType = ClassProperty.ePropInputType.DBFieldsView Then

                        If PropForm IsNot Nothing Then

                            Dim StoredProcedureLoggingForList As Boolean
                            StoredProcedureLoggingForList = False

                            If m_Prop.PropInputType = ClassProperty.ePropInputType.DataRouteView Then
                                Boolean_DataRoute = True
                            End If

                            ' In the DataLogging configuration the browser is put into its
                            ' multiple-tag mode for stored-procedure logging.
                            If PropForm.ConfigurationType = PropertyForm.ConfigType.DataLogging Then
                                StoredProcedureLoggingForList = True
                            End If
                            Dim strKey As String
                            ' Browsers are cached per network node and remote SCADA host. The key
                            ' joins the two with "_+_", so the same pair always returns the same
                            ' browser instance.
                            strKey = PropForm.m_SelectedNetworkNode + "_+_" + PropForm.m_RemoteSCADAHostNameSelected
                            Dim AddOrEditSelected As String = "DataLog"
                            ' The parent form's configuration type selects which cache to use.
                            ' DataLog is the default when none of the listed types match.
                            If PropForm.ConfigurationType = PropertyForm.ConfigType.Tags Then
                                AddOrEditSelected = "Tags"
                            ElseIf PropForm.ConfigurationType = PropertyForm.ConfigType.Drivers Then
                                AddOrEditSelected = "Drivers"
                            ElseIf PropForm.ConfigurationType = PropertyForm.ConfigType.Options Then
                                AddOrEditSelected = "Options"
                            ElseIf Boolean_DataRoute Then
                                AddOrEditSelected = "DataRoute"
                            End If

                            ' Each case reuses a cached TagBrowser for this node/host key or
                            ' builds a new one. A new browser is initialized, linked to the main
                            ' window, pointed at the node and host, and then stored under the key.
                            Select Case AddOrEditSelected
                                Case "DataLog"
                                    ' The Contains and keyed lookup both use strKey, so a browser
                                    ' is built only the first time a node/host pair is edited in
                                    ' this configuration.
                                    If ColTagBrowsePropDataLog.Contains(strKey) Then

                                        AddEditTag = ColTagBrowsePropDataLog(strKey)
                                    Else
                                        ' Init runs before any property is set on the new browser.
                                        ' Everything that follows configures an
                                        ' already-initialized browser.
                                        AddEditTag = New TagBrowser
                                        AddEditTag.Init()
                                        AddEditTag.parentMainWindow = PropForm.parentMainWindow

                                        ' The first flag of EnableAddMultipleTags follows the
                                        ' stored-procedure setting for data logging.
                                        If StoredProcedureLoggingForList Then
                                            AddEditTag.EnableAddMultipleTags(True, False)
                                        Else
                                            AddEditTag.EnableAddMultipleTags(False, False)
                                        End If
                                        AddEditTag.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                                        AddEditTag.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                                        ' The node combo box is seeded only when it is still
                                        ' empty. After that, SelectNetworkNode runs, and the
                                        ' remote host is selected only when one is named.
                                        If AddEditTag.ComboBoxNetworkNodes.Text = "" Then
                                            AddEditTag.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                            AddEditTag.SelectNetworkNode()

                                            If PropForm.m_RemoteSCADAHostNameSelected <> "" Then
                                                AddEditTag.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                                AddEditTag.SelectRemoteSCADANode()
                                            End If
                                        End If
                                        ' Adding to the cache happens only on the branch that
                                        ' built the browser, so a key is never added twice.
                                        ColTagBrowsePropDataLog.Add(strKey, AddEditTag)
                                    End If
                                    ' The flags are applied again to cached browsers as well,
                                    ' because the Drivers case may have set them differently on a
                                    ' shared browser.
                                    If StoredProcedureLoggingForList Then
                                        AddEditTag.EnableAddMultipleTags(True, False)
                                    End If
                                Case "DataRoute"
                                    ' Data-route browsers have their own cache, separate from the
                                    ' data-log one, even for the same node/host key.
                                    If ColTagBrowsePropDataRoute.Contains(strKey) Then
                                        AddEditTag = ColTagBrowsePropDataRoute(strKey)
                                    Else
                                        AddEditTag = New TagBrowser
                                        AddEditTag.Init()
                                        AddEditTag.parentMainWindow = PropForm.parentMainWindow

                                        AddEditTag.EnableAddMultipleTags(False, False)

                                        AddEditTag.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                                        AddEditTag.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                                        If AddEditTag.ComboBoxNetworkNodes.Text = "" Then
                                            AddEditTag.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                            AddEditTag.SelectNetworkNode()

                                            If PropForm.m_RemoteSCADAHostNameSelected <> "" Then
                                                AddEditTag.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                                AddEditTag.SelectRemoteSCADANode()
                                            End If
                                        End If
                                        ColTagBrowsePropDataRoute.Add(strKey, AddEditTag)
                                    End If
                                Case "Tags"
                                    ' In the Tags configuration a new browser is built with both
                                    ' multiple-tag flags off.
                                    If ColTagBrowsePropTags.Contains(strKey) Then
                                        AddEditTag = ColTagBrowsePropTags(strKey)
                                    Else
                                        AddEditTag = New TagBrowser
                                        AddEditTag.Init()
                                        AddEditTag.parentMainWindow = PropForm.parentMainWindow
                                        AddEditTag.EnableAddMultipleTags(False, False)
                                        AddEditTag.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                                        AddEditTag.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                                        If AddEditTag.ComboBoxNetworkNodes.Text = "" Then
                                            AddEditTag.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                            AddEditTag.SelectNetworkNode()

                                            If PropForm.m_RemoteSCADAHostNameSelected <> "" Then
                                                AddEditTag.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                                AddEditTag.SelectRemoteSCADANode()
                                            End If
                                        End If
                                        ColTagBrowsePropTags.Add(strKey, AddEditTag)
                                    End If
                                Case "Drivers"
                                    ' In the Drivers configuration both multiple-tag flags are on.
                                    ' The second call below reapplies them to browsers taken from
                                    ' the cache.
                                    If ColTagBrowsePropDrivers.Contains(strKey) Then
                                        AddEditTag = ColTagBrowsePropDrivers(strKey)
                                    Else
                                        AddEditTag = New TagBrowser
                                        AddEditTag.Init()
                                        AddEditTag.parentMainWindow = PropForm.parentMainWindow
                                        AddEditTag.EnableAddMultipleTags(True, True)
                                        AddEditTag.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                                        AddEditTag.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                                        If AddEditTag.ComboBoxNetworkNodes.Text = "" Then
                                            AddEditTag.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                            AddEditTag.SelectNetworkNode()

                                            If PropForm.m_RemoteSCADAHostNameSelected <> "" Then
                                                AddEditTag.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                                AddEditTag.SelectRemoteSCADANode()
                                            End If
                                        End If
                                        ColTagBrowsePropDrivers.Add(strKey, AddEditTag)
                                    End If
                                    ' A cached Drivers browser gets the flags again here. A reused
                                    ' browser therefore always leaves this case with both flags
                                    ' on.
                                    AddEditTag.EnableAddMultipleTags(True, True)
                                Case "Options"
                                    ' The Options case sets up its browser exactly like the Tags
                                    ' case, but uses its own cache.
                                    If ColTagBrowsePropOptions.Contains(strKey) Then
                                        AddEditTag = ColTagBrowsePropOptions(strKey)
                                    Else
                                        AddEditTag = New TagBrowser
                                        AddEditTag.Init()
                                        AddEditTag.parentMainWindow = PropForm.parentMainWindow
                                        AddEditTag.EnableAddMultipleTags(False, False)
                                        AddEditTag.FENREVELEngineNetworkNode = PropForm.m_SelectedNetworkNode
                                        AddEditTag.FENREVELEngineRemoteSCADAHost = PropForm.m_RemoteSCADAHostNameSelected
                                        If AddEditTag.ComboBoxNetworkNodes.Text = "" Then
                                            AddEditTag.ComboBoxNetworkNodes.Text = PropForm.m_SelectedNetworkNode
                                            AddEditTag.SelectNetworkNode()

                                            If PropForm.m_RemoteSCADAHostNameSelected <> "" Then
                                                AddEditTag.ComboBoxRemoteSCADANodes.Text = PropForm.m_RemoteSCADAHostNameSelected
                                                AddEditTag.SelectRemoteSCADANode()
                                            End If
                                        End If
                                        ColTagBrowsePropOptions.Add(strKey, AddEditTag)
                                    End If
                            End Select

                            ' IsTagAndId becomes True only in the Tags configuration. It decides
                            ' which text box shows which row value and which layout PropValue gets
                            ' afterwards.
                            Dim IsTagAndId = False

                            ' The alias box is made visible on every call, because a cached
                            ' browser keeps whatever state it was last given.
                            AddEditTag.TextBoxAlias.Visibility = Windows.Visibility.Visible
                            AddEditTag.LabelAlias.Visibility = Windows.Visibility.Visible

                            ' The alias label and mode flag depend on the configuration: "Key" for
                            ' Tags, "Id" for Drivers, "Topic" for Options, "Alias" otherwise.
                            If PropForm.ConfigurationType = PropertyForm.ConfigType.Tags Then
                                AddEditTag.LabelAlias.Content = "Key"
                                AddEditTag.ForKeysAndTags = True
                                IsTagAndId = True
                            ElseIf PropForm.ConfigurationType = PropertyForm.ConfigType.Drivers Then
                                AddEditTag.LabelAlias.Content = "Id"
                                AddEditTag.ForTagAndId = True
                            ElseIf PropForm.ConfigurationType = PropertyForm.ConfigType.Options Then
                                AddEditTag.LabelAlias.Content = "Topic"
                                AddEditTag.ForTagAndTopic = True
                            Else
                                AddEditTag.LabelAlias.Content = "Alias"
                            End If
                            ' In Tags mode the tag box shows TagParameterName and the alias box
                            ' shows FieldName. Every other mode swaps the two. The same
                            ' orientation is used when the values are read back.
                            If IsTagAndId Then
                                AddEditTag.TextBoxTag.Text = tagId
                                AddEditTag.TextBoxAlias.Text = ItemTag.FieldName
                            Else
                                AddEditTag.TextBoxTag.Text = ItemTag.FieldName
                                AddEditTag.TextBoxAlias.Text = tagId
                            End If
                            ' Done and OKSelected are reset before showing the browser, because a
                            ' cached browser may still hold the values from its previous use.
                            AddEditTag.Done = False
                            AddEditTag.OKSelected = False
                            AddEditTag.ShowDialog()
                            ' After ShowDialog returns, the code polls Done every 100
                            ' milliseconds. Execution continues only once the browser has set
                            ' Done.
                            While Not AddEditTag.Done
                                System.Threading.Thread.Sleep(100)
                            End While

                            ' Only a confirmed browser writes back. The existing ItemTag object is
                            ' updated in place, with the same field mapping used when the boxes
                            ' were filled.
                            If AddEditTag.OKSelected Then
                                If IsTagAndId Then
                                    ItemTag.TagParameterName = AddEditTag.TextBoxTag.Text
                                    ItemTag.FieldName = AddEditTag.TextBoxAlias.Text
                                Else
                                    ItemTag.TagParameterName = AddEditTag.TextBoxAlias.Text
                                    ItemTag.FieldName = AddEditTag.TextBoxTag.Text
                                End If

                                ' Removing the row and inserting the same object again makes the
                                ' list show the row's changed values. The row also keeps its
                                ' position.
                                Dim SelInx = PropListView.SelectedIndex
                                PropListView.Items.RemoveAt(SelInx)
                                PropListView.Items.Insert(SelInx, ItemTag)

                                ' The columns are widened using the same padding of plus 40 as the
                                ' data-route path. Columns never shrink here.
                                Dim AdjustWidth As Boolean = False
                                If MeasureString(ItemTag.FieldName).Width + 40 > LvDBColFieldName.Width Then
                                    LvDBColFieldName.Width = MeasureString(ItemTag.FieldName).Width + 40
                                    AdjustWidth = True
                                End If
                                If MeasureString(ItemTag.TagParameterName).Width + 40 > LvDBColTagParmater.Width Then
                                    LvDBColTagParmater.Width = MeasureString(ItemTag.TagParameterName).Width + 40
                                    AdjustWidth = True
                                End If

                                If AdjustWidth Then
                                    PropListView.UpdateLayout()
                                End If

                                ' The selection is gone after the re-insert, so the row buttons
                                ' are disabled.
                                btnDeleteDBTag.IsEnabled = False
                                btnDeleteAllDBTag.IsEnabled = False
                                btnEditDBField.IsEnabled = False

                                Dim nItems = PropListView.Items.Count
                                ' The layouts match the delete handler. The Tags configuration
                                ' stores one joined "name _:_ parameter" string per row. Other
                                ' configurations store field name and parameter in alternating
                                ' slots.
                                If IsTagAndId Then

                                    Dim ValuesList(nItems - 1) As String
                                    For i As Integer = 0 To nItems - 1
                                        Dim str As String = PropListView.Items(i).FieldName + " _:_ " + PropListView.Items(i).TagParameterName
                                        ValuesList(i) = str
                                    Next

                                    Prop.PropValue = ValuesList
                                Else
                                    ' Two slots per row. For example, 2 rows give 4 entries: row 0
                                    ' at indexes 0 and 1, row 1 at indexes 2 and 3.
                                    Dim TotValues As Integer = nItems * 2
                                    Dim ValuesList(TotValues - 1) As String
                                    Dim j As Integer = 0
                                    For i As Integer = 0 To TotValues - 1 Step 2
                                        ValuesList(i) = PropListView.Items(j).FieldName
                                        ValuesList(i + 1) = PropListView.Items(j).TagParameterName
                                        j += 1
                                    Next
                                    Prop.PropValue = ValuesList
                                End If

                                ' Setting PropValue, raising the event and setting HasChanged
                                ' happen only after a confirmed edit. A cancelled browser changes
                                ' nothing.
                                RaiseEvent PropValueChanged(Me, e)
                                HasChanged = True
                            End If
                        End If
                    Else
                        ' Input types other than field views and data routes edit through
                        ' FormDBField. The dialog receives the row object along with the parent
                        ' form's node and host.
                        NewDBTag.DBField = ItemTag
                        Dim parentForm = FindParent(Of PropertyForm)(Me)
                        If parentForm IsNot Nothing Then
                            NewDBTag.FENREVELEngineNetworkNode = parentForm.m_SelectedNetworkNode
                            NewDBTag.FENREVELEngineRemoteSCADAHost = parentForm.m_RemoteSCADAHostNameSelected
                        End If
                        ' On confirmation the dialog's DBField replaces the row at the same index,
                        ' and both columns are widened as needed.
                        If NewDBTag.ShowDialog Then
                            Dim SelInx = PropListView.SelectedIndex
                            PropListView.Items.RemoveAt(SelInx)
                            PropListView.Items.Insert(SelInx, NewDBTag.DBField)
                            Dim AdjustWidth As Boolean = False
                            If MeasureString(NewDBTag.DBField.FieldName).Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = MeasureString(NewDBTag.DBField.FieldName).Width + 40
                                AdjustWidth = True
                            End If
                            If MeasureString(NewDBTag.DBField.TagParameterName).Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = MeasureString(NewDBTag.DBField.TagParameterName).Width + 40
                                AdjustWidth = True
                            End If
                            If AdjustWidth Then
                                PropListView.UpdateLayout()
                            End If
                            btnDeleteDBTag.IsEnabled = False
                            btnDeleteAllDBTag.IsEnabled = False
                            btnEditDBField.IsEnabled = False
                            Dim nItems = PropListView.Items.Count
                            ' This rebuilds the version-3 five-block layout, matching the delete
                            ' handler's fallback. With nItems rows, FieldName values start at slot
                            ' 2 and InsertOnly values start at slot 2 + nItems * 4.
                            Dim ValuesList(nItems * 5 + 1) As Object
                            Dim j As Integer = 2
                            ValuesList(0) = 3 ' Version 3
                            ValuesList(1) = nItems   ' Item count
                            For i As Integer = 0 To nItems - 1
                                ValuesList(j) = PropListView.Items(i).FieldName
                                ValuesList(j + nItems) = PropListView.Items(i).TagParameter
                                ValuesList(j + nItems * 2) = PropListView.Items(i).DataTypeString
                                ValuesList(j + nItems * 3) = PropListView.Items(i).StringLen
                                ValuesList(j + nItems * 4) = PropListView.Items(i).InsertOnly
                                j += 1
                            Next
                            Prop.PropValue = ValuesList
                            RaiseEvent PropValueChanged(Me, e)
                            HasChanged = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
