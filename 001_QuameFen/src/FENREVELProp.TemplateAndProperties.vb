' Hosts a WPF custom control that edits one described property, and binds its code to the parts of
' its control template. The type's static constructor points the style lookup at this class, so
' WPF applies the matching template. OnApplyTemplate then copies each named template part into a
' field, marks the template as loaded, and calls Setup when a property object exists or a refresh
' was requested. The control's state sits in registered dependency properties, and most of them
' carry change callbacks. Their CLR wrappers simply forward to GetValue and SetValue, so members
' that touch template fields depend on OnApplyTemplate having run first.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports FENREVEL_DriverLibrary.FENREVEL_EnumeratedTypes
Imports Xceed.Wpf
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports Xceed.Wpf.Toolkit.Primitives
Imports Xceed.Wpf.Toolkit.Zoombox
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Threading

Imports System.Windows.Markup
Imports FENREVEL_DriverLibrary
Imports Xceed

Partial Public Class FENREVELProp
    Inherits Control

    ''' <summary>
    ''' Runs once for the type, before any instance exists. Overriding the default style key makes
    ''' WPF look up the style keyed by FENREVELProp instead of the base Control style. Without it, no
    ''' template is applied and OnApplyTemplate finds none of the named parts.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(FENREVELProp), New FrameworkPropertyMetadata(GetType(FENREVELProp)))
    End Sub

#Region "Overloadings"
    ''' <summary>
    ''' WPF calls this each time a template is applied, and the fields are reassigned on every call.
    ''' A template swap therefore replaces every part reference, and an element that the new
    ''' template omits leaves its field Nothing.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        ' The base call comes first so that the framework's own template handling finishes before
        ' the parts are looked up.
        MyBase.OnApplyTemplate()
        '' Create named references to all the controls contained in the custom control template
        btnBrowse = Template.FindName("btnBrowse", Me)
        ' FindName searches the applied template with Me as the templated parent. A name missing
        ' from the template returns Nothing rather than throwing, so the error only surfaces
        ' later, when code uses that field.
        btnHelp = Template.FindName("btnHelp", Me)
        cbPropValue = Template.FindName("cbPropValue", Me)
        cmbEnum = Template.FindName("cmbEnum", Me)
        Col1 = Template.FindName("Col1", Me)
        Grid1 = Template.FindName("Grid1", Me)
        lblPropDescription = Template.FindName("lblPropDescription", Me)
        tbPropValue = Template.FindName("tbPropValue", Me)
        tbPassword = Template.FindName("tbPassword", Me)
        dtPropValue = Template.FindName("dtPropValue", Me)
        timePropValue = Template.FindName("timePropValue", Me)
        lblUnits = Template.FindName("lblUnits", Me)

        ' Parts for the DB tag list follow: the grid, its list view, the add, delete, edit and CSV
        ' buttons, and the columns below. Each is matched by the exact x:Name in the template,
        ' including spellings such as LvDBColTagParmater, so renaming either side breaks the link.
        ListGrid = Template.FindName("ListGrid", Me)
        rowHeaderDBTags = Template.FindName("rowHeaderDBTags", Me)
        rowForTagList = Template.FindName("rowForTagList", Me)
        PropListView = Template.FindName("PropListView", Me)
        DBFieldsGridView = Template.FindName("DBFieldsGridView", Me)
        btnAddDBTag = Template.FindName("btnAddDBTag", Me)
        btnDeleteDBTag = Template.FindName("btnDeleteDBTag", Me)
        btnDeleteAllDBTag = Template.FindName("btnDeleteAllDBTag", Me)
        btnEditDBField = Template.FindName("btnEditDBField", Me)
        btnCSVImportDBTag = Template.FindName("btnCSVImportDBTag", Me)
        btnCSVExportDBTag = Template.FindName("btnCSVExportDBTag", Me)

        ' Column references are looked up like any other named part. A column that the template
        ' leaves out produces a Nothing field, not an error at this point.
        LvDBColFieldName = Template.FindName("LvDBColFieldName", Me)
        LvDBColDataType = Template.FindName("LvDBColDataType", Me)
        LvDBColInsert = Template.FindName("LvDBColInsert", Me)
        LvDBColTagParmater = Template.FindName("LvDBColTagParmater", Me)
        LvDBColTextLen = Template.FindName("LvDBColTextLen", Me)

        ' These are the data route columns. They live in the same template, so they are looked up
        ' in the same pass as the DB tag columns.
        LvDataRouteDestinationTag = Template.FindName("LvDataRouteDestinationTag", Me)
        LvDataRouteUseSourceTag = Template.FindName("LvDataRouteUseSourceTag", Me)
        LvDataRouteSourceTag = Template.FindName("LvDataRouteSourceTag", Me)
        LvDataRouteSourceDataType = Template.FindName("LvDataRouteSourceDataType", Me)
        LvDataRouteSourceValue = Template.FindName("LvDataRouteSourceValue", Me)
        LvDataRouteDelayTime = Template.FindName("LvDataRouteDelayTime", Me)

        ' The recipe list section follows the same pattern as the DB tag section: grid, list view,
        ' buttons, then the columns below.
        RecipeListGrid = Template.FindName("RecipeListGrid", Me)
        RecipeListView = Template.FindName("RecipeListView", Me)
        btnAddRecipeTag = Template.FindName("btnAddRecipeTag", Me)
        btnDeleteRecipeTag = Template.FindName("btnDeleteRecipeTag", Me)
        btnDeleteAllRecipeTag = Template.FindName("btnDeleteAllRecipeTag", Me)
        btnEditRecipeField = Template.FindName("btnEditRecipeField", Me)
        btnCSVImportRecipeTag = Template.FindName("btnCSVImportRecipeTag", Me)
        btnCSVExportRecipeTag = Template.FindName("btnCSVExportRecipeTag", Me)

        ' These recipe columns are fewer than the DB tag columns. Code that walks both column sets
        ' should not assume they match one to one.
        LvRecipeColFieldName = Template.FindName("LvRecipeColFieldName", Me)
        LvRecipeColDataType = Template.FindName("LvRecipeColDataType", Me)
        LvRecipeColTagParmater = Template.FindName("LvRecipeColTagParmater", Me)

        ' This section holds the OPC server failover list with its primary and backup columns and
        ' its add, delete and CSV buttons.
        OPCServerFailOverGrid = Template.FindName("OPCServerFailOverGrid", Me)
        OPCServerFailOverListView = Template.FindName("OPCServerFailOverListView", Me)
        btnAddOPCServerFailOver = Template.FindName("btnAddOPCServerFailOver", Me)
        btnDeleteOPCServerFailOver = Template.FindName("btnDeleteOPCServerFailOver", Me)
        btnDeleteAllOPCServerFailOver = Template.FindName("btnDeleteAllOPCServerFailOver", Me)
        btnCSVImportOPCServerFailOver = Template.FindName("btnCSVImportOPCServerFailOver", Me)
        btnCSVExportOPCServerFailOver = Template.FindName("btnCSVExportOPCServerFailOver", Me)
        LvOPCServerFailOverColPrimary = Template.FindName("LvOPCServerFailOverColPrimary", Me)
        LvOPCServerFailOverColBackup = Template.FindName("LvOPCServerFailOverColBackup", Me)

        ' This section holds the alarm group list. Its buttons cover add, delete and CSV, but no
        ' delete-all part is looked up here.
        ListAlarmGroupGrid = Template.FindName("ListAlarmGroupGrid", Me)
        AlarmGroupListView = Template.FindName("AlarmGroupListView", Me)
        btnAddAG = Template.FindName("btnAddAG", Me)
        btnDeleteAG = Template.FindName("btnDeleteAG", Me)
        btnCSVImportAG = Template.FindName("btnCSVImportAG", Me)
        btnCSVExportAG = Template.FindName("btnCSVExportAG", Me)
        lvColAlarmGroupName = Template.FindName("lvColAlarmGroupName", Me)

        ' This section holds the alarm node list, which has add, delete and delete-all buttons but
        ' no CSV buttons.
        ListAlarmNodesGrid = Template.FindName("ListAlarmNodesGrid", Me)
        AlarmsNodesListView = Template.FindName("AlarmsNodesListView", Me)
        btnAddNode = Template.FindName("btnAddNode", Me)
        btnDeleteNode = Template.FindName("btnDeleteNode", Me)
        btnDeleteAllNodes = Template.FindName("btnDeleteAllNodes", Me)
        lvColNodeName = Template.FindName("lvColNodeName", Me)

        ' This section holds the LDC node list. No column field is looked up for this section.
        ListLDCNodesGrid = Template.FindName("ListLDCNodesGrid", Me)
        LDCNodesListView = Template.FindName("LDCNodesListView", Me)
        btnAddLDCNode = Template.FindName("btnAddLDCNode", Me)
        btnDeleteLDCNode = Template.FindName("btnDeleteLDCNode", Me)
        btnDeleteAllLDCNodes = Template.FindName("btnDeleteAllLDCNodes", Me)

        ' This section holds the OPC AE attribute list, with add, delete and delete-all buttons.
        ListOPCAEAttrb = Template.FindName("ListOPCAEAttrb", Me)
        OPCAEAttributesListView = Template.FindName("OPCAEAttributesListView", Me)
        btnAddAttrib = Template.FindName("btnAddAttrib", Me)
        btnDeleteAttrib = Template.FindName("btnDeleteAttrib", Me)
        btnDeleteAllAttrib = Template.FindName("btnDeleteAllAttrib", Me)

        ' This section holds the UDP client list. ListUDPReveivePortNumbersGrid below is looked up
        ' under that exact spelling, which the template must also use.
        ListUDPClientIPGrid = Template.FindName("ListUDPClientIPGrid", Me)
        UDPBroadcastListView = Template.FindName("UDPBroadcastListView", Me)
        btnAddUDPBroadcast = Template.FindName("btnAddUDPBroadcast", Me)
        btnDeleteUDPBroadcast = Template.FindName("btnDeleteUDPBroadcast", Me)
        lvColUDPBroadcastName = Template.FindName("lvColUDPBroadcastName", Me)

        ' This section holds the UDP receive list, with one named column and add and delete
        ' buttons.
        ListUDPReveivePortNumbersGrid = Template.FindName("ListUDPReveivePortNumbersGrid", Me)
        UDPReceiveListView = Template.FindName("UDPReceiveListView", Me)
        btnAddUDPReceive = Template.FindName("btnAddUDPReceive", Me)
        btnDeleteUDPReceive = Template.FindName("btnDeleteUDPReceive", Me)
        lvColUDPReceiveName = Template.FindName("lvColUDPReceiveName", Me)

        ' This section holds the ListSecTag list. It is the last group of parts looked up before
        ' the control marks its template as ready.
        ListSecTagGrid = Template.FindName("ListSecTagGrid", Me)
        ListSecTagListView = Template.FindName("ListSecTagListView", Me)
        btnAddSecTag = Template.FindName("btnAddSecTag", Me)
        btnDeleteSecTag = Template.FindName("btnDeleteSecTag", Me)
        btnCSVImportSecTag = Template.FindName("btnCSVImportSecTag", Me)
        btnCSVExportSecTag = Template.FindName("btnCSVExportSecTag", Me)
        lvColListSecTagName = Template.FindName("lvColListSecTagName", Me)

        ' The flag is set only after every part has been looked up. Anything that checks
        ' m_TemplateLoaded, including handlers of the event raised next, therefore sees a fully
        ' filled set of fields.
        m_TemplateLoaded = True

        ' The event is raised before Setup runs. Handlers see the template parts but not whatever
        ' state Setup creates.
        TemplateIsLoaded()
        ' Or evaluates both sides. Setup runs when a property object is already held or when
        ' m_RefreshMe asks for it, and is skipped when neither holds.
        If m_Prop IsNot Nothing Or m_RefreshMe Then
            Setup()
        End If
    End Sub

    ''' <summary>
    ''' Raises TemplateLoaded for a single case: a property object whose PropName is
    ''' "Value_TimeOnAndCountEnable". Any other name, or a missing m_Prop, raises nothing.
    ''' </summary>
    Private Sub TemplateIsLoaded()
        ' AndAlso keeps PropName from being read when m_Prop is Nothing.
        If m_Prop IsNot Nothing AndAlso m_Prop.PropName = "Value_TimeOnAndCountEnable" Then
            RaiseEvent TemplateLoaded()
        End If
    End Sub
#End Region

#Region "Components"
#End Region
    Private Sub FENREVELProp_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
    End Sub

#Region "Properties"
    '==========================================================================================================
    ' Properties for FENREVELProp User or Custom Control
    '
    Public Shared ReadOnly HasChanged_Property As DependencyProperty = DependencyProperty.Register("HasChanged", GetType(Boolean), GetType(FENREVELProp), New PropertyMetadata(False))
    ''' <summary>
    ''' The default ClassProperty is created once, when the property is registered. That same object
    ''' is the default for every FENREVELProp that has not set Prop. Changing the property is
    ''' announced through PropPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly Prop_Property As DependencyProperty = DependencyProperty.Register("Prop", GetType(ClassProperty), GetType(FENREVELProp), New PropertyMetadata(New ClassProperty, AddressOf PropPropertyChanged))
    ''' <summary>
    ''' IsChecked starts False. A change is reported through IsCheckedPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly IsChecked_Property As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(FENREVELProp), New PropertyMetadata(False, AddressOf IsCheckedPropertyChanged))
    ''' <summary>
    ''' This is a property of its own, distinct from the IsEnabledProperty inherited from UIElement.
    ''' It defaults to False, while the inherited one defaults to True, and it is reached through
    ''' the wrapper IsEnabledd.
    ''' </summary>
    Public Shared ReadOnly IsEnabled_Property As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(FENREVELProp), New PropertyMetadata(False, AddressOf IsEnabledPropertyChanged))
    ''' <summary>
    ''' Visibile is a Boolean that defaults to True. It is separate from the inherited Visibility
    ''' property, and the wrapper for it is Visible.
    ''' </summary>
    Public Shared ReadOnly Visibile_Property As DependencyProperty = DependencyProperty.Register("Visibile", GetType(Boolean), GetType(FENREVELProp), New PropertyMetadata(True, AddressOf VisibilePropertyChanged))
    ''' <summary>
    ''' SelectedIndex has no change callback. Setting it stores the number and triggers nothing in
    ''' this control.
    ''' </summary>
    Public Shared ReadOnly SelectedIndex_Property As DependencyProperty = DependencyProperty.Register("SelectedIndex", GetType(Integer), GetType(FENREVELProp), New PropertyMetadata(0))
    ''' <summary>
    ''' SelectedItem is typed as String, not Object, and starts as an empty string. Its changes go
    ''' through SelectedItemPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly SelectedItem_Property As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf SelectedItemPropertyChanged))
    ''' <summary>
    ''' SelectedItemEnable and SelectedItemVisible are also strings with empty defaults, each with
    ''' its own change callback.
    ''' </summary>
    Public Shared ReadOnly SelectedItemEnable_Property As DependencyProperty = DependencyProperty.Register("SelectedItemEnable", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf SelectedItemEnablePropertyChanged))
    Public Shared ReadOnly SelectedItemVisible_Property As DependencyProperty = DependencyProperty.Register("SelectedItemVisible", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf SelectedItemVisiblePropertyChanged))
    ''' <summary>
    ''' LabelContent starts empty. Changes reach LabelContentPropertyChanged whether they come from
    ''' code, XAML or a binding.
    ''' </summary>
    Public Shared ReadOnly LabelContent_Property As DependencyProperty = DependencyProperty.Register("LabelContent", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf LabelContentPropertyChanged))
    ''' <summary>
    ''' The default brush is the shared Brushes.Transparent instance. Any changes go through
    ''' LabelBackground_PropertyChanged.
    ''' </summary>
    Public Shared ReadOnly LabelBackground_Property As DependencyProperty = DependencyProperty.Register("LabelBackground", GetType(System.Windows.Media.Brush), GetType(FENREVELProp), New PropertyMetadata(System.Windows.Media.Brushes.Transparent, AddressOf LabelBackground_PropertyChanged))
    ''' <summary>
    ''' Logic is a string that starts empty. Its changes are reported to LogicPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly Logic_Property As DependencyProperty = DependencyProperty.Register("Logic", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf LogicPropertyChanged))
    ''' <summary>
    ''' Input0 through Input41 are forty-two string properties that share one callback,
    ''' InputPropertyChanged. That callback can tell which input changed only from the Property
    ''' field of its event arguments.
    ''' </summary>
    Public Shared ReadOnly Input0_Property As DependencyProperty = DependencyProperty.Register("Input0", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input1_Property As DependencyProperty = DependencyProperty.Register("Input1", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input2_Property As DependencyProperty = DependencyProperty.Register("Input2", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input3_Property As DependencyProperty = DependencyProperty.Register("Input3", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input4_Property As DependencyProperty = DependencyProperty.Register("Input4", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input5_Property As DependencyProperty = DependencyProperty.Register("Input5", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input6_Property As DependencyProperty = DependencyProperty.Register("Input6", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input7_Property As DependencyProperty = DependencyProperty.Register("Input7", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input8_Property As DependencyProperty = DependencyProperty.Register("Input8", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input9_Property As DependencyProperty = DependencyProperty.Register("Input9", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input10_Property As DependencyProperty = DependencyProperty.Register("Input10", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input11_Property As DependencyProperty = DependencyProperty.Register("Input11", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input12_Property As DependencyProperty = DependencyProperty.Register("Input12", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input13_Property As DependencyProperty = DependencyProperty.Register("Input13", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input14_Property As DependencyProperty = DependencyProperty.Register("Input14", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input15_Property As DependencyProperty = DependencyProperty.Register("Input15", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input16_Property As DependencyProperty = DependencyProperty.Register("Input16", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input17_Property As DependencyProperty = DependencyProperty.Register("Input17", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input18_Property As DependencyProperty = DependencyProperty.Register("Input18", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input19_Property As DependencyProperty = DependencyProperty.Register("Input19", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input20_Property As DependencyProperty = DependencyProperty.Register("Input20", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input21_Property As DependencyProperty = DependencyProperty.Register("Input21", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input22_Property As DependencyProperty = DependencyProperty.Register("Input22", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input23_Property As DependencyProperty = DependencyProperty.Register("Input23", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input24_Property As DependencyProperty = DependencyProperty.Register("Input24", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input25_Property As DependencyProperty = DependencyProperty.Register("Input25", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input26_Property As DependencyProperty = DependencyProperty.Register("Input26", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input27_Property As DependencyProperty = DependencyProperty.Register("Input27", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input28_Property As DependencyProperty = DependencyProperty.Register("Input28", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input29_Property As DependencyProperty = DependencyProperty.Register("Input29", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input30_Property As DependencyProperty = DependencyProperty.Register("Input30", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input31_Property As DependencyProperty = DependencyProperty.Register("Input31", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input32_Property As DependencyProperty = DependencyProperty.Register("Input32", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input33_Property As DependencyProperty = DependencyProperty.Register("Input33", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input34_Property As DependencyProperty = DependencyProperty.Register("Input34", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input35_Property As DependencyProperty = DependencyProperty.Register("Input35", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input36_Property As DependencyProperty = DependencyProperty.Register("Input36", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input37_Property As DependencyProperty = DependencyProperty.Register("Input37", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input38_Property As DependencyProperty = DependencyProperty.Register("Input38", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input39_Property As DependencyProperty = DependencyProperty.Register("Input39", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input40_Property As DependencyProperty = DependencyProperty.Register("Input40", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))
    Public Shared ReadOnly Input41_Property As DependencyProperty = DependencyProperty.Register("Input41", GetType(String), GetType(FENREVELProp), New PropertyMetadata("", AddressOf InputPropertyChanged))

    ''Contains the Property Class which describes the property
    Public Property Prop() As ClassProperty
        Get
            ' GetValue returns Object, and the conversion to ClassProperty happens implicitly on
            ' return. A value of any other type stored under Prop_Property fails here, not at
            ' SetValue.
            Return GetValue(Prop_Property)
        End Get
        Set(value As ClassProperty)
            ' WPF raises PropPropertyChanged only when the new value differs from the current one.
            ' Assigning the same ClassProperty object again therefore does not reach the callback.
            SetValue(Prop_Property, value)
        End Set
    End Property

    ''Indicates if the_value in the Text (value) portion of the Property has been changed
    Public Property HasChanged() As Boolean
        Get
            ' HasChanged is a plain stored flag with no callback. Something outside these lines
            ' has to set it, and clear it again.
            Return GetValue(HasChanged_Property)
        End Get
        Set(value As Boolean)
            SetValue(HasChanged_Property, value)
        End Set
    End Property

    Public ReadOnly Property HelpText As String
        Get
            ' Returns m_Help as it stands. It stays Nothing until other code of the class assigns
            ' it.
            Return m_Help
        End Get
    End Property


    Public WriteOnly Property PropDescription As String
        Set(value As String)
            ' Writes the label directly and bypasses LabelContent, so LabelContent keeps its old
            ' value. lblPropDescription is filled in OnApplyTemplate, so the template must already
            ' be applied.
            lblPropDescription.Content = value
        End Set
    End Property

    ''Use to indicate that the checkbox is checked
    Public Property IsChecked As Boolean
        Get
            Return GetValue(IsChecked_Property)
        End Get
        Set(value As Boolean)
            SetValue(IsChecked_Property, value)
        End Set
    End Property

    ''' <summary>
    ''' The extra d keeps this wrapper from colliding with the IsEnabled member inherited from
    ''' UIElement. Both accessors use the control's own IsEnabled_Property.
    ''' </summary>
    Public Property IsEnabledd As Boolean
        Get
            Return GetValue(IsEnabled_Property)
        End Get
        Set(value As Boolean)
            SetValue(IsEnabled_Property, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the Boolean Visibile_Property, not Visibility. Setting it to False affects
    ''' layout only through VisibilePropertyChanged.
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return GetValue(Visibile_Property)
        End Get
        Set(value As Boolean)
            SetValue(Visibile_Property, value)
        End Set
    End Property

    Public Property SelectedIndex() As Integer
        Get
            ' The boxed Integer is unboxed on return. With the default of 0, a control that was
            ' never set reports index 0.
            Return GetValue(SelectedIndex_Property)
        End Get
        Set(value As Integer)
            SetValue(SelectedIndex_Property, value)
        End Set
    End Property

    Public Property SelectedItem() As String
        Get
            Return GetValue(SelectedItem_Property)
        End Get
        Set(value As String)
            ' Stores the text and lets SelectedItemPropertyChanged react. The wrapper adds no
            ' check of its own.
            SetValue(SelectedItem_Property, value)
        End Set
    End Property

    Public Property SelectedItemEnable() As String
        Get
            Return GetValue(SelectedItemEnable_Property)
        End Get
        Set(value As String)
            ' The enable state is carried as a string rather than a Boolean. Any interpretation of
            ' its text lies with SelectedItemEnablePropertyChanged.
            SetValue(SelectedItemEnable_Property, value)
        End Set
    End Property

    Public Property SelectedItemVisible() As String
        Get
            Return GetValue(SelectedItemVisible_Property)
        End Get
        Set(value As String)
            ' Like SelectedItemEnable, this is a string. Its meaning is decided in
            ' SelectedItemVisiblePropertyChanged.
            SetValue(SelectedItemVisible_Property, value)
        End Set
    End Property

    ''Indicates that this control has been placed within the limits of the HorizonalStack
    ''This value also helps to indicate that this controls Visibility is based of the Page property for that page.
    ''If the value is not set, the control's Visibility is handled by the internal storage of this control's Visibility.
    ''These internal fields are found in OASDATASTRUCTURES in the CollectionPageControls.
    ''If the user changes this value, this control will be added or removed from a horizonal stack.
    Public Property AddedToHorizonalStack As Boolean
        Get
            ' AddedToHorizonalStack is kept in a plain field, not a dependency property. It cannot
            ' be the target of a binding, and reading it tells nothing about when it changed.
            Return m_AddedToHorizonalStack
        End Get
        Set(value As Boolean)
            ' The setter only stores the flag. Adding this control to a stack, or removing it,
            ' falls to code that reads m_AddedToHorizonalStack.
            m_AddedToHorizonalStack = value
        End Set
    End Property

    ''Setting this will update the LabelContent instead of the Prop.PropDecription
    Public Property LabelContent As String
        Get
            Return GetValue(LabelContent_Property)
        End Get
        Set(value As String)
            ' SetValue triggers LabelContentPropertyChanged when the value differs. The line after
            ' then calls UpdateLabelContent unconditionally.
            SetValue(LabelContent_Property, value)
            ' This runs only when LabelContent is set through this CLR setter. Bindings and XAML
            ' call SetValue directly and skip it, leaving only the registered callback to react.
            UpdateLabelContent()
        End Set
    End Property

    Public Property LabelBackground As System.Windows.Media.Brush
        Get
            Return GetValue(LabelBackground_Property)
        End Get
        Set(value As System.Windows.Media.Brush)
            ' A new brush reaches LabelBackground_PropertyChanged. Setting the same brush instance
            ' again does not raise the callback.
            SetValue(LabelBackground_Property, value)
        End Set
    End Property

    Public Property Logic As String
        Get
            Return GetValue(Logic_Property)
        End Get
        Set(value As String)
            ' Logic is only stored here. Whatever reads the text does so in LogicPropertyChanged
            ' or elsewhere in the class.
            SetValue(Logic_Property, value)
        End Set
    End Property

    Public Property Input0 As String
        Get
            ' Each InputN wrapper follows the same pattern: its getter converts the boxed string,
            ' and its setter hands the value to SetValue, where the shared InputPropertyChanged
            ' callback picks it up.
            Return GetValue(Input0_Property)
        End Get
        Set(value As String)
            ' Assigning Nothing is allowed for a String dependency property. The callback then
            ' sees Nothing rather than the empty default.
            SetValue(Input0_Property, value)
        End Set
    End Property

    Public Property Input1 As String
        Get
            Return GetValue(Input1_Property)
        End Get
        Set(value As String)
            SetValue(Input1_Property, value)
        End Set
    End Property

    Public Property Input2 As String
        Get
            Return GetValue(Input2_Property)
        End Get
        Set(value As String)
            SetValue(Input2_Property, value)
        End Set
    End Property

    Public Property Input3 As String
        Get
            Return GetValue(Input3_Property)
        End Get
        Set(value As String)
            SetValue(Input3_Property, value)
        End Set
    End Property

    Public Property Input4 As String
        Get
            Return GetValue(Input4_Property)
        End Get
        Set(value As String)
            SetValue(Input4_Property, value)
        End Set
    End Property

    Public Property Input5 As String
        Get
            Return GetValue(Input5_Property)
        End Get
        Set(value As String)
            SetValue(Input5_Property, value)
        End Set
    End Property

    Public Property Input6 As String
        Get
            Return GetValue(Input6_Property)
        End Get
        Set(value As String)
            SetValue(Input6_Property, value)
        End Set
    End Property

    Public Property Input7 As String
        Get
            Return GetValue(Input7_Property)
        End Get
        Set(value As String)
            ' Input7 is the last wrapper in this group. Like Input0 through Input6, it adds no
            ' logic beyond GetValue and SetValue.
            SetValue(Input7_Property, value)
        End Set
    End Property

#End Region

End Class
