' Declares the state of a WPF Control subclass: a ClassProperty instance, Boolean flags, three
' public events, and the buttons, grids, list views, pickers and labels it can host. Fields
' declared with New are built during construction, before the empty constructor body runs, while
' the others stay Nothing until code assigns them. Because the class is Partial, its members
' combine with every other Partial declaration of FENREVELProp into one type.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.ComponentModel

Partial Public Class FENREVELProp
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Created by its initializer, so a ClassProperty instance exists as soon as the control is
    ''' constructed and is Nothing only if something later assigns Nothing to it.
    ''' </summary>
    Dim m_Prop As New FENREVEL_DriverLibrary.ClassProperty
    ''' <summary>
    ''' These flags are set to False explicitly, which matches the default a Boolean field gets
    ''' anyway.
    ''' </summary>
    Dim m_PropIsBool As Boolean = False
    Dim m_HelpIsDisplayed As Boolean = False
    Dim m_Help As String = ""
    Dim m_EnableChangedEvent As Boolean = False
    ''' <summary>
    ''' These are public fields, not properties, so callers read and write them directly with no
    ''' change notification, and both start as Nothing.
    ''' </summary>
    Public NetworkNode As String
    Public m_LastTagServiceSelected As String

    ''' <summary>
    ''' Declaring these events does not fire them; they fire only through RaiseEvent, and listeners
    ''' attach with AddHandler or Handles.
    ''' </summary>
    Public Event Help As HelpEventHandler
    Public Event ValueClick As ValueClickEventHandler
    Public Event TemplateLoaded As TemplateLoadedEventHandler

    Dim m_Logic As String

    Dim m_ConfigurationType As PropertyForm.ConfigType

    ''' <summary>
    ''' WithEvents means any Handles clause tied to these fields follows whatever instance the field
    ''' holds, so replacing a control moves its handlers to the new one.
    ''' </summary>
    Dim WithEvents btnBrowse As New System.Windows.Controls.Button
    Dim WithEvents btnHelp As New System.Windows.Controls.Button
    Dim WithEvents cbPropValue As New System.Windows.Controls.CheckBox
    Dim WithEvents cmbEnum As New System.Windows.Controls.ComboBox
    ''' <summary>
    ''' Plain Dim fields like these cannot be named in Handles clauses, so any event wiring for them
    ''' would need AddHandler.
    ''' </summary>
    Dim Col1 As New System.Windows.Controls.ColumnDefinition
    Dim Grid1 As New System.Windows.Controls.Grid
    Dim lblPropDescription As New System.Windows.Controls.Label

    ''' <summary>
    ''' Friend makes this text box reachable from any code in the same assembly, not only from this
    ''' class.
    ''' </summary>
    Friend WithEvents tbPropValue As New System.Windows.Controls.TextBox
    Dim tbIsLarge As Boolean = False

    ''' <summary>
    ''' These Extended WPF Toolkit pickers are created eagerly, just like the standard controls
    ''' above.
    ''' </summary>
    Dim WithEvents dtPropValue As New Xceed.Wpf.Toolkit.DateTimePicker
    Friend WithEvents timePropValue As New Xceed.Wpf.Toolkit.TimePicker

    Dim lblUnits As New System.Windows.Controls.Label

    '*******************
    'DB Tags List
    '*******************

    Dim ListGrid As New System.Windows.Controls.Grid
    Dim rowHeaderDBTags As New System.Windows.Controls.RowDefinition
    Dim rowForTagList As New System.Windows.Controls.RowDefinition
    ''' <summary>
    ''' This field has no New, so it stays Nothing until assigned, and using its members before then
    ''' throws a NullReferenceException.
    ''' </summary>
    Dim DBFieldsGridView As System.Windows.Controls.GridView

    Dim WithEvents tbPassword As New PasswordBox
    ''' <summary>
    ''' Like the grid view above, these columns start as Nothing and must be created before use.
    ''' </summary>
    Dim LvDBColFieldName As GridViewColumn
    Dim LvDBColDataType As GridViewColumn
    Dim LvDBColInsert As GridViewColumn
    Dim LvDBColTagParmater As GridViewColumn
    Dim LvDBColTextLen As GridViewColumn
    Dim LvDataRouteDestinationTag As GridViewColumn
    Dim LvDataRouteUseSourceTag As GridViewColumn
    Dim LvDataRouteSourceTag As GridViewColumn
    Dim LvDataRouteSourceDataType As GridViewColumn
    Dim LvDataRouteSourceValue As GridViewColumn
    Dim LvDataRouteDelayTime As GridViewColumn
    Dim RecipeListGrid As New System.Windows.Controls.Grid
    ''' <summary>
    ''' These WithEvents buttons have no instance yet, so their Handles bindings take effect only
    ''' once a Button is assigned.
    ''' </summary>
    Dim WithEvents btnDeleteAllRecipeTag As Button
    Dim WithEvents btnEditRecipeField As Button
    Dim WithEvents btnCSVImportRecipeTag As Button
    Dim WithEvents btnCSVExportRecipeTag As Button
    Dim LvRecipeColFieldName As GridViewColumn
    Dim LvRecipeColDataType As GridViewColumn
    Dim LvRecipeColTagParmater As GridViewColumn

    '*******************
    'OPCServerFailOver List
    '*******************

    Dim OPCServerFailOverGrid As New System.Windows.Controls.Grid
    ''' <summary>
    ''' Unlike the alarm-group and node list views further down, this list view is not created here.
    ''' </summary>
    Dim WithEvents OPCServerFailOverListView As System.Windows.Controls.ListView
    Dim WithEvents btnAddOPCServerFailOver As Button
    Dim WithEvents btnDeleteOPCServerFailOver As Button
    Dim WithEvents btnDeleteAllOPCServerFailOver As Button
    Dim WithEvents btnCSVImportOPCServerFailOver As Button
    Dim WithEvents btnCSVExportOPCServerFailOver As Button

    Dim LvOPCServerFailOverColPrimary As GridViewColumn
    Dim LvOPCServerFailOverColBackup As GridViewColumn

    '*******************
    'AlarmGroup List
    '*******************

    Dim ListAlarmGroupGrid As New System.Windows.Controls.Grid
    Dim WithEvents AlarmGroupListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddAG As Button
    Dim WithEvents btnDeleteAG As Button
    Dim lvColAlarmGroupName As New GridViewColumn
    Dim WithEvents btnCSVImportAG As Button
    Dim WithEvents btnCSVExportAG As Button

    Dim ListAlarmNodesGrid As New System.Windows.Controls.Grid
    Dim WithEvents AlarmsNodesListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddNode As Button
    Dim WithEvents btnDeleteNode As Button
    Dim WithEvents btnDeleteAllNodes As Button
    Dim lvColNodeName As New GridViewColumn

    Dim ListLDCNodesGrid As New System.Windows.Controls.Grid
    Dim WithEvents LDCNodesListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddLDCNode As Button
    Dim WithEvents btnDeleteLDCNode As Button
    Dim WithEvents btnDeleteAllLDCNodes As Button

    Dim ListOPCAEAttrb As New System.Windows.Controls.Grid
    Dim WithEvents OPCAEAttributesListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddAttrib As Button
    Dim WithEvents btnDeleteAttrib As Button
    Dim WithEvents btnDeleteAllAttrib As Button

    Dim ListUDPClientIPGrid As New System.Windows.Controls.Grid
    Dim WithEvents UDPBroadcastListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddUDPBroadcast As Button
    Dim WithEvents btnDeleteUDPBroadcast As Button
    Dim lvColUDPBroadcastName As GridViewColumn

    Dim ListUDPReveivePortNumbersGrid As New System.Windows.Controls.Grid
    Dim WithEvents UDPReceiveListView As New System.Windows.Controls.ListView
    Dim WithEvents btnAddUDPReceive As Button
    Dim WithEvents btnDeleteUDPReceive As Button
    Dim lvColUDPReceiveName As GridViewColumn

    Dim ListSecTagGrid As New System.Windows.Controls.Grid
    ''' <summary>
    ''' As with the failover list, this list view starts as Nothing and must be created before use.
    ''' </summary>
    Dim WithEvents ListSecTagListView As System.Windows.Controls.ListView
    Dim WithEvents btnAddSecTag As Button
    Dim WithEvents btnDeleteSecTag As Button
    Dim lvColListSecTagName As New GridViewColumn
    Dim WithEvents btnCSVImportSecTag As Button
    Dim WithEvents btnCSVExportSecTag As Button


    ''' <summary>
    ''' These flags are not initialized here, so each one starts False.
    ''' </summary>
    Dim m_TemplateLoaded As Boolean

    Dim m_RefreshMe As Boolean
    Dim m_IsChecked As Boolean
    Dim m_IsEnabled As Boolean

    Dim m_Visible As Boolean
    Dim m_AddedToHorizonalStack As Boolean

    ''' <summary>
    ''' The body is empty, but the base Control constructor and every field initializer above still
    ''' run each time an instance is created.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
