' Declares the state of a WPF control, PropertyForm, whose buttons, text boxes, combo boxes, tree
' view, list view, grid rows and columns, timers and collections are all created as field
' initializers each time an instance is made. Six dependency properties are registered on the
' type, each with a default value and a shared change callback, so values set from XAML or
' bindings reach the control through those callbacks. A shared constructor runs once before the
' type is first used. It points WPF at a default style keyed by this type and creates one GUID
' string shared by every instance.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Windows
Imports System.Net.Http
Imports Microsoft.Win32
Imports System.IO.Compression.ZipFile
Imports System.Security.Cryptography
Imports System.Windows.Controls
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.IO.Compression
Imports System.Threading
Imports QuameFen.PropertyForm
Imports FENREVEL_DriverLibrary
Imports System.Text.RegularExpressions

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    Dim m_RootNameTag As String = "!@#*^%gxrzbt*&%Tag"
    Dim m_RootNameGroup As String = "!@#*^%gxrzbt*&%Group"
    Dim m_TagControlType As String = "System.Windows.Controls.ContentControl"
    Dim m_ToolTipStyleLoaded As Boolean
    ''' <summary>
    ''' WithEvents lets methods attach to this button's events through Handles clauses; the button
    ''' exists from construction, before any layout.
    ''' </summary>
    Friend WithEvents btnShapeSystemError As Button = New Button
    Friend PreSelectNode As Boolean = False
    Friend m_SelectedNetworkNode As String = "localhost"
    Friend m_RemoteSCADAHostNameSelected As String = ""
    Dim m_BackupPortNumber As Integer = 58737
    Dim m_TCPPortNumber As Integer = 58727
    Dim m_TCPPortNumberLicenseHost As Integer = 58729
    Friend m_IsWinOS As Boolean = False
    Friend m_IsLinuxOS As Boolean = False
    Friend m_FENREVELAssemblyVersion As String = ""
    Friend m_FENREVELWorkingDirectory As String = ""
    ''' <summary>
    ''' ObservableCollection raises CollectionChanged on each add or remove, so any ItemsControl
    ''' bound to these lists updates without a manual refresh.
    ''' </summary>
    Dim m_NetworkNodesList As New System.Collections.ObjectModel.ObservableCollection(Of String)
    Dim m_Tools As New System.Collections.ObjectModel.ObservableCollection(Of System.Windows.Controls.Control)
    Dim m_Tools2 As New System.Collections.ObjectModel.ObservableCollection(Of System.Windows.Controls.Control)
    Dim m_LoadSaveHandlerAdded As Boolean
    Dim m_Props As New System.Collections.Generic.List(Of ClassProperty)
    Dim m_LoadingProperites As Boolean = True
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the thread that created it, here the UI thread, so
    ''' handlers can touch controls directly without Dispatcher calls.
    ''' </summary>
    Private WithEvents m_UpdateValueTimer As New Forms.Timer
    Private WithEvents TimerGetSystemStatus As New Forms.Timer
    Dim m_AutoLoadCalled As Boolean = False
    Dim m_ToolbarLoadedOnce As Boolean = False
    Dim m_InUpdateValueTimer As Boolean
    Dim m_LastSelectedTagName As String = ""
    Friend m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    Dim m_LastSelectedReferenceGroup As String = ""
    Friend m_ApplyChanges As Boolean = False
    Dim m_TagSelected As Boolean = False
    Dim m_SelectedGroup As String = ""
    Dim WithEvents frmBrowseMultipleOPCItems As FormBrowseMultipleOPCItems
    Dim WithEvents frmBrowseMultipleOPCUAItems As FormBrowseMultipleOPCUAItems
    Dim ShapeSystemError As New Shapes.Polygon
    Dim btnStartRuntime As New Button
    Private WithEvents cbLicenseHost As New CheckBox
    ''' <summary>
    ''' With As New on a list of names, Visual Basic creates a separate Button for each variable, so
    ''' these six buttons are distinct objects.
    ''' </summary>
    Dim btnLoad, btnSave, btnCSVImport, btnCSVExport, btnReportDesigner, btnOneClickImport As New Button
    Dim cbBackupPort, cbTCPPort As New Label
    Dim btnLiveGridView As New Button
    Dim m_ServiceStartHandlerAdded As Boolean
    Dim m_SecEnableList As New Hashtable
    Dim m_SecDisableList As New Hashtable
    Dim txtBoxSearchTag As New TextBox
    Private WithEvents btnSearchTag As New Button
    Friend WithEvents btnAddGroup As New Button
    Friend WithEvents btnAddTag As New Button
    Friend WithEvents btnApplyChanges As New Button
    Friend WithEvents btnClearForm As New Button
    Friend WithEvents btnSelectLiveDataCloud As New Button
    Friend WithEvents btnSelectNetworkNode As New Button
    Friend LDCIsSelected As Boolean = False
    Friend WithEvents btnEditNetworkNode As New Button
    Private WithEvents tbTCPPort As New TextBox
    Private WithEvents tbTCPPortLicenseHost As New TextBox
    Private WithEvents cbNetworkNode As New ComboBox
    Private WithEvents cbLiveDataCloud As New ComboBox
    Dim labelLiveDataCloud As New Label
    Private WithEvents tbBackupPort As New TextBox
    Private WithEvents ProgressRing As New MahApps.Metro.Controls.ProgressRing
    Dim GridProps As New Grid
    Dim grdPropSecurityRow As New RowDefinition
    Dim tagSearchRow As New RowDefinition
    Dim grdPropRow As New RowDefinition
    Dim namePropRow As New RowDefinition
    ''' <summary>
    ''' Each of the two labels gets its own new Label instance.
    ''' </summary>
    Dim lblLicense, lblRuntimeStatus As New Label
    Dim m_PrevStatusTag As String = ""
    Dim lblSelectedTag As New TextBox
    Dim colClearForm As New ColumnDefinition
    Private WithEvents LV As New ListView
    Private WithEvents TV As New TreeView
    Dim m_IsGroupsMode As Boolean = False
    ''' <summary>
    ''' SortedSet keeps group names unique and ordered by the default string comparer; adding a name
    ''' already present is ignored and returns False.
    ''' </summary>
    Dim m_ListOfGroups As New SortedSet(Of String)
    Dim HelpFlyout As New MahApps.Metro.Controls.Flyout
    Dim FlyoutHelp As New TextBox
    Dim ToolBar1 As New ToolBar
    Dim ToolBar2 As New ToolBar
    Dim Leftpane As New Grid
    Dim LeftPaneCol As New ColumnDefinition
    Dim RightPaneCol As New ColumnDefinition
    Dim gridSplitter As New GridSplitter
    ''' <summary>
    ''' Dictionary.Add throws ArgumentException for a key already present, while assigning through
    ''' the indexer replaces the existing entry.
    ''' </summary>
    Friend m_controls As New Dictionary(Of String, FENREVELProp)
    Dim m_DefaultProps As New System.Collections.Generic.List(Of ClassProperty)
    Dim m_TagTreeViewItems As New Dictionary(Of String, FrameworkElement)
    Dim m_TagImagesList As Hashtable = New Hashtable
    Dim m_TreeViewLastSelectedTag As String = ""
    Dim m_LastSelectedCC As ContentControl
    Dim skipSelectChange As Boolean = False
    Dim m_TreeViewLastSelectedGroup As TreeViewItem
    Dim m_TVIChangeHandled As Boolean
    Dim m_LastUDI_Update As Integer = -1
    Public m_LastTagServiceSelected As String
    Dim _TagOrGroupBeingAdded As TreeViewItem
    Friend m_DBLastItemSeleted As TreeViewItem
    Friend m_LastDBServiceSelected As String
    Dim m_UpKey As Boolean
    Dim m_DownKey As Boolean
    Dim m_LiveDataCloudAdd As Boolean
    Dim LicenseTries As Integer = 0
    Friend SetAsLicenseHost As Boolean = False
    Dim QRCode_Image As Image = New Image
    Dim m_DownloadFENREVELUpdateZipSubDirectory As String
    Dim m_DownloadFENREVELEngineZipSubDirectory As String
    ''' <summary>
    ''' These arrays stay Nothing until assigned, so reading Length or indexing them before then
    ''' throws NullReferenceException.
    ''' </summary>
    Friend Enum_DataTypes As String()
    Friend Enum_OPCUAIdTypes As String()
    Friend Enum_ABLogixDataTypes As String()
    ''' <summary>
    ''' Registered under the name "DarkTheme" with default True; the callback fires only when the
    ''' effective value changes, not for the default itself.
    ''' </summary>
    Public Shared ReadOnly DarkTheme_Property As DependencyProperty = DependencyProperty.Register("DarkTheme", GetType(Boolean), GetType(PropertyForm), New PropertyMetadata(True, New PropertyChangedCallback(AddressOf DarkThemePropertyChanged)))
    ''' <summary>
    ''' Registered under the name "SelectedNetworkNode" with default "localhost", the same value
    ''' m_SelectedNetworkNode starts with.
    ''' </summary>
    Public Shared ReadOnly NetworkNode_Property As DependencyProperty = DependencyProperty.Register("SelectedNetworkNode", GetType(String), GetType(PropertyForm), New PropertyMetadata("localhost", New PropertyChangedCallback(AddressOf NetworkNodePropertyChanged)))
    ''' <summary>
    ''' Defaults to ConfigType.None, so the callback first runs when another configuration type is
    ''' assigned.
    ''' </summary>
    Public Shared ReadOnly ConfigurationType_Property As DependencyProperty = DependencyProperty.Register("ConfigurationType", GetType(ConfigType), GetType(PropertyForm), New PropertyMetadata(ConfigType.None, New PropertyChangedCallback(AddressOf ConfigTypePropertyChanged)))
    ''' <summary>
    ''' The default is Nothing, so code reading Props must handle a missing list until one is set.
    ''' </summary>
    Public Shared ReadOnly Props_Property As DependencyProperty = DependencyProperty.Register("Props", GetType(System.Collections.Generic.List(Of ClassProperty)), GetType(PropertyForm), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf PropsPropertyChanged)))
    ''' <summary>
    ''' Like Props, Tags starts as Nothing; assigning a new array raises the callback, but changing
    ''' elements inside the same array does not.
    ''' </summary>
    Public Shared ReadOnly Tags_Property As DependencyProperty = DependencyProperty.Register("Tags", GetType(String()), GetType(PropertyForm), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TagsPropertyChanged)))
    Public Shared ReadOnly RemoteNode_Property As DependencyProperty = DependencyProperty.Register("RemoteNode", GetType(String), GetType(PropertyForm), New PropertyMetadata("", New PropertyChangedCallback(AddressOf RemoteNodePropertyChanged)))
    Friend m_DoNotShowLogIn As Boolean = False
    ''' <summary>
    ''' Bubble routing sends this event from the source element up through each ancestor until a
    ''' handler marks it handled.
    ''' </summary>
    Public Shared ReadOnly ClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(System.Windows.Controls.Button))
    Dim searchdeep As Boolean = True
    Dim searchstartfound As Boolean = False
    Dim searchterm As String = ""
    ''' <summary>
    ''' Starts at the moment the instance is constructed, giving later time comparisons a base
    ''' value.
    ''' </summary>
    Dim LastSearch As DateTime = Date.Now


    ''' <summary>
    ''' The body is empty, but every field initializer above still runs before it, so all controls
    ''' and collections exist once New returns.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A shared constructor runs once per process, before the first instance is created or any
    ''' shared member is used.
    ''' </summary>
    Shared Sub New()
        ' Any exception here is caught and discarded, so type initialization always completes,
        ' even if one of the two steps fails.
        Try


            ' Overriding the default style key makes WPF look for a style whose key is the
            ' PropertyForm type instead of inheriting Control's style.
            DefaultStyleKeyProperty.OverrideMetadata(GetType(PropertyForm), New FrameworkPropertyMetadata(GetType(PropertyForm)))
            ' Because this runs in the shared constructor, m_GUID is set once and every instance
            ' sees the same value.
            m_GUID = System.Guid.NewGuid.ToString

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' ArrayList stores items as Object, so each read needs a cast or conversion to its real type.
    ''' </summary>
    Private m_AllTagsFromService As New ArrayList

End Class
