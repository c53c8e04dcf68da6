' Provides the click and selection handlers behind a property editor's list panels for recipe
' fields, LDC nodes, OPC AE attributes, and UDP broadcast and receive groups. For recipes, LDC
' nodes and OPC AE attributes, each change edits the panel's ListView first and then rebuilds
' Prop.PropValue from the ListView's current items, so the list order and contents decide the
' stored value; PropValueChanged is raised after every rebuild. Recipe handlers store a flat
' Object array with a fixed block layout, while the LDC and OPC AE handlers store plain string
' arrays. The UDP handlers and the CSV buttons never touch a list or PropValue; they only raise
' events carrying the dialog's strings for a listener to act on. The enclosing PropertyForm, found
' by walking up the visual tree, supplies the network node, remote SCADA host and
' UseStoredProcedure setting used by the recipe dialogs.
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json.Linq
Imports FENREVEL_DriverLibrary
Imports Xceed.Wpf.Toolkit

Partial Public Class FENREVELProp
    Inherits Control

#Region "Recipe"

    ''' <summary>
    ''' Builds one recipe field through two modal steps: a tag browser picks the tag, then a
    ''' FormDBField dialog defines the database field. If no enclosing PropertyForm is found,
    ''' nothing happens.
    ''' </summary>
    Private Sub btnAddTagRecipe_Click(sender As Object, e As RoutedEventArgs) Handles btnAddRecipeTag.Click

        Dim ParentForm As PropertyForm = FindParent(Of PropertyForm)(Me)

        Dim Browser As TagBrowser

        If ((ParentForm IsNot Nothing)) Then

            ' Browsers are cached per node/host pair, e.g. node "N1" and host "H1" give key
            ' "N1_+_H1", so a reopened browser keeps its earlier browsing state for that pair.
            Dim tagKey As String = ParentForm.m_SelectedNetworkNode & "_+_" & ParentForm.m_RemoteSCADAHostNameSelected

            If ColTagBrowsePropRecipe.Contains(tagKey) Then

                Browser = CType(ColTagBrowsePropRecipe(tagKey), TagBrowser)

            Else
                Browser = New TagBrowser()
                Browser.Init()
                Browser.parentMainWindow = ParentForm.parentMainWindow

                Browser.EnableAddMultipleTags(False, False)
                Browser.FENREVELEngineNetworkNode = ParentForm.m_SelectedNetworkNode
                Browser.FENREVELEngineRemoteSCADAHost = ParentForm.m_RemoteSCADAHostNameSelected
                ' Node and host are pushed into the combo boxes only when the new browser has no
                ' node text yet; the remote host is selected only after the node, and only if one
                ' is set.
                If (Browser.ComboBoxNetworkNodes.Text = "") Then

                    Browser.ComboBoxNetworkNodes.Text = ParentForm.m_SelectedNetworkNode


                    Browser.SelectNetworkNode()
                    If (Not ParentForm.m_RemoteSCADAHostNameSelected = "") Then


                        Browser.ComboBoxRemoteSCADANodes.Text = ParentForm.m_RemoteSCADAHostNameSelected

                        Browser.SelectRemoteSCADANode()

                    End If

                End If

                ' Cached only after the setup above, so later clicks skip straight to reuse.
                ColTagBrowsePropRecipe.Add(tagKey, Browser)

            End If

            Dim InputBox As New FormDBField
            InputBox.parentMainWindow = ParentForm.parentMainWindow

            Dim LoggingByStoredProcedure As Boolean = False

            ' Reads the sibling UseStoredProcedure control's value; this assumes that control
            ' exists in m_controls and holds a value CBool can convert.
            LoggingByStoredProcedure = CBool(ParentForm.m_controls("UseStoredProcedure").Prop.PropValue)

            InputBox.StoredProcedureLogging = LoggingByStoredProcedure

            'make cb_InsertOnly invisible for Recipe part 
            InputBox.cbInsertOnly.Visibility = Windows.Visibility.Hidden

            'If the tag is an OPC_AE property, give the user the option of choosing an alias name for the tag; otherwise, don't allow user to change the alias
            If m_Prop.PropInputType = ClassProperty.ePropInputType.OPC_AE Then
                ' Alias visibility is reset on every click, because a cached browser keeps
                ' whatever visibility an earlier property gave it.
                Browser.TextBoxAlias.Visibility = Windows.Visibility.Visible
                Browser.LabelAlias.Visibility = Windows.Visibility.Visible
            Else
                Browser.TextBoxAlias.Visibility = Windows.Visibility.Hidden
                Browser.LabelAlias.Visibility = Windows.Visibility.Hidden
            End If

            ' Both flags are cleared first so a reused browser cannot report the previous
            ' session's OK or completion.
            Browser.Done = False
            Browser.OKSelected = False

            Dim result As Nullable(Of Boolean) = Browser.ShowDialog()

            ' Execution continues past ShowDialog only after the dialog closes, and then this loop
            ' polls every 100 ms, blocking the UI thread, until the browser sets Done.
            While Not Browser.Done
                System.Threading.Thread.Sleep(100)
            End While

            If Browser.OKSelected Then

                Dim Tagname As String, AliasName As String
                Tagname = Browser.TextBoxTag.Text
                AliasName = Browser.TextBoxAlias.Text

                If Tagname IsNot Nothing Then
                    ' Proposes a field name derived from the tag through CleanDBFieldName; the
                    ' user can change it in the dialog before confirming.
                    InputBox.tbFieldName.Text = CleanDBFieldName(Tagname, False)

                    InputBox.Tagname = Tagname
                    InputBox.lbTagParameter.Items.Add(Tagname)

                    InputBox.FENREVELEngineNetworkNode = ParentForm.m_SelectedNetworkNode
                    InputBox.FENREVELEngineRemoteSCADAHost = ParentForm.m_RemoteSCADAHostNameSelected


                    ' The browser's result variable is reused here; only a True result from the
                    ' field dialog adds a row.
                    result = InputBox.ShowDialog() 'only add field if user clicked Enter with data showing
                    If result.Value Then

                        ' Field names must be unique in the list; a duplicate exits before
                        ' anything is added, so PropValue is not rebuilt and no event is raised.
                        For i As Integer = 0 To RecipeListView.Items.Count - 1
                            If RecipeListView.Items(i).FieldName = InputBox.DBField.FieldName Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Field name " & InputBox.DBField.FieldName & " already exists.", "Field was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        Next

                        RecipeListView.Items.Add(InputBox.DBField)
                        Dim ColumnResized As Boolean = False
                        ' Columns only ever widen: each is set to the measured text width plus 40
                        ' pixels of padding when that exceeds its current width, and is never
                        ' narrowed.
                        If MeasureString(InputBox.DBField.FieldName).Width + 40 > LvRecipeColFieldName.Width Then
                            LvRecipeColFieldName.Width = MeasureString(InputBox.DBField.FieldName).Width + 40
                            ColumnResized = True
                        End If
                        If MeasureString(InputBox.DBField.TagParameterName).Width + 40 > LvRecipeColTagParmater.Width Then
                            LvRecipeColTagParmater.Width = MeasureString(InputBox.DBField.TagParameterName).Width + 40
                            ColumnResized = True
                        End If
                        If ColumnResized Then
                            RecipeListView.UpdateLayout()
                        End If
                    End If

                    'Rebuild
                    Dim Count As Integer = RecipeListView.Items.Count
                    ' Layout for Count fields: [0]=3, [1]=Count, then four blocks of Count
                    ' entries: names, tag parameters, data type strings, string lengths. For
                    ' Count=2 the array has 12 slots: names at 2-3, tags at 4-5, types at 6-7,
                    ' lengths at 8-9, and slots 10-11 stay Nothing.
                    Dim FieldList(Count * 5 + 1) As Object
                    Dim FieldListCnt As Integer = 2
                    FieldList(0) = 3 'SPLogging
                    FieldList(1) = Count 'Number of fields
                    For i As Integer = 0 To Count - 1
                        FieldList(FieldListCnt) = RecipeListView.Items.Item(i).FieldName
                        FieldList(FieldListCnt + Count) = RecipeListView.Items.Item(i).TagParameter
                        FieldList(FieldListCnt + Count * 2) = RecipeListView.Items.Item(i).DataTypeString
                        FieldList(FieldListCnt + Count * 3) = RecipeListView.Items.Item(i).StringLen
                        FieldListCnt = FieldListCnt + 1
                    Next


                    ' This rebuild sits outside the result check, so it runs and raises
                    ' PropValueChanged even when the field dialog was cancelled, rewriting the
                    ' same list.
                    Prop.PropValue = FieldList
                    RaiseEvent PropValueChanged(Me, e)

                    HasChanged = True
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Removes the selected recipe field and rewrites PropValue with the same block layout as the
    ''' add handler; any exception is swallowed, leaving the list and value as they were at the
    ''' failure point.
    ''' </summary>
    Private Sub btnDeleteRecipeTag_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteRecipeTag.Click
        Dim PreviousTag As New TagLoggingParameter

        Try
            Dim index As Integer = RecipeListView.SelectedIndex
            ' With no selection, nothing is removed and PropValue is left untouched.
            If index > -1 Then
                RecipeListView.Items.RemoveAt(index)
            Else
                Exit Sub
            End If

            ' Disabled after RemoveAt, so this state wins over any SelectionChanged the removal
            ' raises, which would re-enable the buttons.
            btnDeleteRecipeTag.IsEnabled = False
            btnDeleteAllRecipeTag.IsEnabled = False
            btnEditRecipeField.IsEnabled = False

            Dim Count As Integer = RecipeListView.Items.Count
            Dim FieldList(Count * 5 + 1) As Object
            Dim FieldListCnt As Integer = 2
            FieldList(0) = 3 'SPLogging
            FieldList(1) = Count 'Number of fields
            For i As Integer = 0 To Count - 1
                FieldList(FieldListCnt) = RecipeListView.Items.Item(i).FieldName
                FieldList(FieldListCnt + Count) = RecipeListView.Items.Item(i).TagParameter
                FieldList(FieldListCnt + Count * 2) = RecipeListView.Items.Item(i).DataTypeString
                FieldList(FieldListCnt + Count * 3) = RecipeListView.Items.Item(i).StringLen
                FieldListCnt = FieldListCnt + 1
            Next


            Prop.PropValue = FieldList
            RaiseEvent PropValueChanged(Me, e)
            HasChanged = True

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Opens the field dialog on the selected recipe row and, when the user confirms, swaps the row
    ''' for the edited field. If no PropertyForm is found, the dialog still opens, without the
    ''' stored procedure setting or node/host.
    ''' </summary>
    Private Sub btnEditRecipeField_Click(sender As Object, e As RoutedEventArgs) Handles btnEditRecipeField.Click

        Dim InputBox As New FormDBField
        Dim ParentForm As PropertyForm = FindParent(Of PropertyForm)(Me)
        If ((ParentForm IsNot Nothing)) Then

            InputBox.parentMainWindow = ParentForm.parentMainWindow

            Dim LoggingByStoredProcedure As Boolean = False

            LoggingByStoredProcedure = CBool(ParentForm.m_controls("UseStoredProcedure").Prop.PropValue)

            InputBox.StoredProcedureLogging = LoggingByStoredProcedure
        End If

        'make cb_InsertOnly invisible for Recipe part 
        InputBox.cbInsertOnly.Visibility = Windows.Visibility.Hidden

        Dim LoggingParameter As TagLoggingParameter
        If Not RecipeListView.SelectedItem Is Nothing Then
            LoggingParameter = RecipeListView.SelectedItem
            ' Rows whose TagParameterName is Nothing cannot be edited; the click then does
            ' nothing.
            If LoggingParameter.TagParameterName IsNot Nothing Then
                InputBox.DBField = LoggingParameter

                Dim ParentForm2 As PropertyForm = FindParent(Of PropertyForm)(Me)
                If ((ParentForm2 IsNot Nothing)) Then
                    InputBox.FENREVELEngineNetworkNode = ParentForm2.m_SelectedNetworkNode
                    InputBox.FENREVELEngineRemoteSCADAHost = ParentForm2.m_RemoteSCADAHostNameSelected
                End If

                Dim result As Boolean? = InputBox.ShowDialog()
                If CBool(result) = True Then
                    Dim ResultIndex As Integer
                    ResultIndex = RecipeListView.SelectedIndex
                    ' Remove and insert at the same index keep the row's position, which matters
                    ' because FieldList slots follow list order.
                    RecipeListView.Items.RemoveAt(ResultIndex)
                    RecipeListView.Items.Insert(ResultIndex, InputBox.DBField)

                    Dim ColumnResized As Boolean = False
                    If MeasureString(InputBox.DBField.FieldName).Width + 40 > LvRecipeColFieldName.Width Then
                        LvRecipeColFieldName.Width = MeasureString(InputBox.DBField.FieldName).Width + 40
                        ColumnResized = True
                    End If
                    If MeasureString(InputBox.DBField.TagParameterName).Width + 40 > LvRecipeColTagParmater.Width Then
                        LvRecipeColTagParmater.Width = MeasureString(InputBox.DBField.TagParameterName).Width + 40
                        ColumnResized = True
                    End If
                    If ColumnResized Then
                        RecipeListView.UpdateLayout()
                    End If

                    ' Same block layout as in the add handler, rebuilt from the updated list.
                    Dim Count As Integer = RecipeListView.Items.Count
                    Dim FieldList(Count * 5 + 1) As Object
                    Dim FieldListCnt As Integer = 2
                    FieldList(0) = 3 'SPLogging
                    FieldList(1) = Count 'Number of fields
                    For i As Integer = 0 To Count - 1
                        FieldList(FieldListCnt) = RecipeListView.Items.Item(i).FieldName
                        FieldList(FieldListCnt + Count) = RecipeListView.Items.Item(i).TagParameter
                        FieldList(FieldListCnt + Count * 2) = RecipeListView.Items.Item(i).DataTypeString
                        FieldList(FieldListCnt + Count * 3) = RecipeListView.Items.Item(i).StringLen
                        FieldListCnt = FieldListCnt + 1
                    Next

                    Prop.PropValue = FieldList

                    ' Replacing the selected row clears the selection, so the edit and delete
                    ' buttons are turned off until a new row is picked.
                    btnDeleteRecipeTag.IsEnabled = False
                    btnDeleteAllRecipeTag.IsEnabled = False
                    btnEditRecipeField.IsEnabled = False
                    RaiseEvent PropValueChanged(Me, e)

                    HasChanged = True
                End If
            End If
        End If
    End Sub
    Private Sub btnDeleteAllRecipeTag_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteAllRecipeTag.Click

        ' Asks for confirmation; answering No leaves the list and PropValue untouched.
        If Xceed.Wpf.Toolkit.MessageBox.Show("Delete All Fields?", "", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = True Then
            RecipeListView.Items.Clear()

            btnDeleteRecipeTag.IsEnabled = False
            btnDeleteAllRecipeTag.IsEnabled = False
            btnEditRecipeField.IsEnabled = False

            ' After Clear, Count is 0, so the array has two slots: {3, 0}, with no field blocks.
            Dim Count As Integer = RecipeListView.Items.Count
            Dim FieldList(Count * 5 + 1) As Object
            FieldList(0) = 3 'SPLogging
            FieldList(1) = Count 'Number of fields

            Prop.PropValue = FieldList
            RaiseEvent PropValueChanged(Me, e)

            HasChanged = True
        End If
    End Sub
    ''' <summary>
    ''' CSV export and import are left entirely to whoever handles these events; these handlers do
    ''' no file work.
    ''' </summary>
    Private Sub btnCSVExportRecipeTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVExportRecipeTag.Click
        RaiseEvent CSVExportRecipeTags(Me, e)
    End Sub
    Private Sub btnCSVImportRecipeTag_Click(sender As Object, e As RoutedEventArgs) Handles btnCSVImportRecipeTag.Click
        RaiseEvent CSVImportRecipeTags(Me, e)
    End Sub
    ''' <summary>
    ''' Enables all three buttons on any selection change, including one that clears it; the delete
    ''' and edit handlers switch them off afterwards themselves.
    ''' </summary>
    Private Sub RecipeListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RecipeListView.SelectionChanged
        btnDeleteRecipeTag.IsEnabled = True
        btnDeleteAllRecipeTag.IsEnabled = True
        btnEditRecipeField.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Buttons are disabled on focus loss only when nothing is selected, so a selected row keeps
    ''' them usable after the user clicks a button.
    ''' </summary>
    Private Sub RecipeListView_LostFocus(sender As Object, e As RoutedEventArgs) Handles RecipeListView.LostFocus
        If RecipeListView.SelectedItem Is Nothing Then
            btnDeleteRecipeTag.IsEnabled = False
            btnDeleteAllRecipeTag.IsEnabled = False
            btnEditRecipeField.IsEnabled = False
        End If
    End Sub
#End Region

#Region "LDC"

    ''' <summary>
    ''' Hands a copy of the current LDC nodes to the node browser and, on OK, replaces the whole
    ''' ListView with the browser's final list. Cancelling leaves the view and PropValue unchanged.
    ''' </summary>
    Private Sub btnAddLDCNode_Click(sender As Object, e As RoutedEventArgs) Handles btnAddLDCNode.Click
        If TypeOf LDCNodesListView Is ListView Then
            Dim LDCNodesBrowse = New LDCNodesBrowser

            ' The browser edits this separate list, so the ListView is not altered until OK is
            ' confirmed.
            Dim newList As New List(Of ClassLDCNode)
            For Each ldcNode As ClassLDCNode In LDCNodesListView.Items
                newList.Add(ldcNode)
            Next

            Dim ParentForm As PropertyForm = FindParent(Of PropertyForm)(Me)
            If ((ParentForm IsNot Nothing)) Then
                LDCNodesBrowse.parentMainWindow = ParentForm.parentMainWindow
            End If

            LDCNodesBrowse.m_LocalFinalLDCNodeList = newList
            LDCNodesBrowse.IsLDCNodeList = True

            Dim result As Boolean? = LDCNodesBrowse.ShowDialog
            If result.Value = True Then
                LDCNodesListView.Items.Clear()

                newList = LDCNodesBrowse.m_LocalFinalLDCNodeList
                For Each LDCTag In newList
                    LDCNodesListView.Items.Add(LDCTag)
                Next

                Dim Count As Integer = LDCNodesListView.Items.Count
                ' With Count=0 this declares LDCList(-1), a zero-length array, so an emptied
                ' selection stores an empty array rather than Nothing.
                Dim LDCList(Count - 1) As String 'Need to assign the model name and instance name
                If Count > 0 Then
                    For i As Integer = 0 To Count - 1
                        LDCList(i) = LDCNodesListView.Items.Item(i).LDCNode
                    Next
                End If
                Prop.PropValue = LDCList
                RaiseEvent PropValueChanged(Me, e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Both delete buttons follow whether an LDC node is currently selected.
    ''' </summary>
    Private Sub LDCNodeSelected(sender As Object, e As EventArgs) Handles LDCNodesListView.SelectionChanged
        If LDCNodesListView.SelectedItem Is Nothing Then
            btnDeleteLDCNode.IsEnabled = False
            btnDeleteAllLDCNodes.IsEnabled = False
        Else
            btnDeleteLDCNode.IsEnabled = True
            btnDeleteAllLDCNodes.IsEnabled = True
        End If

    End Sub
    ''' <summary>
    ''' Removes the selected node and stores the remaining LDCNode strings in list order; with no
    ''' selection nothing changes.
    ''' </summary>
    Private Sub DeleteLDCNode(sender As Object, e As EventArgs) Handles btnDeleteLDCNode.Click
        If LDCNodesListView Is Nothing Then
            Exit Sub
        End If

        Dim index As Integer = LDCNodesListView.SelectedIndex
        If index >= 0 Then
            LDCNodesListView.Items.RemoveAt(index)

            Dim Count As Integer = LDCNodesListView.Items.Count
            ' Removing the last node stores a zero-length array here, unlike DeleteAllLDCNodes,
            ' which stores Nothing.
            Dim LDCList(Count - 1) As String 'Need to assign the model name and instance name

            If Count > 0 Then
                For i As Integer = 0 To Count - 1
                    LDCList(i) = LDCNodesListView.Items.Item(i).LDCNode
                Next
            End If
            Prop.PropValue = LDCList
            RaiseEvent PropValueChanged(Me, e)
        End If
    End Sub
    Private Sub DeleteAllLDCNodes(sender As Object, e As EventArgs) Handles btnDeleteAllLDCNodes.Click
        If LDCNodesListView Is Nothing Then
            Exit Sub
        End If
        LDCNodesListView.Items.Clear() 'Delete all items

        ' Clearing everything stores Nothing rather than an empty array, so readers of PropValue
        ' must handle both forms for an empty LDC list.
        Prop.PropValue = Nothing
        RaiseEvent PropValueChanged(Me, e)
    End Sub
#End Region

#Region "OPCAE"

    ''' <summary>
    ''' Adds one OPC AE attribute typed into a dialog; empty text or a cancelled dialog adds nothing
    ''' and raises no event.
    ''' </summary>
    Private Sub btnAddAttrib_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAttrib.Click
        Dim dlg As New dlgAddAttribute
        Dim result As Boolean? = dlg.ShowDialog
        Dim i As Integer
        If result.Value = True Then
            If dlg.txtAttribute.Text <> "" Then
                ' Attribute names must be unique; the comparison is against the typed text as
                ' entered, and a duplicate exits before the list is changed.
                For i = 0 To OPCAEAttributesListView.Items.Count - 1
                    If OPCAEAttributesListView.Items(i).OPCAEAttribute = dlg.txtAttribute.Text Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("OPC attribute " & dlg.txtAttribute.Text & " already exists.", "Alias Tag was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                Next

                Dim OPCAECond As New ClassOPCAEAtribute(dlg.txtAttribute.Text)

                OPCAEAttributesListView.Items.Add(OPCAECond)

                Dim Count As Integer = OPCAEAttributesListView.Items.Count
                ' Count is at least 1 here because an item was just added, so the array always
                ' holds the full attribute list in order.
                Dim OPCAEList(Count - 1) As String 'Need to assign the model name and instance name
                If Not OPCAEAttributesListView Is Nothing Then
                    If Count > 0 Then
                        For i = 0 To Count - 1
                            OPCAEList(i) = OPCAEAttributesListView.Items.Item(i).OPCAEAttribute
                        Next
                    End If
                End If
                Prop.PropValue = OPCAEList
                RaiseEvent PropValueChanged(Me, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both delete buttons follow whether an attribute is currently selected.
    ''' </summary>
    Private Sub OPCAEAttributeSelected(sender As Object, e As EventArgs) Handles OPCAEAttributesListView.SelectionChanged
        If OPCAEAttributesListView.SelectedItem Is Nothing Then
            btnDeleteAttrib.IsEnabled = False
            btnDeleteAllAttrib.IsEnabled = False
        Else
            btnDeleteAttrib.IsEnabled = True
            btnDeleteAllAttrib.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected attribute and stores the remaining names; deleting the last one stores
    ''' a zero-length array.
    ''' </summary>
    Private Sub DeleteAttribute(sender As Object, e As EventArgs) Handles btnDeleteAttrib.Click
        If OPCAEAttributesListView Is Nothing Then
            Exit Sub
        End If

        Dim index As Integer = OPCAEAttributesListView.SelectedIndex
        If index >= 0 Then

            OPCAEAttributesListView.Items.RemoveAt(index)

            Dim Count As Integer = OPCAEAttributesListView.Items.Count
            Dim OPCAEList(Count - 1) As String 'Need to assign the model name and instance name

            If Count > 0 Then
                For i As Integer = 0 To Count - 1
                    OPCAEList(i) = OPCAEAttributesListView.Items.Item(i).OPCAEAttribute
                Next
            End If
            Prop.PropValue = OPCAEList
            RaiseEvent PropValueChanged(Me, e)
        End If
    End Sub
    Private Sub DeleteAllAttributes(sender As Object, e As EventArgs) Handles btnDeleteAllAttrib.Click
        If OPCAEAttributesListView Is Nothing Then
            Exit Sub
        End If
        OPCAEAttributesListView.Items.Clear() 'Delete all items

        ' As with LDC nodes, deleting all stores Nothing instead of an empty array.
        Prop.PropValue = Nothing
        RaiseEvent PropValueChanged(Me, e)
    End Sub
#End Region

#Region "OPCUA"


    ''' <summary>
    ''' Validates the dialog's IP address and port, then passes both as the raw strings typed; the
    ''' listener, not this handler, updates the broadcast list.
    ''' </summary>
    Private Sub btnAddUDPBroadcastGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnAddUDPBroadcast.Click
        Dim dlg As New AddUDPBroadcastGroup
        Dim result As Boolean? = dlg.ShowDialog
        If result.Value = True Then ' Add Client IP address and port number to listview
            Dim m_ipAddress As System.Net.IPAddress = Nothing

            ' And evaluates both checks; the parsed address in m_ipAddress is used only for
            ' validation and is not forwarded.
            If (System.Net.IPAddress.TryParse(dlg.textBoxIPAddress.Text, m_ipAddress) And IsNumeric(dlg.textBoxPort.Text)) Then

                RaiseEvent AddClientIPandPort(Me, e, dlg.textBoxIPAddress.Text, dlg.textBoxPort.Text)

            Else
                Xceed.Wpf.Toolkit.MessageBox.Show("Please enter a valid IP address and Port Number", "Incorrect IP Format")
            End If

        End If
    End Sub
    ''' <summary>
    ''' The delete button follows whether a broadcast entry is currently selected.
    ''' </summary>
    Private Sub UDPBroadcastGroupSelected(sender As Object, e As EventArgs) Handles UDPBroadcastListView.SelectionChanged
        If UDPBroadcastListView.SelectedItem Is Nothing Then
            btnDeleteUDPBroadcast.IsEnabled = False
        Else
            btnDeleteUDPBroadcast.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Asks listeners to delete the selected broadcast entry; this handler does not remove it from
    ''' the ListView itself.
    ''' </summary>
    Private Sub DeleteUDPBroadcastGroup(sender As Object, e As EventArgs) Handles btnDeleteUDPBroadcast.Click
        If UDPBroadcastListView Is Nothing Then
            Exit Sub
        End If

        If UDPBroadcastListView.SelectedItem Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select IP Address and Port Number to Delete", "No IP Address Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim UDPBroadcast As ClassUDPBroadcastList
        UDPBroadcast = CType(UDPBroadcastListView.SelectedItem, ClassUDPBroadcastList)
        ' UDPBroadcastName is expected as "<ip>_<port>"; the first part is sent as the address and
        ' the second as the port.
        Dim ipPort As Object() = UDPBroadcast.UDPBroadcastName.Split(New Char() {"_"c})
        ' A name without an underscore makes ipPort(1) throw; the exception is swallowed, so no
        ' delete event is raised and the list stays as it is.
        Try
            RaiseEvent DeleteClientIPandPort(Me, e, ipPort(0), ipPort(1))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only a numeric port is forwarded, as the typed text; adding it to the receive list is left
    ''' to the event's listener.
    ''' </summary>
    Private Sub btnAddUDPReceiveGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnAddUDPReceive.Click
        Dim dlg As New AddUDPReceiveGroup
        Dim result As Boolean? = dlg.ShowDialog
        If result.Value = True Then
            If (IsNumeric(dlg.textBoxPort.Text)) Then

                RaiseEvent AddUDPReceivePort(Me, e, dlg.textBoxPort.Text)

            Else
                Xceed.Wpf.Toolkit.MessageBox.Show("Please enter a valid Port Number", "Incorrect IP Format")
            End If

        End If
    End Sub
    ''' <summary>
    ''' The delete button follows whether a receive entry is currently selected.
    ''' </summary>
    Private Sub UDPReceiveGroupSelected(sender As Object, e As EventArgs) Handles UDPReceiveListView.SelectionChanged

        If UDPReceiveListView.SelectedItem Is Nothing Then
            btnDeleteUDPReceive.IsEnabled = False
        Else
            btnDeleteUDPReceive.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Asks listeners to remove the selected receive entry; the whole UDPReceiveName is passed as
    ''' the port, and any exception a handler throws is swallowed.
    ''' </summary>
    Private Sub DeleteUDPReceiveGroup(sender As Object, e As EventArgs) Handles btnDeleteUDPReceive.Click
        If UDPReceiveListView Is Nothing Then
            Exit Sub
        End If

        If UDPReceiveListView.SelectedItem Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Port Number to Delete", "No Port Number Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim UDPReceive As ClassUDPReceiveList
        UDPReceive = CType(UDPReceiveListView.SelectedItem, ClassUDPReceiveList)
        Try

            RaiseEvent DeleteUDPReceivePort(Me, e, UDPReceive.UDPReceiveName)

        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
