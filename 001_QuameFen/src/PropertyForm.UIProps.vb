' Builds the property editor's controls at run time from the loaded list of ClassProperty entries,
' binds them, and tracks edits. SetUpUIProps walks m_Props once. Marker entries become tabs, and
' every other entry becomes a FENREVELProp control. Each control is wired to the form's handlers,
' placed in a tab, a half-width row or GridProps, and recorded in m_controls. Entries with a
' binding name are then handed to SetBindings, which finds each control in m_controls by name, so
' binding must run after the build. PropValueChanged reacts to later edits by enabling toolbar
' buttons once loading has finished.
#Region "Imports"
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FENREVEL_DriverLibrary
#End Region

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Objects"
    ''' <summary>
    ''' Created afresh by every SetUpUIProps call; it is placed on screen only if at least one tab
    ''' was closed by a "&lt;/TAB&gt;" entry, otherwise a plain scroll viewer is used in its place.
    ''' </summary>
    Private m_MyTab As TabControl
    ''' <summary>
    ''' Assigned each time a tab's opening marker is read, so once the build finishes it holds the
    ''' last tab opened.
    ''' </summary>
    Private m_LastTabSelected As TabItem

#End Region

#Region "Setup UI"
    ''' <summary>
    ''' Builds the form from m_Props in list order. A PropName containing "&lt;TAB&gt;" opens a tab
    ''' and one containing "&lt;/TAB&gt;" closes it. Every other entry becomes a FENREVELProp
    ''' control. Nothing is built when m_Props is Nothing.
    ''' </summary>
    Private Sub SetUpUIProps()
        ' Reset on each build and keyed by PropName; SetBindings reads controls back from here, so
        ' a name that occurs twice keeps only its first control in the dictionary.
        m_controls = New Dictionary(Of String, FENREVELProp)
        ' Collects, keyed by PropName, only the non-marker entries whose PropBinding is non-empty;
        ' it is handed to SetBindings after the loop.
        Dim BindingProps As New Hashtable
        ' myRow and bHalfWidthRow carry an open half-width row from one loop pass to the next; see
        ' the "-->" handling further down.
        Dim myRow As New StackPanel
        Dim bHalfWidthRow As Boolean = False
        m_MyTab = New TabControl()
        Dim bDoTabs As Boolean = (ConfigurationType = ConfigType.Options Or ConfigurationType = ConfigType.Security Or ConfigurationType = ConfigType.SystemStatus)
        AddHandler m_MyTab.SelectionChanged, AddressOf TabSelectionChanged
        ''List of properties has been loaded so start setting up UI
        If Not m_Props Is Nothing Then
            Dim MyTabStackPanel As StackPanel
            Dim TabItem As TabItem
            ' For these types a container panel exists from the start, so controls read before any
            ' tab marker still stack in one panel that later goes into the fallback scroll viewer.
            ' For the remaining types MyTabStackPanel stays Nothing until a "<TAB>" entry, and
            ' controls go straight into GridProps.
            If ConfigurationType = ConfigType.Drivers Or ConfigurationType = ConfigType.Reports Or
                ConfigurationType = ConfigType.AlarmAndEvents Or ConfigurationType = ConfigType.LiveDataCloud Or
                ConfigurationType = ConfigType.UDPBraodcast Or ConfigurationType = ConfigType.UDPReceive Or
                ConfigurationType = ConfigType.Options Or ConfigurationType = ConfigType.Users Or ConfigurationType = ConfigType.License Or
                ConfigurationType = ConfigType.ContainerHostLicense Then
                MyTabStackPanel = New StackPanel
            End If

            ' Opens the search row to 32 for these types only; for other types its height is left
            ' as it already is.
            If ConfigurationType = ConfigType.Tags Or ConfigurationType = ConfigType.AlarmLogging Or
               ConfigurationType = ConfigType.AlarmNotification Or ConfigurationType = ConfigType.DataRoute Or ConfigurationType = ConfigType.DataLogging Or
               ConfigurationType = ConfigType.Drivers Or ConfigurationType = ConfigType.LiveDataCloud Or ConfigurationType = ConfigType.Recipe Or
               ConfigurationType = ConfigType.Reports Or ConfigurationType = ConfigType.Security Or ConfigurationType = ConfigType.Users Then
                tagSearchRow.Height = New GridLength(32)
            End If
            ' The extra security row is sized only for Security forms.
            If ConfigurationType = ConfigType.Security Then
                grdPropSecurityRow.Height = New GridLength(38)
            End If

            ' Entries are handled strictly in list order, so the positions of the tab markers
            ' decide which tab each following control lands in.
            For Each ClassProp As ClassProperty In m_Props
                'add newTabItem control
                If ClassProp.PropName.ToUpper.Contains("<TAB>") Then
                    ' A fresh panel collects every control up to the matching close marker; it
                    ' replaces any panel created earlier.
                    MyTabStackPanel = New StackPanel
                    TabItem = New TabItem
                    ' On a tab marker the fields carry other meanings: PropDescription names the
                    ' tab, PropBinding is the image file name inside the theme's graphics folder
                    ' (also kept in Tag), and PropHelp becomes the header text.
                    TabItem.Name = ClassProp.PropDescription
                    TabItem.BorderThickness = New Thickness(1, 1, 1, 0)
                    TabItem.Tag = ClassProp.PropBinding
                    m_LastTabSelected = TabItem
                    'add the image to the tab as the header
                    Dim ImageLabelStackPanel As New StackPanel
                    ImageLabelStackPanel.Orientation = Orientation.Horizontal
                    ' Header minimum widths, 125 for Options and Security and 150 for
                    ' SystemStatus, keep the tab headers a steady size. Other form types get no
                    ' minimum.
                    If ConfigurationType = ConfigType.Options Or ConfigurationType = ConfigType.Security Then
                        ImageLabelStackPanel.MinWidth = 125
                    End If
                    If ConfigurationType = ConfigType.SystemStatus Then
                        ImageLabelStackPanel.MinWidth = 150
                    End If
                    Dim MyBI As System.Windows.Media.Imaging.BitmapImage
                    Try
                        ' DarkTheme chooses both the image folder and the TabItem style resource,
                        ' so the icon and the tab style always come from the same theme.
                        If DarkTheme Then
                            MyBI = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,/graphicsDark/" & ClassProp.PropBinding))
                            TabItem.Style = Me.FindResource("TabItemDark")
                        Else
                            MyBI = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,/graphicsLight/" & ClassProp.PropBinding))
                            TabItem.Style = Me.FindResource("TabItemLight")
                        End If
                    Catch ex As Exception
                        ' A missing image only raises a message box; the tab is still built and
                        ' shown.
                        Xceed.Wpf.Toolkit.MessageBox.Show("Missing Image " & ClassProp.PropBinding, "SetupUIProps", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                    Dim MyImage As New Image
                    MyImage.Name = ClassProp.PropDescription & "Image"
                    ' The header icon is fixed at 16 by 16 pixels, with the PropHelp label beside
                    ' it in the horizontal header panel.
                    MyImage.Height = 16
                    MyImage.Width = 16
                    MyImage.Source = MyBI
                    Dim MyLabel As New Label
                    MyLabel.Name = "lblTag"
                    ImageLabelStackPanel.Children.Add(MyImage)
                    ImageLabelStackPanel.Children.Add(MyLabel)
                    MyLabel.Content = ClassProp.PropHelp
                    TabItem.Header = ImageLabelStackPanel
                ElseIf ClassProp.PropName.ToUpper.Contains("</TAB>") Then
                    Dim myScrollViewer As New ScrollViewer
                    ' NaN width and height let the viewer size itself from its layout instead of
                    ' taking a fixed size.
                    myScrollViewer.Height = Double.NaN
                    myScrollViewer.Width = Double.NaN
                    myScrollViewer.HorizontalAlignment = HorizontalAlignment.Stretch
                    myScrollViewer.VerticalAlignment = VerticalAlignment.Stretch
                    ' False makes the viewer scroll by pixels rather than by whole child items, so
                    ' tall property controls scroll smoothly.
                    myScrollViewer.CanContentScroll = False
                    myScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                    myScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                    myScrollViewer.Content = MyTabStackPanel
                    ' Tells the panel which viewer scrolls it.
                    MyTabStackPanel.ScrollOwner = myScrollViewer
                    TabItem.Content = myScrollViewer
                    m_MyTab.Items.Add(TabItem)
                Else
                    'load all user controls from props class and data bind them
                    Dim MyFENREVELPropUserControl As New FENREVELProp
                    ' The control's Name is the PropName, and every name check below depends on
                    ' that.
                    MyFENREVELPropUserControl.Name = ClassProp.PropName
                    MyFENREVELPropUserControl.Margin = New Thickness(0, 1, 0, 2)
                    'add control to dictionary
                    If Not m_controls.ContainsKey(ClassProp.PropName) Then
                        ' On a duplicate PropName a message is shown and the first control stays
                        ' in the dictionary, but the duplicate is still placed on the form below.
                        m_controls.Add(ClassProp.PropName, MyFENREVELPropUserControl)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show("Controls dictionary already contains the key" & ClassProp.PropName, "SetupUIProps", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    'general event handlers
                    AddHandler MyFENREVELPropUserControl.Help, AddressOf DisplayHelp
                    ' These handlers are attached to every control whatever the form type; which
                    ' of the events actually fire depends on the FENREVELProp control.
                    AddHandler MyFENREVELPropUserControl.WriteValue, AddressOf DisplayWriteTag
                    'add export to csv event handler
                    If ConfigurationType = ConfigType.DataRoute Then
                        ' DataRoute forms send the database tag CSV export and import to their own
                        ' handlers, while every other type uses the general ones.
                        AddHandler MyFENREVELPropUserControl.CSVExportDBTags, AddressOf CSVExportDataRouteTags
                        AddHandler MyFENREVELPropUserControl.CSVImportDBTags, AddressOf CSVImportDataRouteTags
                    Else
                        AddHandler MyFENREVELPropUserControl.CSVExportDBTags, AddressOf CSVExportDBTags
                        AddHandler MyFENREVELPropUserControl.CSVImportDBTags, AddressOf CSVImportDBTags
                    End If
                    'Recipe set export/import tags
                    AddHandler MyFENREVELPropUserControl.CSVExportRecipeTags, AddressOf CSVExportRecipeTags
                    AddHandler MyFENREVELPropUserControl.CSVImportRecipeTags, AddressOf CSVImportRecipeTags
                    ' OPC server fail-over CSV events are wired on every control as well.
                    AddHandler MyFENREVELPropUserControl.CSVExportOPCServerFailOver, AddressOf CSVExportOPCServerFailOver
                    AddHandler MyFENREVELPropUserControl.CSVImportOPCServerFailOver, AddressOf CSVImportOPCServerFailOver

                    AddHandler MyFENREVELPropUserControl.CSVExportSecTags, AddressOf CSVExportSecTags
                    AddHandler MyFENREVELPropUserControl.CSVImportSecTags, AddressOf CSVImportSecTags
                    'options - test report
                    If MyFENREVELPropUserControl.Name = "TestReportEmail" Then
                        ' Only the control named "TestReportEmail" sends its test to the report
                        ' email handler; every other control's test email goes to TestEmail.
                        AddHandler MyFENREVELPropUserControl.TestEmail, AddressOf TestReportEmail
                    Else
                        AddHandler MyFENREVELPropUserControl.TestEmail, AddressOf TestEmail
                    End If
                    'options - reset modbus stats
                    AddHandler MyFENREVELPropUserControl.ResetModbusStats, AddressOf ResetModbusStats
                    'license tab
                    AddHandler MyFENREVELPropUserControl.LicCodeCopy, AddressOf LicCodeCopy
                    AddHandler MyFENREVELPropUserControl.LicKeySave, AddressOf LicKeySave
                    AddHandler MyFENREVELPropUserControl.LicActivateDemo, AddressOf LicActivateDemo
                    AddHandler MyFENREVELPropUserControl.LicElectronicAct, AddressOf LicElectronicAct
                    AddHandler MyFENREVELPropUserControl.LicManualAct, AddressOf LicManualAct
                    AddHandler MyFENREVELPropUserControl.LicUpdateLic, AddressOf LicUpdateLic
                    AddHandler MyFENREVELPropUserControl.LicMoveLic, AddressOf LicMoveLic
                    AddHandler MyFENREVELPropUserControl.UpdateVersion, AddressOf UpdateVersion
                    'report SMS test
                    AddHandler MyFENREVELPropUserControl.TestSMS, AddressOf TestSMS
                    'report voice test
                    AddHandler MyFENREVELPropUserControl.TestVoice, AddressOf TestVoice
                    AddHandler MyFENREVELPropUserControl.VerifyFromNumber, AddressOf VerifyFromNumber
                    'add UDP broadcast IP and port
                    AddHandler MyFENREVELPropUserControl.AddClientIPandPort, AddressOf AddUDPBroadcast
                    AddHandler MyFENREVELPropUserControl.DeleteClientIPandPort, AddressOf DeleteUDPBroadcast
                    'add UDP receive port
                    AddHandler MyFENREVELPropUserControl.AddUDPReceivePort, AddressOf AddUDPReceive
                    AddHandler MyFENREVELPropUserControl.DeleteUDPReceivePort, AddressOf DeleteUDPReceive
                    'security tags enable all disable all for page
                    AddHandler MyFENREVELPropUserControl.SecDisableAll, AddressOf SecDisableAll
                    AddHandler MyFENREVELPropUserControl.SecEnableAll, AddressOf SecEnableAll
                    ''Enable the apply button if a value changes
                    If MyFENREVELPropUserControl.Name <> "TagName" And MyFENREVELPropUserControl.Name <> "Value_ActualValue" And MyFENREVELPropUserControl.Name <> "Value_DataQuality" And
                        MyFENREVELPropUserControl.Name <> "Value_Timestamp" And MyFENREVELPropUserControl.Name <> "Value_ParameterSource" Then
                        ' The tag name and the live value fields are left out, so changes to them
                        ' never enable Apply through PropValueChanged. Value_ParameterSource gets
                        ' its own handler further down instead.
                        AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf PropValueChanged
                    End If
                    'handle tag name changed to update tags collection and style of the treeview to be changed
                    'handle enable Alarm or Target to change the style of the tab
                    If ConfigurationType = ConfigType.Tags OrElse ConfigurationType = ConfigType.DataLogging OrElse ConfigurationType = ConfigType.Drivers OrElse
                        ConfigurationType = ConfigType.AlarmLogging OrElse ConfigurationType = ConfigType.AlarmNotification OrElse ConfigurationType = ConfigType.AlarmAndEvents OrElse
                        ConfigurationType = ConfigType.Reports OrElse
                        ConfigurationType = ConfigType.Recipe OrElse ConfigurationType = ConfigType.DataRoute OrElse
                        ConfigurationType = ConfigType.Security OrElse ConfigurationType = ConfigType.Users Then
                        ' Renaming through a "TagName" or "Name" control raises NameChanged, but
                        ' only for the form types listed above.
                        If MyFENREVELPropUserControl.Name = "TagName" Then AddHandler MyFENREVELPropUserControl.TagNameChangedEvent, AddressOf NameChanged
                        If MyFENREVELPropUserControl.Name = "Name" Then AddHandler MyFENREVELPropUserControl.TagNameChangedEvent, AddressOf NameChanged
                        ' Any control whose name contains "AlarmEnable" or "TargetEnable" reports
                        ' its enable state to TabEnableChanged.
                        If MyFENREVELPropUserControl.Name.Contains("AlarmEnable") Or MyFENREVELPropUserControl.Name.Contains("TargetEnable") Then AddHandler MyFENREVELPropUserControl.TagTabEnabled, AddressOf TabEnableChanged
                    End If
                    'Click on maximize the View tab value and timestamp
                    If MyFENREVELPropUserControl.Name = "Value_ActualValue" Then AddHandler MyFENREVELPropUserControl.ValueClick, AddressOf ShowFullValueText
                    ' Clicking the value or the timestamp field opens its full text.
                    If MyFENREVELPropUserControl.Name = "Value_Timestamp" Then AddHandler MyFENREVELPropUserControl.ValueClick, AddressOf ShowFullTimestampText
                    'Tag gets or sets the driver interface depending on parameter source selected
                    If MyFENREVELPropUserControl.Name = "HiHi_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateHiHiDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "Hi_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateHiDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "Lo_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateLoDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "LoLo_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateLoLoDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "Dig_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateDigDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "ROC_ParameterSource" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateROCDriverInterfaces
                    If MyFENREVELPropUserControl.Name = "Value_TargetDestinationType" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateTargetDriverInterfaces
                    'Tag gets or sets the driver, address and OPC item when the value is changed on the config form
                    If MyFENREVELPropUserControl.Name = "Value_Desc" Then AddHandler MyFENREVELPropUserControl.TemplateLoaded, AddressOf PropsLoaded
                    ' The OPC item selection handler covers every name containing "_OPCItem" and
                    ' also Value_TargetOPCItem.
                    If MyFENREVELPropUserControl.Name.Contains("_OPCItem") Or MyFENREVELPropUserControl.Name = "Value_TargetOPCItem" Then AddHandler MyFENREVELPropUserControl.TAG_OPCItemSelected, AddressOf UpdateOPCItemParams
                    If MyFENREVELPropUserControl.Name = "Value_ParameterSource" Then
                        AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateValueDriverInterfaces
                        ' Both Value_Desc and Value_ParameterSource route TemplateLoaded to
                        ' PropsLoaded.
                        AddHandler MyFENREVELPropUserControl.TemplateLoaded, AddressOf PropsLoaded
                    End If
                    'system status license tab QR code
                    If MyFENREVELPropUserControl.Name = "LicenseCode" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateQRCodeImage
                    'reports database tab logging
                    If MyFENREVELPropUserControl.Name = "DBProvider" Then AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateDatabaseText
                    ' Either of these two settings changing refreshes the table name text.
                    If MyFENREVELPropUserControl.Name = "StoredProcedureLogging" Or MyFENREVELPropUserControl.Name = "UseStoredProcedure" Then
                        AddHandler MyFENREVELPropUserControl.PropValueChanged, AddressOf UpdateTableNameText
                    End If
                    'split the properties
                    If ClassProp.PropDescription.Contains("-->") And bHalfWidthRow = False Then
                        ' Half-width rows work as follows. An entry whose description holds "-->"
                        ' starts a horizontal row when none is open, and later "-->" entries join
                        ' it. The first entry without the marker joins the row and closes it, and
                        ' the row is then placed. For example, entries A-->, B--> and C give one
                        ' row holding A, B and C. The marker is removed from the description
                        ' before the control receives its Prop.
                        ClassProp.PropDescription = Replace(ClassProp.PropDescription, "-->", "")
                        myRow = New StackPanel
                        myRow.Orientation = Orientation.Horizontal
                        MyFENREVELPropUserControl.Prop = ClassProp
                        myRow.Children.Add(MyFENREVELPropUserControl)
                        bHalfWidthRow = True
                    ElseIf ClassProp.PropDescription.Contains("-->") And bHalfWidthRow = True Then
                        ClassProp.PropDescription = Replace(ClassProp.PropDescription, "-->", "")
                        ' Every member of the row except the first is flagged as added to a
                        ' horizontal stack.
                        MyFENREVELPropUserControl.AddedToHorizonalStack = True
                        MyFENREVELPropUserControl.Prop = ClassProp
                        myRow.Children.Add(MyFENREVELPropUserControl)
                        bHalfWidthRow = True
                    ElseIf bHalfWidthRow = True Then
                        MyFENREVELPropUserControl.AddedToHorizonalStack = True
                        MyFENREVELPropUserControl.Prop = ClassProp
                        myRow.Children.Add(MyFENREVELPropUserControl)
                        ' The row is complete only at this point, so a list that ends on a "-->"
                        ' entry leaves its open row unplaced.
                        bHalfWidthRow = False
                        If MyTabStackPanel IsNot Nothing Then
                            MyTabStackPanel.Children.Add(myRow)
                        Else
                            ' Directly in GridProps, the first child goes to grid row 0 and every
                            ' later child to row 1.
                            If GridProps.Children.Count > 0 Then myRow.SetValue(Grid.RowProperty, 1) Else myRow.SetValue(Grid.RowProperty, 0)
                            GridProps.Children.Add(myRow)
                        End If
                    ElseIf MyFENREVELPropUserControl.Name = "LicenseInfo" Then
                        'split the text and QR code image in a row
                        myRow = New StackPanel
                        ' LicenseInfo gets its own row beside a white frame holding QRCode_Image,
                        ' which UpdateQRCodeImage updates when LicenseCode changes. This branch
                        ' adds the row to MyTabStackPanel without the Nothing check, so
                        ' LicenseInfo has to appear where a panel already exists.
                        myRow.Orientation = Orientation.Horizontal
                        MyFENREVELPropUserControl.Prop = ClassProp
                        myRow.Children.Add(MyFENREVELPropUserControl)
                        Dim MyBorder As New Border
                        MyBorder.Background = Brushes.White
                        ' The frame is 204 pixels square around a 200 pixel image, leaving 4
                        ' pixels of white in each direction around the code.
                        MyBorder.Height = 200 + 4
                        MyBorder.Width = 200 + 4
                        QRCode_Image = New Image
                        QRCode_Image.Height = 200
                        QRCode_Image.Width = 200
                        MyBorder.Child = QRCode_Image
                        myRow.Children.Add(MyBorder)
                        MyTabStackPanel.Children.Add(myRow)
                    Else
                        'need to change the other OPC Metric text in the system status config window to be selected tags
                        If ConfigurationType = ConfigType.SystemStatus Then MyFENREVELPropUserControl.ConfigurationType = PropertyForm.ConfigType.SystemStatus
                        MyFENREVELPropUserControl.Prop = ClassProp
                        If MyTabStackPanel IsNot Nothing Then
                            MyTabStackPanel.Children.Add(MyFENREVELPropUserControl)
                        Else
                            If GridProps.Children.Count > 0 Then MyFENREVELPropUserControl.SetValue(Grid.RowProperty, 1) Else MyFENREVELPropUserControl.SetValue(Grid.RowProperty, 0)
                            GridProps.Children.Add(MyFENREVELPropUserControl)
                        End If
                    End If
                    'populate the binding control dictionary
                    If ClassProp.PropBinding <> "" Then BindingProps.Add(ClassProp.PropName, ClassProp)
                End If
            Next
            'add tabs to UI
            If m_MyTab.Items.Count > 0 Then
                ' The tab control takes grid column 1, row 2, which is the same cell the fallback
                ' scroll viewer uses.
                m_MyTab.SetValue(Grid.ColumnProperty, 1)
                m_MyTab.SetValue(Grid.RowProperty, 2)
                GridProps.Children.Add(m_MyTab)
            Else
                ' With no completed tabs, the pre-built panel is shown in a scroll viewer instead;
                ' that panel holds everything placed outside any tab.
                Dim myScrollViewer As New ScrollViewer
                myScrollViewer.Height = Double.NaN
                myScrollViewer.Width = Double.NaN
                myScrollViewer.HorizontalAlignment = HorizontalAlignment.Stretch
                myScrollViewer.VerticalAlignment = VerticalAlignment.Stretch
                myScrollViewer.CanContentScroll = False
                myScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                myScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                myScrollViewer.Content = MyTabStackPanel
                ' MyTabStackPanel is still Nothing for form types that create no panel and have no
                ' tabs, which leaves the viewer empty.
                If MyTabStackPanel IsNot Nothing Then MyTabStackPanel.ScrollOwner = myScrollViewer
                myScrollViewer.SetValue(Grid.ColumnProperty, 1)
                myScrollViewer.SetValue(Grid.RowProperty, 2)
                GridProps.Children.Add(myScrollViewer)
            End If
            'show the toolbar
            ToolBar1.Visibility = Visibility.Visible
            ' The toolbars are shown only after a build; when m_Props is Nothing they are left as
            ' they were.
            ToolBar2.Visibility = Visibility.Visible
            'bind the properties
            SetBindings(BindingProps)
        End If
    End Sub
#End Region

#Region "Bind Controls"
    'Bind the controls to the property object
    Private Sub SetBindings(ByVal BindingProps As Hashtable)
        ' Each PropName collected here was also added to m_controls during the build, so the
        ' lookup below finds a control for every entry.
        For Each Entry As DictionaryEntry In BindingProps
            Dim MyClassProperty As New ClassProperty
            MyClassProperty = Entry.Value
            Dim MyFENREVELPropUserControl As New FENREVELProp
            MyFENREVELPropUserControl = m_controls(MyClassProperty.PropName)
            '_+_ allows the binding name to be added to the output file. The binding name is sometime required
            'to be used in different places in the same file.
            'ie. Filter_DPGroupRedundancy_GreaterThreshold_+_, Filter_RegDPDeadband_GreaterThreshold_+_
            If MyClassProperty.PropBinding.Contains("_+_") Then MyClassProperty.PropBinding = MyClassProperty.PropBinding.Replace("_+_", "") 'added because need to bind the same name different setting
            ' The stripped name is written back into the ClassProperty before binding, so two
            ' entries with different PropNames can bind to the same setting.
            BindControl(MyClassProperty.PropBinding, MyFENREVELPropUserControl)
        Next
    End Sub
#End Region

#Region "Property Value Updated Event"
    Private Sub PropValueChanged()
        ' Changes raised while properties are being loaded are ignored, so filling the form does
        ' not count as an edit.
        If m_LoadingProperites = False Then
            ' Apply is enabled only when a tag is selected, or on the UDP broadcast, UDP receive
            ' and Options forms, which have no tag selection.
            If m_TagSelected OrElse ConfigurationType = ConfigType.UDPBraodcast OrElse ConfigurationType = ConfigType.UDPReceive OrElse ConfigurationType = ConfigType.Options Then
                btnApplyChanges.IsEnabled = True
                ' m_ApplyChanges records that there are pending edits alongside the enabled
                ' button.
                m_ApplyChanges = True
            End If
            ' The add and clear buttons are enabled on any edit except on the Tags form.
            If ConfigurationType <> ConfigType.Tags Then
                btnAddTag.IsEnabled = True
                btnClearForm.IsEnabled = True
            End If
        End If
    End Sub
#End Region
End Class
