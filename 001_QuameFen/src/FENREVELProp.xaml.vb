' Turns one edited configuration property back into a value and keeps its list-style editors in
' step with the property being edited. GetProp picks the input widget from the property's type and
' input type, then packs that widget's contents into a fresh ClassProperty whose PropValue is the
' only field set here. List values are either flat string arrays or object arrays laid out as a
' header followed by one block per column. The add and delete handlers for alarm groups and alarm
' nodes edit the list views, rebuild the same string array that GetProp produces, store it in
' Prop.PropValue and raise PropValueChanged so listeners see each change as it happens.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class FENREVELProp
    Inherits Control

#Region "Private Properties"
#End Region

#Region "Template Controls"
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Shows the browse button whenever this routed event fires; nothing in this handler hides it
    ''' again.
    ''' </summary>
    Private Sub ShowSaveKey(sender As Object, e As RoutedEventArgs)
        btnBrowse.Visibility = Visibility.Visible
    End Sub


    ''' <summary>
    ''' Measures how wide and tall the text would render in cmbEnum's own font family, style,
    ''' weight, stretch and size, using display text formatting and the current culture, so the size
    ''' matches what the combo box would draw.
    ''' </summary>
    Private Function MeasureString(candidate As String) As Size
        Dim formattedText As FormattedText = New FormattedText(candidate, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(cmbEnum.FontFamily, cmbEnum.FontStyle, cmbEnum.FontWeight, cmbEnum.FontStretch), cmbEnum.FontSize, Brushes.Black, New NumberSubstitution, TextFormattingMode.Display)
        Return New Size(formattedText.Width, formattedText.Height)
    End Function
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Boolean properties come from the check box, whose IsChecked is nullable. Every other
    ''' property is chosen first by PropType and then by PropInputType. Most branches return at
    ''' once, but the general enum case and PasswordClear fall through to the final Return.
    ''' </summary>
    Public Function GetProp() As ClassProperty
        Dim tProp As New ClassProperty
        If (m_PropIsBool <> True) Then
            Select Case m_Prop.PropType

                Case GetType(Enumerable)
                    ' Setup runs first when the template has not been loaded yet, so cmbEnum is
                    ' only read after that step has taken place.
                    If (m_TemplateLoaded = False) Then
                        Call Setup()
                    End If
                    ' For alarm-group names and RESTWebCertWin, the selected item object itself is
                    ' returned when there is one, and typed text is used only when nothing is
                    ' selected (index -1). Other enums always store the combo's text.
                    If ((Prop.PropName.Contains("AlarmGroup")) Or Prop.PropName = "RESTWebCertWin") Then
                        If (cmbEnum.SelectedIndex = -1) Then
                            tProp.PropValue = cmbEnum.Text
                        Else
                            tProp.PropValue = cmbEnum.SelectedItem
                        End If
                        Return tProp
                    Else
                        tProp.PropValue = cmbEnum.Text
                    End If
                Case GetType(DateTime)
                    ' DateTime properties with the Duration input type are read from the time
                    ' editor, and all other DateTime properties from the date editor.
                    If (Prop.PropInputType = ClassProperty.ePropInputType.Duration) Then
                        tProp.PropValue = timePropValue.Value
                    Else
                        tProp.PropValue = dtPropValue.Value
                    End If
                    Return tProp
                Case Else
                    Select Case Prop.PropInputType
                        Case ClassProperty.ePropInputType.CalculatedKPI_AnalogTagList
                            ' The result is column-major: slot 0 holds the constant 3 and slot 1
                            ' holds the row count. After that come five blocks of listCount
                            ' entries each: field names, tag parameters, data type strings, string
                            ' lengths, then insert-only flags. For example, two rows give a
                            ' 12-slot array: 3, 2, F0, F1, P0, P1, D0, D1, S0, S1, I0, I1.
                            Dim listCount As Integer = PropListView.Items.Count
                            Dim datalist(listCount * 5 + 1) As Object
                            Dim k As Integer = 2
                            datalist(0) = 3
                            datalist(1) = listCount
                            For i As Integer = 0 To listCount - 1
                                datalist(k) = PropListView.Items(i).FieldName
                                datalist(k + listCount) = PropListView.Items(i).TagParameter
                                datalist(k + listCount * 2) = PropListView.Items(i).DataTypeString
                                datalist(k + listCount * 3) = PropListView.Items(i).StringLen
                                datalist(k + listCount * 4) = PropListView.Items(i).InsertOnly
                                k += 1
                            Next i

                            tProp.PropValue = datalist
                            Return tProp
                        Case ClassProperty.ePropInputType.TagLog_AllDefaultValuesList

                            ' Uses the same header of 3 and the row count, with column blocks
                            ' starting at index 2. Here four columns are written per row: field
                            ' name, tag parameter, data type string and string length.
                            Dim listCount As Integer = RecipeListView.Items.Count
                            Dim datalist(listCount * 5 + 1) As Object
                            Dim k As Integer = 2
                            datalist(0) = 3
                            datalist(1) = listCount
                            For i As Integer = 0 To listCount - 1
                                datalist(k) = RecipeListView.Items(i).FieldName
                                datalist(k + listCount) = RecipeListView.Items(i).TagParameter
                                datalist(k + listCount * 2) = RecipeListView.Items(i).DataTypeString
                                datalist(k + listCount * 3) = RecipeListView.Items(i).StringLen

                                k += 1
                            Next i

                            tProp.PropValue = datalist
                            Return tProp
                        ' This is an FENREVELRest Template property list
                        Case ClassProperty.ePropInputType.kPIAttributeWriteList

                            ' Six column blocks follow the two header slots, so the upper bound is
                            ' listCount*6+1. For example, three rows give 20 slots, with
                            ' destination tags at 2..4, the use-source flags at 5..7, and so on up
                            ' to delay times at 17..19.
                            Dim listCount As Integer = PropListView.Items.Count
                            Dim datalist(listCount * 6 + 1) As Object
                            Dim k As Integer = 2
                            datalist(0) = 3
                            datalist(1) = listCount

                            For i As Integer = 0 To listCount - 1

                                datalist(k) = PropListView.Items(i).DestinationTag
                                datalist(k + listCount) = PropListView.Items(i).UseSourceTag
                                datalist(k + listCount * 2) = PropListView.Items(i).SourceTag
                                datalist(k + listCount * 3) = PropListView.Items(i).SourceDataType
                                datalist(k + listCount * 4) = PropListView.Items(i).SourceValue
                                datalist(k + listCount * 5) = PropListView.Items(i).DelayTime
                                k += 1
                            Next i

                            tProp.PropValue = datalist
                            Return tProp
                        Case ClassProperty.ePropInputType.FailOverOPCServerList
                            ' Returns two parallel string arrays wrapped in one object array,
                            ' where index i in both arrays describes the same row. An empty list
                            ' view gives two zero-length arrays, because an upper bound of -1
                            ' declares an empty array.
                            Dim listCount As Integer = OPCServerFailOverListView.Items.Count
                            Dim primaryList(listCount - 1) As String
                            Dim backupList(listCount - 1) As String

                            For i As Integer = 0 To listCount - 1
                                primaryList(i) = OPCServerFailOverListView.Items(i).Primary
                                backupList(i) = OPCServerFailOverListView.Items(i).Backup
                            Next i
                            tProp.PropValue = New Object() {primaryList, backupList}
                            Return tProp

                        Case ClassProperty.ePropInputType.AlarmGroups
                            ' A missing list view is treated as zero rows, so the result is a
                            ' zero-length array rather than Nothing. The same pattern repeats for
                            ' alarm nodes, OPC AE attributes, LDC nodes and the secondary-tag
                            ' lists below.
                            Dim count As Integer = 0
                            If (Not (AlarmGroupListView Is Nothing)) Then
                                count = AlarmGroupListView.Items.Count
                            End If
                            Dim nodes(count - 1) As String
                            If Not (AlarmGroupListView Is Nothing) Then
                                If (count > 0) Then
                                    For i As Integer = 0 To count - 1
                                        nodes(i) = AlarmGroupListView.Items(i).AlarmGroupName
                                    Next i

                                End If
                            End If
                            tProp.PropValue = nodes
                            Return tProp

                        Case ClassProperty.ePropInputType.AlarmsNodes
                            Dim count As Integer = 0
                            If (Not (AlarmsNodesListView Is Nothing)) Then
                                count = AlarmsNodesListView.Items.Count
                            End If
                            Dim nodes(count - 1) As String
                            If Not (AlarmsNodesListView Is Nothing) Then
                                If (count > 0) Then
                                    For i As Integer = 0 To count - 1
                                        nodes(i) = AlarmsNodesListView.Items(i).AlarmNode
                                    Next i

                                End If
                            End If
                            tProp.PropValue = nodes
                            Return tProp
                        Case ClassProperty.ePropInputType.OPCAEAttributes

                            Dim count As Integer = 0
                            If (Not (OPCAEAttributesListView Is Nothing)) Then
                                count = OPCAEAttributesListView.Items.Count
                            End If
                            Dim atts(count - 1) As String
                            If Not (OPCAEAttributesListView Is Nothing) Then
                                If (count > 0) Then
                                    For i As Integer = 0 To count - 1
                                        atts(i) = OPCAEAttributesListView.Items(i).OPCAEAttribute
                                    Next i

                                End If
                            End If
                            tProp.PropValue = atts
                            Return tProp

                        Case ClassProperty.ePropInputType.LDCNodeList
                            Dim count As Integer = 0
                            If (Not (LDCNodesListView Is Nothing)) Then
                                count = LDCNodesListView.Items.Count
                            End If
                            Dim nodes(count - 1) As String
                            If Not (LDCNodesListView Is Nothing) Then
                                If (count > 0) Then
                                    For i As Integer = 0 To count - 1
                                        nodes(i) = LDCNodesListView.Items(i).LDCNode
                                    Next i

                                End If
                            End If
                            tProp.PropValue = nodes
                            Return tProp

                        Case ClassProperty.ePropInputType.PropValueTagList

                            ' The encoding depends on the enclosing PropertyForm. In the Tags
                            ' configuration each row becomes one string "FieldName _:_
                            ' TagParameterName". Otherwise the pairs are flattened, so two rows
                            ' give F0, P0, F1, P1. With no parent form found, the flattened form
                            ' is used.
                            Dim isTagList As Boolean = False
                            Dim parent As PropertyForm = FindParent(Of PropertyForm)(Me)
                            If (parent IsNot Nothing) Then
                                If parent.ConfigurationType = PropertyForm.ConfigType.Tags Then
                                    isTagList = True
                                End If
                            End If
                            Dim listCount As Integer = PropListView.Items.Count

                            If (isTagList = True) Then
                                Dim dataList(listCount - 1) As String
                                For i As Integer = 0 To listCount - 1
                                    Dim tstr As String = PropListView.Items(i).FieldName + " _:_ " + PropListView.Items(i).TagParameterName
                                    dataList(i) = tstr
                                Next i
                                tProp.PropValue = dataList
                            Else
                                Dim dataList(listCount * 2 - 1) As String
                                Dim k As Integer = 0
                                ' i walks the output array two slots at a time while k tracks the
                                ' source row, so row k lands at slots 2k and 2k+1.
                                For i As Integer = 0 To (listCount * 2 - 1) Step 2
                                    dataList(i) = PropListView.Items(k).FieldName
                                    dataList(i + 1) = PropListView.Items(k).TagParameterName
                                    k += 1
                                Next i
                                tProp.PropValue = dataList
                            End If

                            Return tProp
                        ' All five tag input types read the same secondary-tag list view and
                        ' return its tag names as a string array.
                        Case ClassProperty.ePropInputType.PrimaryTagList,
                         ClassProperty.ePropInputType.ReadOnlyPrimaryTagList,
                         ClassProperty.ePropInputType.SecondaryTag, ClassProperty.ePropInputType.PrimaryTag,
                          ClassProperty.ePropInputType.PrimaryTagSignal
                            Dim count As Integer = 0
                            If (Not (ListSecTagListView Is Nothing)) Then
                                count = ListSecTagListView.Items.Count
                            End If
                            Dim stags(count - 1) As String
                            If Not (ListSecTagListView Is Nothing) Then
                                If (count > 0) Then
                                    For i As Integer = 0 To count - 1
                                        stags(i) = ListSecTagListView.Items(i).SecTagName

                                    Next i

                                End If
                            End If
                            tProp.PropValue = stags
                            Return tProp

                        Case ClassProperty.ePropInputType.PasswordClear
                            ' The password box's clear text is stored, then the code falls through
                            ' to the final Return.
                            tProp.PropValue = tbPassword.Password
                        Case Else
                            Try
                                ' The text is converted to the property's declared type. Any
                                ' conversion exception falls into the Catch below.
                                tProp.PropValue = Convert.ChangeType(Me.tbPropValue.Text, m_Prop.PropType)
                            Catch
                                ' When the text cannot be converted, the high out-of-range limits
                                ' become Double.MaxValue and the low limits become
                                ' Double.MinValue. Any other property keeps the raw, unconverted
                                ' text instead.
                                If (m_Prop.PropName = "HiHi_OutOfRange" Or m_Prop.PropName = "Hi_OutOfRange") Then
                                    tProp.PropValue = Double.MaxValue
                                ElseIf (m_Prop.PropName = "LoLo_OutOfRange" Or m_Prop.PropName = "Lo_OutOfRange") Then
                                    tProp.PropValue = Double.MinValue
                                Else
                                    tProp.PropValue = Me.tbPropValue.Text
                                End If
                            End Try
                            Return tProp
                    End Select
            End Select
        Else
            tProp.PropValue = cbPropValue.IsChecked
        End If

        Return tProp
    End Function

#End Region

#Region "Control Events"
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnHelp.Click
        ' m_Help is copied from the property before the event is raised, so Help handlers can read
        ' the current property's help text.
        m_Help = m_Prop.PropHelp
        RaiseEvent Help(Me, e)
    End Sub

    Private Sub Value_Click(sender As Object, e As RoutedEventArgs) Handles tbPropValue.PreviewMouseDown
        ' A mouse press on the value text box is reported only for the actual-value and timestamp
        ' properties. Because this uses PreviewMouseDown, the handler runs before the text box
        ' itself handles the press.
        If (Prop.PropName = "Value_ActualValue" OrElse Prop.PropName = "Value_Timestamp") Then
            RaiseEvent ValueClick(Me, e)
        End If
    End Sub

    Private Sub btnAddAlarmGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAG.Click
        If (Not (AlarmGroupListView Is Nothing)) Then
            ' The browser gets a separate List holding the items currently shown, so the list view
            ' changes only if the dialog is accepted.
            Dim newalarmGroupBrowser As New AlarmGroupBrowser

            'get from alarms group  list
            Dim localAlarmGroupList As New List(Of ClassAlarmGroup)

            For Each item As ClassAlarmGroup In AlarmGroupListView.Items
                localAlarmGroupList.Add(item)
            Next

            newalarmGroupBrowser.m_LocalAlarmGroupList = localAlarmGroupList

            ' With an enclosing PropertyForm and an empty network-node box, the browser is seeded
            ' with the form's selected network node and main window before SelectNetworkNode runs.
            ' A remote SCADA host is then selected only when the form has a non-empty one.
            Dim parent As PropertyForm = FindParent(Of PropertyForm)(Me)
            If parent IsNot Nothing Then
                If newalarmGroupBrowser.ComboBoxNetworkNodes.Text = "" Then
                    newalarmGroupBrowser.ComboBoxNetworkNodes.Text = parent.m_SelectedNetworkNode
                    newalarmGroupBrowser.parentMainWindow = parent.parentMainWindow
                    newalarmGroupBrowser.SelectNetworkNode()
                    If parent.m_RemoteSCADAHostNameSelected <> "" Then
                        newalarmGroupBrowser.ComboBoxRemoteSCADANodes.Text = parent.m_RemoteSCADAHostNameSelected
                        newalarmGroupBrowser.SelectRemoteSCADANode()

                    End If
                End If
            End If

            ' On acceptance the list view is rebuilt from the browser's list. PropValue then gets
            ' the same name array that GetProp would return for AlarmGroups, and listeners are
            ' notified.
            If newalarmGroupBrowser.ShowDialog = True Then
                AlarmGroupListView.Items.Clear()
                localAlarmGroupList = newalarmGroupBrowser.m_LocalAlarmGroupList

                For Each item In localAlarmGroupList
                    AlarmGroupListView.Items.Add(item)
                Next
                Dim count As Integer = AlarmGroupListView.Items.Count
                Dim nodeList(count - 1) As String
                If (count > 0) Then
                    For i As Integer = 0 To count - 1
                        nodeList(i) = AlarmGroupListView.Items(i).AlarmGroupName
                    Next
                End If
                Prop.PropValue = nodeList

                RaiseEvent PropValueChanged(Me, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The delete button is enabled only while a row is selected.
    ''' </summary>
    Private Sub AlarmGroupSelected(ByVal sender As Object, ByVal e As EventArgs) Handles AlarmGroupListView.SelectionChanged
        If AlarmGroupListView.SelectedItem Is Nothing Then

            btnDeleteAG.IsEnabled = False

        Else
            btnDeleteAG.IsEnabled = True

        End If


    End Sub
    ''' <summary>
    ''' Removes the selected row, if any, and republishes the remaining names. Deleting the last row
    ''' leaves a zero-length array, not Nothing.
    ''' </summary>
    Private Sub DeleteAlarmGroup(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteAG.Click
        If (Not (AlarmGroupListView Is Nothing)) Then
            Dim index As Integer = AlarmGroupListView.SelectedIndex
            If (index >= 0) Then
                AlarmGroupListView.Items.RemoveAt(index)
                Dim count As Integer = AlarmGroupListView.Items.Count
                Dim nodes(count - 1) As String
                If (count > 0) Then
                    For i As Integer = 0 To count - 1

                        nodes(i) = AlarmGroupListView.Items(i).AlarmGroupName
                    Next i

                End If
                Prop.PropValue = nodes
                RaiseEvent PropValueChanged(Me, e)
            End If
        End If

    End Sub

    Private Sub btnAddAlarmNode_Click(sender As Object, e As RoutedEventArgs) Handles btnAddNode.Click
        ' The browser is chosen by the parent form's configuration type. Options uses a
        ' NetworkNodesBrowser built with False, and every other type uses an AlarmNodesBrowser.
        ' Both paths hand over a copy of the current rows and, on acceptance, rebuild the view and
        ' PropValue from the returned list.
        Dim parent As PropertyForm = FindParent(Of PropertyForm)(Me)
        Dim localAlarmNodeList As New List(Of ClassAlarmNode)
        Select Case parent.ConfigurationType
            Case PropertyForm.ConfigType.Options
                If (Not (AlarmsNodesListView Is Nothing)) Then
                    ' Rows are copied into the local list before the dialog opens, so the list
                    ' view itself changes only if the dialog is accepted.
                    Dim newNodesBrowser As New NetworkNodesBrowser(False)

                    'get from alarms node list
                    For Each item As ClassAlarmNode In AlarmsNodesListView.Items
                        localAlarmNodeList.Add(item)
                    Next

                    newNodesBrowser.m_LocalAlarmNodeList = localAlarmNodeList
                    If (newNodesBrowser.ShowDialog = True) Then
                        AlarmsNodesListView.Items.Clear()
                        localAlarmNodeList = newNodesBrowser.m_LocalAlarmNodeList
                        For Each item In localAlarmNodeList
                            AlarmsNodesListView.Items.Add(item)
                        Next
                        ' The node array is rebuilt from the refreshed view so PropValue matches
                        ' what GetProp returns for AlarmsNodes.
                        Dim count As Integer = AlarmsNodesListView.Items.Count
                        Dim nodeList(count - 1) As String
                        If (count > 0) Then
                            For i As Integer = 0 To count - 1
                                nodeList(i) = AlarmsNodesListView.Items(i).AlarmNode
                            Next
                        End If
                        Prop.PropValue = nodeList
                        RaiseEvent PropValueChanged(Me, e)
                    End If

                End If
            Case Else
                If (Not (AlarmsNodesListView Is Nothing)) Then
                    Dim newAlarmNodeBrowser As New AlarmNodesBrowser

                    'get from alarms node list
                    For Each item As ClassAlarmNode In AlarmsNodesListView.Items
                        localAlarmNodeList.Add(item)
                    Next

                    newAlarmNodeBrowser.m_LocalAlarmNodeList = localAlarmNodeList
                    If (newAlarmNodeBrowser.ShowDialog = True) Then
                        AlarmsNodesListView.Items.Clear()
                        localAlarmNodeList = newAlarmNodeBrowser.m_LocalAlarmNodeList
                        For Each item In localAlarmNodeList
                            AlarmsNodesListView.Items.Add(item)
                        Next
                        Dim count As Integer = AlarmsNodesListView.Items.Count
                        Dim nodeList(count - 1) As String
                        If (count > 0) Then
                            For i As Integer = 0 To count - 1
                                nodeList(i) = AlarmsNodesListView.Items(i).AlarmNode
                            Next
                        End If
                        Prop.PropValue = nodeList
                        RaiseEvent PropValueChanged(Me, e)
                    End If

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Both delete buttons follow the selection, so Delete All also stays disabled until some row
    ''' is selected.
    ''' </summary>
    Private Sub AlarmNodeSelected(ByVal sender As Object, ByVal e As EventArgs) Handles AlarmsNodesListView.SelectionChanged
        If AlarmsNodesListView.SelectedItem Is Nothing Then
            btnDeleteNode.IsEnabled = False
            btnDeleteAllNodes.IsEnabled = False
        Else
            btnDeleteNode.IsEnabled = True
            btnDeleteAllNodes.IsEnabled = True
        End If

    End Sub
    ''' <summary>
    ''' Removes the selected node, then republishes the remaining node names; no selection (index
    ''' -1) changes nothing and raises no event.
    ''' </summary>
    Private Sub DeleteAlarmNode(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteNode.Click
        If (Not (AlarmsNodesListView Is Nothing)) Then
            Dim index As Integer = AlarmsNodesListView.SelectedIndex
            If (index >= 0) Then
                AlarmsNodesListView.Items.RemoveAt(index)
                Dim count As Integer = AlarmsNodesListView.Items.Count
                Dim nodes(count - 1) As String
                If (count > 0) Then
                    For i As Integer = 0 To count - 1

                        nodes(i) = AlarmsNodesListView.Items(i).AlarmNode

                    Next i

                End If
                Prop.PropValue = nodes
                RaiseEvent PropValueChanged(Me, e)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Clearing every node sets PropValue to Nothing, while GetProp on the emptied view would
    ''' return a zero-length array.
    ''' </summary>
    Private Sub DeleteAllNodes(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteAllNodes.Click
        If (Not (AlarmsNodesListView Is Nothing)) Then
            AlarmsNodesListView.Items.Clear()
            Prop.PropValue = Nothing

            RaiseEvent PropValueChanged(Me, e)

        End If

    End Sub
#End Region

End Class
