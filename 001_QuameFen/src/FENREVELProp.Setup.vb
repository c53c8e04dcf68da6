' Fills one property-editor row, a WPF control, from the property object in m_Prop: it decides
' which editor is shown (check box, combo box, date or time picker, text box, password box, button
' or one of several list views) and loads the value into it. Control first sets the description,
' help button and units, then makes a choice by the value's .NET type, then a second choice by the
' property's input type that can hide, relabel or refill what the first chose. Setup can run again
' on the same row, since it clears each list before filling it and removes each handler before
' adding it. Fields such as tbIsLarge and the column count of DBFieldsGridView carry over from one
' call to the next and shape later calls.
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Linq
Imports QuameFen.CtrlOPCTagListTreeView
Imports System.Windows.Media

Partial Public Class FENREVELProp
    Inherits System.Windows.Controls.Control

#Region "Property Form Parameters"
    '*************************************
    'Control Setup (Form Setup)
    '*************************************
    Private Sub Setup()
        ' Setup fills every editor of the row from m_Prop. The first Select Case picks the editor
        ' by the value's .NET type, and the second by PropInputType, so the second can override
        ' what the first set. Change events stay off until the end of Setup, so filling the
        ' controls here is not taken as an edit. The Exit Sub paths in the Enumerable case turn
        ' them back on before they return.
        m_EnableChangedEvent = False
        lblPropDescription.Content = m_Prop.PropDescription
        ' VB's = on strings treats Nothing the same as "", so a property with no help text at all
        ' also hides the help button.
        If m_Prop.PropHelp = "" Then
            btnHelp.Visibility = Windows.Visibility.Hidden
        Else
            btnHelp.Visibility = Windows.Visibility.Visible
        End If
        ' The same rule holds for units: Nothing or "" hides the label, and any other text is
        ' shown exactly as stored.
        If m_Prop.PropUnits <> "" Then
            lblUnits.Visibility = Windows.Visibility.Visible
            lblUnits.Content = m_Prop.PropUnits
        Else
            lblUnits.Visibility = Windows.Visibility.Hidden
        End If
        ' Inside a horizontal stack, the row's position relative to its visual parent sets the
        ' first column's minimum width. A row whose origin lies at X = 240, which is more than 100
        ' to the right of the parent's origin, gets Col1.MinWidth 10, while a row at X = 0 keeps
        ' the width it had.
        If m_AddedToHorizonalStack Then
            Dim parentElement As UIElement = TryCast(VisualTreeHelper.GetParent(Me), UIElement)
            Dim relPoint = Me.TranslatePoint(New Point(0, 0), parentElement)
            If relPoint.X > 100 Then
                Col1.MinWidth = 10
            End If
        End If
        ' System-status forms set Col1.MinWidth to 10 here as well; the two progress-bar input
        ' types further down raise it to 100 again.
        If Me.ConfigurationType = PropertyForm.ConfigType.SystemStatus Then
            Col1.MinWidth = 10
        End If
        If m_Prop.PropName = "TagName" Or m_Prop.PropName = "Name" Then
            ' Setup attaches this handler before the input-type cases write tbPropValue.Text, so
            ' that first fill already raises TagNameChanged. Each call to Setup removes any earlier
            ' copy of the handler before adding it.
            RemoveHandler tbPropValue.TextChanged, AddressOf TagNameChanged
            AddHandler tbPropValue.TextChanged, AddressOf TagNameChanged
        End If
        Dim enums() As String
        ' Select Case compares the Type objects themselves, so only an exact type match picks a
        ' case; any other type, a nullable DateTime included, goes to Case Else.
        Select Case m_Prop.PropType
            Case GetType(System.Boolean)
                cbPropValue.Visibility = Windows.Visibility.Visible
                tbPropValue.Visibility = Windows.Visibility.Hidden
                cmbEnum.Visibility = Windows.Visibility.Hidden
                ' The value may be stored as a real Boolean or as a number. A numeric value,
                ' including numeric text such as "2", is checked when it is greater than zero, so
                ' 2 gives checked and 0 or -1 give unchecked. Any other value leaves the check box
                ' as it was. A Nothing value makes GetType throw.
                If m_Prop.PropValue.GetType = GetType(Boolean) Then
                    cbPropValue.IsChecked = m_Prop.PropValue
                Else
                    If IsNumeric(m_Prop.PropValue) Then
                        If m_Prop.PropValue > 0 Then
                            cbPropValue.IsChecked = True
                        Else
                            cbPropValue.IsChecked = False
                        End If
                    End If
                End If
                ' Only this case sets m_PropIsBool to True; the enumerated case and the text-box
                ' paths set it to False, and the DateTime case leaves it unchanged.
                m_PropIsBool = True
            ' A PropType equal to the System.Linq.Enumerable type selects the drop-down editor;
            ' the choices themselves come from PropValue, not from that type.
            Case GetType(System.Linq.Enumerable)
                ' A property whose name contains "AlarmGroup", or is exactly "RESTWebCertWin",
                ' gets a combo box the user can type into, with AlarmGroupTextChanged on KeyUp.
                ' Removing the handler first keeps a single subscription across repeated Setup
                ' calls.
                If m_Prop.PropName.Contains("AlarmGroup") Or Prop.PropName = "RESTWebCertWin" Then
                    'Add the key up on the control
                    cmbEnum.IsEditable = True
                    cmbEnum.IsReadOnly = False
                    RemoveHandler cmbEnum.KeyUp, AddressOf AlarmGroupTextChanged
                    AddHandler cmbEnum.KeyUp, AddressOf AlarmGroupTextChanged
                End If
                ' The list is rebuilt from scratch on every call. The other editors are hidden and
                ' shrunk to a width of 1, because a Hidden WPF element still takes up its space in
                ' the layout, unlike a Collapsed one.
                cmbEnum.Items.Clear()
                cmbEnum.Width = 150
                cmbEnum.Visibility = Windows.Visibility.Visible
                cbPropValue.Visibility = Windows.Visibility.Hidden
                cbPropValue.Width = 1
                tbPropValue.Visibility = Windows.Visibility.Hidden
                tbPropValue.Width = 1
                dtPropValue.Visibility = Windows.Visibility.Hidden
                dtPropValue.Width = 1
                timePropValue.Visibility = Windows.Visibility.Hidden
                timePropValue.Width = 1
                lblUnits.Visibility = Windows.Visibility.Hidden
                lblUnits.Width = Width
                ' A Nothing value leaves the combo box visible and empty, because its items were
                ' already cleared above.
                If m_Prop.PropValue Is Nothing Then
                    m_EnableChangedEvent = True
                    HasChanged = False
                    Exit Sub
                End If
                Dim t As Type
                ' PropValue is either a flat String array of choices or a single String. A single
                ' value "Auto" becomes the triplet {"0", "Auto", "1"}, which is one item that is
                ' also selected. Any other type leaves enums as Nothing and the list empty. An
                ' array whose runtime type is not a String array cannot be assigned to enums and
                ' ends in the Catch.
                Try
                    t = m_Prop.PropValue.GetType
                    If t.IsArray Then
                        enums = m_Prop.PropValue
                    Else
                        If t Is GetType(String) Then
                            enums = {"0", CStr(m_Prop.PropValue), "1"}
                        End If
                    End If
                Catch ex As Exception
                    ' The user sees the load error in a message box, and the row keeps its empty
                    ' combo box.
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error loading enum for " & m_Prop.PropName & vbCrLf & "Value: " & Prop.PropValue.ToString, "Enum Prop", MessageBoxButton.OK, MessageBoxImage.Hand)
                    m_EnableChangedEvent = True
                    HasChanged = False
                    Exit Sub
                End Try

                Dim iWidth = 0
                Dim iString As String
                cmbEnum.SelectedItem = -1
                If Not enums Is Nothing Then
                    ' enums is read in groups of three. Element i is not read here, i + 1 is the
                    ' text shown, and i + 2 is "1" for the selected choice. For {"0", "Low", "0",
                    ' "1", "High_x_Speed", "1"} the list holds "Low" and "High Speed", and "High
                    ' Speed" is selected. Every group must be complete, since the loop reads i + 1
                    ' and i + 2. If several groups are flagged "1", the last one is the selection.
                    For i = 0 To enums.Length - 1 Step 3
                        ' "_x_" becomes a space and "_y_" a hyphen, so "Pump_x_A_y_1" shows as
                        ' "Pump A-1". The selected item is set to this converted text, so the
                        ' selection matches the item that was added.
                        iString = enums(i + 1).Replace("_x_", " ").Replace("_y_", "-")
                        cmbEnum.Items.Add(iString)
                        ' iWidth keeps the widest measured choice text, and the box's minimum
                        ' width is that plus 40; a widest text of 110 gives MinWidth 150.
                        If Me.MeasureString(iString).Width > iWidth Then
                            iWidth = Me.MeasureString(iString).Width
                        End If
                        If enums(i + 2) = "1" Then
                            cmbEnum.SelectedItem = iString
                        End If
                    Next
                    cmbEnum.MinWidth = iWidth + 40
                    cmbEnum.UpdateLayout()
                End If
                m_PropIsBool = False
            ' Date values pick a picker by input type: eDatePicker shows dtPropValue in light
            ' grey, and any other input type shows timePropValue. This case leaves cmbEnum and
            ' m_PropIsBool as they were.
            Case GetType(System.DateTime)
                cbPropValue.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If Me.Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDatePicker Then
                    dtPropValue.Foreground = Brushes.LightGray
                    dtPropValue.Visibility = Windows.Visibility.Visible
                    dtPropValue.Value = m_Prop.PropValue
                Else
                    timePropValue.Visibility = Windows.Visibility.Visible
                    ' The time picker's text colour follows the parent PropertyForm's DarkTheme
                    ' flag. If no PropertyForm is found above this control, the colour stays
                    ' unchanged.
                    Dim pForm = FindParent(Of PropertyForm)(Me)
                    If pForm IsNot Nothing Then
                        If pForm.DarkTheme Then
                            timePropValue.Foreground = Brushes.White
                        Else
                            timePropValue.Foreground = Brushes.Black
                        End If
                    End If
                    ' If the time picker rejects the value, the exception is discarded, so the
                    ' picker keeps its previous value and Setup carries on.
                    Try
                        timePropValue.Value = m_Prop.PropValue
                    Catch

                    End Try
                End If

            ' Any other value type is filled here only when its input type is eNONE; every other
            ' input type is filled by the second Select Case below.
            Case Else
                Select Case m_Prop.PropInputType
                    Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eNONE
                        cbPropValue.Visibility = Windows.Visibility.Hidden
                        tbPropValue.Visibility = Windows.Visibility.Visible
                        cmbEnum.Visibility = Windows.Visibility.Hidden
                        tbPropValue.Text = m_Prop.PropValue
                        m_PropIsBool = False
                End Select
        End Select
        ' A description of exactly "HideMe" hides Grid1, but Setup still goes on to configure and
        ' fill the controls inside it.
        If m_Prop.PropDescription = "HideMe" Then
            Grid1.Visibility = Windows.Visibility.Hidden
        End If
        ' This second choice runs for every value type, so an input-type case that shows the text
        ' box or a list also applies to Boolean, enumerated and DateTime properties. For example,
        ' a Boolean property whose input type reaches Case Else ends up with the text box shown
        ' and the check box hidden.
        Select Case m_Prop.PropInputType
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eNONE
                btnBrowse.Visibility = Windows.Visibility.Hidden
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLabel
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            ' Code longer than 50000 characters switches the text box into a large mode, which
            ' tbIsLarge records across calls: no vertical scroll bar and at most 40 lines. A value
            ' of 60000 characters turns the mode on, and a later Setup with 1000 characters sets
            ' the scroll bar back to Auto. The text is emptied before each switch.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eCode
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Edit Value"
                ' PropValue must not be Nothing here, because ToString is called before the Try.
                Dim sCode As String = m_Prop.PropValue.ToString
                Try
                    If sCode.Length > 50000 Then
                        If tbIsLarge = False Then
                            tbPropValue.Text = ""
                            tbPropValue.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
                            tbPropValue.MaxLines = 40
                            tbIsLarge = True
                        End If
                        tbPropValue.Text = ""
                    Else
                        If tbIsLarge Then
                            tbPropValue.Text = ""
                            tbPropValue.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                            tbIsLarge = False
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' The whole text is written whatever its length; the large mode only changes how
                ' the box shows it.
                tbPropValue.Text = sCode
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eSavedLog
                ' The browse button appears only when the parent form's selected node is exactly
                ' "localhost" and no remote SCADA host is selected. If no PropertyForm parent is
                ' found, the button keeps its previous visibility.
                Dim oForm = FindParent(Of PropertyForm)(Me)
                If oForm IsNot Nothing Then
                    If oForm.m_SelectedNetworkNode = "localhost" And oForm.m_RemoteSCADAHostNameSelected = "" Then
                        btnBrowse.Visibility = Windows.Visibility.Visible
                    Else
                        btnBrowse.Visibility = Windows.Visibility.Hidden
                    End If
                End If
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLoadFile

                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eScriptLoadFile
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue

            ' The eleven configuration-file names below always count as local and get the browse
            ' button. For any other name the parent PropertyForm decides, using the same test as
            ' eSavedLog. With no such parent, isLocal stays False and the button is hidden.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eSaveFile
                Dim isLocal As Boolean = False
                Select Case m_Prop.PropName
                    Case "TagConfigurationFilePath" : isLocal = True
                    Case "DBConfigurationFilePath" : isLocal = True
                    Case "AlarmConfigurationFilePath" : isLocal = True
                    Case "AlarmNotificationConfigurationFilePath" : isLocal = True
                    Case "ReportConfigurationFilePath" : isLocal = True
                    Case "RecipeConfigurationFilePath" : isLocal = True
                    Case "DataRouteConfigurationFilePath" : isLocal = True
                    Case "UDPBroadcastConfigurationFilePath" : isLocal = True
                    Case "UDPReceiveConfigurationFilePath" : isLocal = True
                    Case "RemoteSCADAHostServersConfigurationFilePath" : isLocal = True
                    Case "AEOPCServersConfigurationFilePath" : isLocal = True
                    Case Else
                        Dim oForm = FindParent(Of PropertyForm)(Me)
                        If oForm IsNot Nothing Then
                            If oForm.m_SelectedNetworkNode = "localhost" And oForm.m_RemoteSCADAHostNameSelected = "" Then
                                isLocal = True
                            Else
                                btnBrowse.Visibility = Windows.Visibility.Hidden
                            End If
                        End If
                End Select
                If isLocal Then
                    btnBrowse.Visibility = Windows.Visibility.Visible
                Else
                    btnBrowse.Visibility = Windows.Visibility.Hidden
                End If
                tbPropValue.Text = m_Prop.PropValue
            ' eProgressBar turns the text box into a read-only block of up to four lines and 600
            ' wide, with a "Copy Code" button, and widens Col1 to at least 100.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eProgressBar
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
                tbPropValue.IsReadOnly = True
                tbPropValue.Height = 75
                tbPropValue.MaxLines = 4
                tbPropValue.MaxWidth = 600
                tbPropValue.TextAlignment = TextAlignment.Left
                tbPropValue.VerticalContentAlignment = VerticalAlignment.Top
                btnBrowse.Content = "Copy Code"
                btnBrowse.Background = Brushes.SteelBlue
                Col1.MinWidth = 100
            ' eProgressBar2 uses the same block but leaves it editable, and its "Save Key" button
            ' starts hidden. The value is written before ShowSaveKey is attached, so loading it
            ' does not raise that handler; only later text changes do. Removing the handler first
            ' keeps one copy.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eProgressBar2
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
                tbPropValue.Height = 75
                tbPropValue.MaxLines = 4
                tbPropValue.MaxWidth = 600
                tbPropValue.TextAlignment = TextAlignment.Left
                tbPropValue.VerticalContentAlignment = VerticalAlignment.Top
                btnBrowse.Content = "Save Key"
                btnBrowse.Background = Brushes.Firebrick
                btnBrowse.Visibility = Windows.Visibility.Hidden
                Col1.MinWidth = 100
                RemoveHandler tbPropValue.TextChanged, AddressOf ShowSaveKey
                AddHandler tbPropValue.TextChanged, AddressOf ShowSaveKey

            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eEnterFunction
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            ' eWriteValue leaves only the "Write Value" button; the description label and the text
            ' box are hidden, and no value is written.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eWriteValue
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Write Value"
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
            ' eReadOnly hides the browse button, and eReadOnlyHidden leaves its visibility as it
            ' was. Neither case writes tbPropValue.Text, so the box keeps whatever text it already
            ' had.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eReadOnly
                btnBrowse.Visibility = Windows.Visibility.Hidden
                tbPropValue.IsReadOnly = True
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eReadOnlyHidden
                tbPropValue.IsReadOnly = True
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eEnterCode
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "EDIT"
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eAssistant
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eWizard
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eRunProgram
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eSelectFolder
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            ' eList shows ListGrid with one tag-logging row for each entry in PropValue.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eList
                If PropListView IsNot Nothing Then PropListView.Items.Clear()
                ListGrid.Visibility = Windows.Visibility.Visible
                ListGrid.Width = 550

                ' DBFieldsGridView is trimmed only while it still has all 11 columns. Columns are
                ' removed from index 10 down to 5 so that each RemoveAt leaves the lower indices
                ' where they were; removing 5 first would shift 6 into 5 and take the wrong
                ' columns. Columns 0 to 4 remain. Once the count is no longer 11, a later Setup,
                ' even for eDataRoute or eTagLogging, leaves the grid as this case left it.
                If m_TemplateLoaded Then
                    If DBFieldsGridView.Columns().Count = 11 Then
                        DBFieldsGridView.Columns.RemoveAt(10)
                        DBFieldsGridView.Columns.RemoveAt(9)
                        DBFieldsGridView.Columns.RemoveAt(8)
                        DBFieldsGridView.Columns.RemoveAt(7)
                        DBFieldsGridView.Columns.RemoveAt(6)
                        DBFieldsGridView.Columns.RemoveAt(5)
                    End If
                End If
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropListView Is Nothing Then

                Else
                    Dim PropLogs() As Object = CType(m_Prop.PropValue, Object())
                    If PropLogs IsNot Nothing Then
                        If PropLogs.Length > 0 Then
                            Dim bIncreaseWidth As Boolean = False
                            Dim maxFieldString As String = ""
                            Dim maxParameterString As String = ""
                            Dim index As Integer = 0
                            ' PropValue is one flat Object array. Element 0 is read into count,
                            ' element 1 gives chunk, the number of rows, and from index 2 on come
                            ' five blocks of chunk elements each. With chunk = 2, the names sit at
                            ' 2 and 3, the String arrays at 4 and 5, and the last block at 10 and
                            ' 11, so the array needs at least 12 elements.
                            Dim count As Integer = PropLogs(0)
                            Dim chunk As Integer = PropLogs(1)

                            Dim sLine As String
                            For i = 2 To chunk + 1
                                sLine = PropLogs(i)
                                ' The longest field name and the longest first tag parameter are
                                ' found by character count, and only those two strings are
                                ' measured afterwards. An empty parameter array adds nothing to
                                ' the width.
                                If maxFieldString.Length < sLine.Length Then
                                    maxFieldString = sLine
                                End If
                                Dim TagParameter1() As String = PropLogs(i + chunk)
                                If TagParameter1.Length > 0 Then
                                    Dim tpString = TagParameter1(0)
                                    If maxParameterString.Length < tpString.Length Then
                                        maxParameterString = tpString
                                    End If
                                End If
                                ' The constructor receives the blocks in the order 0, 2, 4, 3, 1,
                                ' not in the order they are stored.
                                PropListView.Items.Add(New TagLoggingParameter(PropLogs(i), PropLogs(i + chunk * 2), PropLogs(i + chunk * 4), PropLogs(i + chunk * 3), PropLogs(i + chunk)))
                            Next

                            ' Columns only ever get wider, never narrower: the new width is the
                            ' measured text plus 40. A longest name measuring 180 against a
                            ' 150-wide column makes the column 220. The layout is refreshed only
                            ' when a column changed.
                            If Me.MeasureString(maxFieldString).Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = Me.MeasureString(maxFieldString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If Me.MeasureString(maxParameterString).Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = Me.MeasureString(maxParameterString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If bIncreaseWidth Then
                                PropListView.UpdateLayout()
                            End If
                        End If
                    End If
                End If
            ' eRecipe101 reads the same flat layout with four blocks, so it needs at least 2 + 4
            ' times chunk elements. Its rows go to RecipeListView with its own columns, and
            ' DBFieldsGridView is not trimmed.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eRecipe101
                If RecipeListView IsNot Nothing Then RecipeListView.Items.Clear()

                RecipeListGrid.Visibility = Windows.Visibility.Visible
                RecipeListGrid.Width = 550

                tbPropValue.Visibility = Windows.Visibility.Hidden

                If RecipeListView Is Nothing Then

                Else
                    Dim PropLogs() As Object = CType(m_Prop.PropValue, Object())
                    If PropLogs IsNot Nothing Then
                        If PropLogs.Length > 0 Then
                            Dim bIncreaseWidth As Boolean = False
                            Dim maxFieldString As String = ""
                            Dim maxParameterString As String = ""
                            Dim index As Integer = 0
                            Dim count As Integer = PropLogs(0)
                            Dim chunk As Integer = PropLogs(1)

                            Dim sLine As String
                            For i = 2 To chunk + 1
                                sLine = PropLogs(i)
                                If maxFieldString.Length < sLine.Length Then
                                    maxFieldString = sLine
                                End If
                                Dim TagParameter1() As String = PropLogs(i + chunk)
                                If TagParameter1.Length > 0 Then
                                    Dim tpString = TagParameter1(0)
                                    If maxParameterString.Length < tpString.Length Then
                                        maxParameterString = tpString
                                    End If
                                End If
                                ' Here the blocks are passed in the order 0, 2, 3, 1.
                                RecipeListView.Items.Add(New TagLoggingParameter(PropLogs(i), PropLogs(i + chunk * 2), PropLogs(i + chunk * 3), PropLogs(i + chunk)))
                            Next

                            If Me.MeasureString(maxFieldString).Width + 40 > LvRecipeColFieldName.Width Then
                                LvRecipeColFieldName.Width = Me.MeasureString(maxFieldString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If Me.MeasureString(maxParameterString).Width + 40 > LvRecipeColTagParmater.Width Then
                                LvRecipeColTagParmater.Width = Me.MeasureString(maxParameterString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If bIncreaseWidth Then
                                RecipeListView.UpdateLayout()
                            End If
                        End If
                    End If
                End If
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDataRoute
                If PropListView IsNot Nothing Then PropListView.Items.Clear()

                ListGrid.Visibility = Windows.Visibility.Visible
                ListGrid.Width = 550

                ' eDataRoute keeps the other half of the template: removing indices 4 down to 0
                ' leaves the six columns that were at 5 to 10. As with eList, this happens only
                ' while the grid has 11 columns, so whichever list case runs first after the
                ' template loads fixes the columns.
                If m_TemplateLoaded Then
                    If DBFieldsGridView.Columns().Count = 11 Then
                        DBFieldsGridView.Columns.RemoveAt(4)
                        DBFieldsGridView.Columns.RemoveAt(3)
                        DBFieldsGridView.Columns.RemoveAt(2)
                        DBFieldsGridView.Columns.RemoveAt(1)
                        DBFieldsGridView.Columns.RemoveAt(0)
                    End If
                End If
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropListView Is Nothing Then

                Else
                    Dim PropLogs() As Object = CType(m_Prop.PropValue, Object())
                    If PropLogs IsNot Nothing Then
                        If PropLogs.Length > 0 Then
                            Dim bIncreaseWidth As Boolean = False
                            Dim maxFieldString As String = ""
                            Dim maxParameterString As String = ""
                            Dim index As Integer = 0
                            Dim count As Integer = PropLogs(0)
                            ' Data-route rows use six blocks: a name, a flag converted with CBool,
                            ' a parameter name, two further values, and a number converted with
                            ' CDbl. With chunk = 1 the row reads indices 2 to 7. The parameter
                            ' column is sized from block 2, which is a plain string here rather
                            ' than the first item of an array.
                            Dim chunk As Integer = PropLogs(1)

                            Dim sLine As String
                            For i = 2 To chunk + 1
                                sLine = PropLogs(i)
                                If maxFieldString.Length < sLine.Length Then
                                    maxFieldString = sLine
                                End If
                                Dim sParamName As String = PropLogs(i + chunk * 2)
                                If maxParameterString.Length < sParamName.Length Then
                                    maxParameterString = sParamName
                                End If
                                PropListView.Items.Add(New DataRouteTag(PropLogs(i), CBool(PropLogs(i + chunk)), PropLogs(i + chunk * 2), PropLogs(i + chunk * 3), PropLogs(i + chunk * 4), CDbl(PropLogs(i + chunk * 5))))
                            Next

                            If Me.MeasureString(maxFieldString).Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = Me.MeasureString(maxFieldString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If Me.MeasureString(maxParameterString).Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = Me.MeasureString(maxParameterString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If bIncreaseWidth Then
                                PropListView.UpdateLayout()
                            End If
                        End If
                    End If
                End If
            ' eDistributeServer expects PropValue to be exactly two elements: a String array of
            ' tags and a String array of parameters, matched by index. Row i is built from tags(i)
            ' and params(i), so params needs at least as many entries as tags. Any other length
            ' shows an empty list.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDistributeServer
                If OPCServerFailOverListView IsNot Nothing Then OPCServerFailOverListView.Items.Clear()
                OPCServerFailOverGrid.Visibility = Windows.Visibility.Visible
                OPCServerFailOverGrid.Width = 550
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If OPCServerFailOverListView IsNot Nothing Then
                    Dim PropLogs() As Object = CType(m_Prop.PropValue, Object())
                    If PropLogs IsNot Nothing Then
                        If PropLogs.Length = 2 Then
                            Dim tags() As String = PropLogs(0)
                            Dim params() As String = PropLogs(1)
                            For i = 0 To tags.Length - 1
                                OPCServerFailOverListView.Items.Add(New OPCServerFailOver(tags(i), params(i)))
                            Next
                        End If
                    End If
                End If
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eTagLogging
                If PropListView IsNot Nothing Then PropListView.Items.Clear()

                ListGrid.Visibility = Windows.Visibility.Visible
                ListGrid.Width = 550

                Dim bTagLogging As Boolean = False
                ' eTagLogging removes every column except the ones at original indices 0 and 3,
                ' again from the highest index down, so the column that was at 3 ends up at
                ' position 1.
                If m_TemplateLoaded Then
                    If DBFieldsGridView.Columns().Count = 11 Then
                        DBFieldsGridView.Columns.RemoveAt(10)
                        DBFieldsGridView.Columns.RemoveAt(9)
                        DBFieldsGridView.Columns.RemoveAt(8)
                        DBFieldsGridView.Columns.RemoveAt(7)
                        DBFieldsGridView.Columns.RemoveAt(6)
                        DBFieldsGridView.Columns.RemoveAt(5)
                        DBFieldsGridView.Columns.RemoveAt(4)
                        DBFieldsGridView.Columns.RemoveAt(2)
                        DBFieldsGridView.Columns.RemoveAt(1)
                    End If
                    ' The column headers follow the parent form's configuration type, and only
                    ' Tags forms switch to the " _:_ " pair format below. Headers and bTagLogging
                    ' are set only when a template is loaded, so without a template the rows are
                    ' read as plain pairs. Options forms also fix the grid at 370 high, with a 30
                    ' header row and a 300 list row.
                    Dim pForm = FindParent(Of PropertyForm)(Me)
                    If pForm IsNot Nothing Then
                        If pForm.ConfigurationType = PropertyForm.ConfigType.Tags Then
                            LvDBColTagParmater.Header = "Tag"
                            LvDBColFieldName.Header = "Key"
                            bTagLogging = True
                        ElseIf pForm.ConfigurationType = PropertyForm.ConfigType.Drivers Then
                            LvDBColTagParmater.Header = "Id"
                            LvDBColFieldName.Header = "Tag"
                        ElseIf pForm.ConfigurationType = PropertyForm.ConfigType.Options Then
                            LvDBColTagParmater.Header = "Topic"
                            LvDBColFieldName.Header = "Tag"
                            rowHeaderDBTags.Height = New GridLength(30)
                            ListGrid.Height = 370
                            rowForTagList.Height = New GridLength(300)
                        Else
                            LvDBColTagParmater.Header = "Tag Alias to Log "
                            LvDBColFieldName.Header = "Tag Parameter "
                        End If
                    End If
                End If

                Dim PropLogs() As Object = CType(m_Prop.PropValue, Object())
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropListView IsNot Nothing Then
                    If PropLogs IsNot Nothing Then
                        If PropLogs.Length > 0 Then
                            Dim bIncreaseWidth As Boolean = False
                            Dim maxFieldString As String = ""
                            Dim maxParameterString As String = ""
                            Dim iMax = PropLogs.Length - 1
                            ' In Tags forms each element is a single string "key _:_ tag", split
                            ' on the separator together with its surrounding spaces, so "Motor1
                            ' _:_ Tank.Level" gives key "Motor1" and tag "Tank.Level". An element
                            ' that does not split into exactly two parts, for example one with no
                            ' separator or with two, is skipped. CopyTo needs every element to be
                            ' a String.
                            If bTagLogging Then
                                Dim params(iMax) As String
                                PropLogs.CopyTo(params, 0)
                                For i = 0 To iMax
                                    Dim theParams() As String = params(i).Split(New String() {" _:_ "}, StringSplitOptions.None)
                                    If theParams.Length = 2 Then
                                        If maxFieldString.Length < theParams(0).Length Then maxFieldString = theParams(0)
                                        If maxParameterString.Length < theParams(1).Length Then maxParameterString = theParams(1)
                                        PropListView.Items.Add(New TagLoggingParameter(theParams(0), theParams(1)))
                                    End If

                                Next
                            Else
                                ' Otherwise the elements come in pairs, field then parameter, so
                                ' {"A", "B", "C", "D"} gives rows (A, B) and (C, D). The count
                                ' must be even, because each step reads i + 1.
                                For i = 0 To iMax Step 2
                                    If maxFieldString.Length < PropLogs(i).Length Then maxFieldString = PropLogs(i)
                                    If maxParameterString.Length < PropLogs(i + 1).Length Then maxParameterString = PropLogs(i + 1)
                                    PropListView.Items.Add(New TagLoggingParameter(PropLogs(i), PropLogs(i + 1)))
                                Next
                            End If
                            If Me.MeasureString(maxFieldString).Width + 40 > LvDBColFieldName.Width Then
                                LvDBColFieldName.Width = Me.MeasureString(maxFieldString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If Me.MeasureString(maxParameterString).Width + 40 > LvDBColTagParmater.Width Then
                                LvDBColTagParmater.Width = Me.MeasureString(maxParameterString).Width + 40
                                bIncreaseWidth = True
                            End If
                            If bIncreaseWidth Then
                                PropListView.UpdateLayout()
                            End If
                        End If
                    End If
                End If
            ' eAlarmNodes shows one row for each string in a String array PropValue. The column
            ' header changes only for the names "RemoteServicesToAck" and "BrowseNetworkNodes" and
            ' otherwise keeps its current text.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eAlarmNodes
                If AlarmsNodesListView IsNot Nothing Then AlarmsNodesListView.Items.Clear()

                ListAlarmNodesGrid.Visibility = Windows.Visibility.Visible
                ListAlarmNodesGrid.Width = 400

                If m_Prop.PropName = "RemoteServicesToAck" Then
                    lvColNodeName.Header = "Redundant Remote Services to Ack Alarms"
                End If
                If m_Prop.PropName = "BrowseNetworkNodes" Then
                    lvColNodeName.Header = "Network Nodes"
                End If
                Dim PropVals() As String = CType(m_Prop.PropValue, String())
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropVals IsNot Nothing Then
                    If PropVals.Length > 0 Then
                        For i = 0 To PropVals.Length - 1
                            AlarmsNodesListView.Items.Add(New ClassAlarmNode(PropVals(i)))
                        Next
                    End If
                End If
            ' eLDCNodes works the same way, with one ClassLDCNode per string and no header change.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLDCNodes
                If LDCNodesListView IsNot Nothing Then LDCNodesListView.Items.Clear()

                ListLDCNodesGrid.Visibility = Windows.Visibility.Visible
                ListLDCNodesGrid.Width = 400

                Dim PropVals() As String = CType(m_Prop.PropValue, String())
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropVals IsNot Nothing Then
                    If PropVals.Length > 0 Then
                        For i = 0 To PropVals.Length - 1
                            LDCNodesListView.Items.Add(New ClassLDCNode(PropVals(i)))
                        Next
                    End If
                End If
            ' eAlarmGroupList takes its column header from the property's description and adds one
            ' row for each string.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eAlarmGroupList
                If AlarmGroupListView IsNot Nothing Then AlarmGroupListView.Items.Clear()

                ListAlarmGroupGrid.Visibility = Windows.Visibility.Visible
                ListAlarmGroupGrid.Width = 400

                tbPropValue.Visibility = Windows.Visibility.Hidden
                lvColAlarmGroupName.Header = m_Prop.PropDescription
                If AlarmGroupListView IsNot Nothing Then AlarmGroupListView.Items.Clear()
                Dim PropVals() As String = CType(m_Prop.PropValue, String())
                If PropVals IsNot Nothing Then
                    If PropVals.Length > 0 Then
                        For i = 0 To PropVals.Length - 1
                            AlarmGroupListView.Items.Add(New ClassAlarmGroup(PropVals(i)))
                        Next
                    End If
                End If
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ePing
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Test"
            ' eLCStart and the six cases after it share one layout: the description and text box
            ' are hidden, and a 100 by 50 button shows a two-line caption split by CR LF.
            ' eLCStart's button is Firebrick, and the other six are SteelBlue.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLCStart
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.Firebrick
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Activate" & Chr(13) & Chr(10) & "Demo"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eResetStats
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Reset" & Chr(13) & Chr(10) & "Stats"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eActivateElectronic
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Electronic" & Chr(13) & Chr(10) & "Activation"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eActivateManual
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Manual" & Chr(13) & Chr(10) & "Activation"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUpdateMaint
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Update" & Chr(13) & Chr(10) & "Maintenance"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUpdateMoveLicense
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Move - Kill" & Chr(13) & Chr(10) & "License"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUpdateVersion
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Width = 100
                btnBrowse.Height = 50
                btnBrowse.Background = Brushes.SteelBlue
                btnBrowse.HorizontalContentAlignment = HorizontalAlignment.Center
                btnBrowse.Content = "Update" & Chr(13) & Chr(10) & "Version"
            ' Both input types hide the text box and the browse button, so the caption set here is
            ' on a hidden button.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ePickOne, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eSelectUnits
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Hidden
                btnBrowse.Content = "No longer supported"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eTestEmail
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Test"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eTestSMS
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Test"
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eValidateConfig
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Validate"
            ' The value goes into the password box through CStr, and the plain text box is hidden.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ePasswordProtect
                tbPropValue.Visibility = Windows.Visibility.Hidden
                tbPassword.Visibility = Windows.Visibility.Visible
                tbPassword.Password = CStr(m_Prop.PropValue)
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eKeyFormatted
                tbPropValue.Text = m_Prop.PropValue
                btnBrowse.Visibility = Windows.Visibility.Visible
            ' eEnableAll and eDisableAll show only a coloured button, green for enabling and
            ' Firebrick for disabling, and write no value.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eEnableAll
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Enable All"
                btnBrowse.Background = Brushes.Green
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDisableAll
                tbPropValue.Visibility = Windows.Visibility.Hidden
                btnBrowse.Visibility = Windows.Visibility.Visible
                btnBrowse.Content = "Disable All"
                btnBrowse.Background = Brushes.Firebrick
            ' These five input types share ListSecTagGrid. The header comes from the description,
            ' and each element of the Object array becomes one row after CStr.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eSecurityTagsList, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eTagsToDisable, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eAlarmsToDisable, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDisableLoggingList, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eEnableLoggingList
                If ListSecTagListView IsNot Nothing Then ListSecTagListView.Items.Clear()

                ListSecTagGrid.Visibility = Windows.Visibility.Visible
                ListSecTagGrid.Width = 400

                Dim PropVals() As Object = CType(m_Prop.PropValue, Object())
                tbPropValue.Visibility = Windows.Visibility.Hidden
                lvColListSecTagName.Header = m_Prop.PropDescription
                If PropVals IsNot Nothing Then
                    If ListSecTagListView IsNot Nothing Then
                        If PropVals.Length > 0 Then
                            For i = 0 To PropVals.Length - 1
                                ListSecTagListView.Items.Add(New ClassSecTag(CStr(PropVals(i))))
                            Next
                        End If
                    End If
                End If
            ' eNotes shows the value as read-only wrapped text with no visible border. Height NaN
            ' lets WPF size the box to its content. The text is OrangeRed only for the name
            ' "UpdateStatus" and LightSkyBlue otherwise.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eNotes
                lblPropDescription.Visibility = Windows.Visibility.Hidden
                tbPropValue.IsReadOnly = True
                tbPropValue.HorizontalContentAlignment = HorizontalAlignment.Left
                tbPropValue.VerticalContentAlignment = VerticalAlignment.Top
                tbPropValue.Text = m_Prop.PropValue
                tbPropValue.BorderBrush = Brushes.Transparent
                tbPropValue.AcceptsReturn = True
                tbPropValue.TextWrapping = TextWrapping.Wrap
                tbPropValue.Height = Double.NaN
                If m_Prop.PropName = "UpdateStatus" Then
                    tbPropValue.Foreground = Brushes.OrangeRed
                Else
                    tbPropValue.Foreground = Brushes.LightSkyBlue
                End If
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDescritive
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDescritive2
                btnBrowse.Visibility = Windows.Visibility.Visible
                tbPropValue.Text = m_Prop.PropValue
            ' Each element of the Object array becomes one attribute row after CStr.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eOPCAEAttributeList
                If OPCAEAttributesListView IsNot Nothing Then OPCAEAttributesListView.Items.Clear()

                ListOPCAEAttrb.Visibility = Windows.Visibility.Visible
                ListOPCAEAttrb.Width = 400

                Dim PropVals() As Object = CType(m_Prop.PropValue, Object())
                tbPropValue.Visibility = Windows.Visibility.Hidden
                If PropVals IsNot Nothing Then
                    If PropVals.Length > 0 Then
                        For i = 0 To PropVals.Length - 1
                            OPCAEAttributesListView.Items.Add(New ClassOPCAEAtribute(CStr(PropVals(i))))
                        Next
                    End If
                End If
            ' eUDPBroadcastList expects element 0 to be a String array of addresses and element 1
            ' an Integer array of ports, matched by index; host "hostA" with port 5000 becomes the
            ' row "hostA_5000". DirectCast needs exactly those array types, and there must be at
            ' least as many ports as addresses.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUDPBroadcastList
                If UDPBroadcastListView IsNot Nothing Then UDPBroadcastListView.Items.Clear()

                ListUDPClientIPGrid.Visibility = Windows.Visibility.Visible
                ListUDPClientIPGrid.Width = 400

                tbPropValue.Visibility = Windows.Visibility.Hidden
                Dim PropVals() As Object = CType(m_Prop.PropValue, Object())
                If PropVals IsNot Nothing Then
                    UDPBroadcastListView.Items.Clear()
                    If PropVals.Length > 0 Then
                        Dim IPAddy() As String = DirectCast(PropVals(0), String())
                        Dim port() As Integer = DirectCast(PropVals(1), Integer())
                        For i = 0 To IPAddy.Length - 1
                            UDPBroadcastListView.Items.Add(New ClassUDPBroadcastList(IPAddy(i) & "_" & port(i)))
                        Next
                    End If
                End If
            ' eUDPReceiveList expects an Integer array and adds one row per port number.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUDPReceiveList
                If UDPReceiveListView IsNot Nothing Then UDPReceiveListView.Items.Clear()

                ListUDPReveivePortNumbersGrid.Visibility = Windows.Visibility.Visible
                ListUDPReveivePortNumbersGrid.Width = 400

                tbPropValue.Visibility = Windows.Visibility.Hidden
                Dim PropVals() As Integer = CType(m_Prop.PropValue, Integer())
                If PropVals IsNot Nothing Then
                    UDPReceiveListView.Items.Clear()
                    If PropVals.Length > 0 Then
                        For i = 0 To PropVals.Length - 1
                            UDPReceiveListView.Items.Add(New ClassUDPReceiveList(PropVals(i)))
                        Next
                    End If
                End If
            ' The input types listed here do nothing in this Select Case, which keeps them out of
            ' Case Else; their editors stay as the first Select Case, or an earlier call, left
            ' them.
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eDatePicker
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eTimePicker
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eFunction
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eRemoteScadaHostServerNodes
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLicenseInfo
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eLicenseStatus
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eUpdateStatus
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eWarning
            Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.eHyperlink
            ' Any input type not listed falls back to the text box: the check box and combo box
            ' are hidden and the value is written as text, which replaces a Boolean or enumerated
            ' editor set up by the first Select Case.
            Case Else
                cbPropValue.Visibility = Windows.Visibility.Hidden
                tbPropValue.Visibility = Windows.Visibility.Visible
                cmbEnum.Visibility = Windows.Visibility.Hidden
                tbPropValue.Text = m_Prop.PropValue
                m_PropIsBool = False
        End Select
        ' m_RefreshMe is reset only when Setup runs to the end. HasChanged = False makes the
        ' values just loaded count as unchanged.
        m_RefreshMe = False
        m_EnableChangedEvent = True
        HasChanged = False
    End Sub

#End Region


End Class
