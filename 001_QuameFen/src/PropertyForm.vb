' A templated WPF control that edits configuration and chooses between a tree view and a flat list
' view for its items. OnApplyTemplate looks up the named parts of the control template and stores
' them in fields, binds the two toolbars, applies the current configuration and, on first use,
' refreshes the runtime status label. ConfigurationType decides which of TV and LV is shown. For
' group-capable types, SetItemsToList turns dotted item names into a folder tree, and otherwise
' fills LV with one entry per name. Most public and private properties wrap dependency properties,
' while LicenseStatus and RuntimeStatus keep plain fields and refresh their labels when set.
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MahApps.Metro.Controls
Imports FENREVEL_DriverLibrary
Imports System.Linq
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

Partial Public Class PropertyForm
    Inherits Control

    ''' <summary>
    ''' Backing value for LicenseStatus; its setter calls UpdateLicenseStatus after storing it.
    ''' </summary>
    Private m_LicenseStatus As String
    Private m_RuntimeStatus As Boolean

    ''' <summary>
    ''' Becomes True at the end of OnApplyTemplate, once every template part has been looked up and
    ''' ConfigPropChanged has run.
    ''' </summary>
    Private m_AppConfigurationSet As Boolean

    ''' <summary>
    ''' TagContextMenu is attached to the content of every LV entry that SetItemsToList creates.
    ''' </summary>
    Private WithEvents TagContextMenu, GroupContextMenu, RootGroupContextMenu As ContextMenu


    ''' <summary>
    ''' The template must define every part that is dereferenced here (ProgressRing, ToolBar1,
    ''' ToolBar2, lblRuntimeStatus, btnSearchTag), because FindName returns Nothing for a missing
    ''' name and the next member access would then throw.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        btnAddGroup = DirectCast(Template.FindName("btnAddGroup", Me), Button)
        btnAddTag = DirectCast(Template.FindName("btnAddTag", Me), Button)
        btnSearchTag = DirectCast(Template.FindName("btnSearchTag", Me), Button)
        txtBoxSearchTag = DirectCast(Template.FindName("txtBoxSearchTag", Me), TextBox)

        btnApplyChanges = DirectCast(Template.FindName("btnApplyChanges", Me), Button)
        btnClearForm = DirectCast(Template.FindName("btnClearForm", Me), Button)
        colClearForm = DirectCast(Template.FindName("colClearForm", Me), ColumnDefinition)
        btnSelectNetworkNode = DirectCast(Template.FindName("btnSelectNetworkNode", Me), Button)
        btnEditNetworkNode = DirectCast(Template.FindName("btnEditNetworkNode", Me), Button)
        btnSelectLiveDataCloud = DirectCast(Template.FindName("btnSelectLiveDataCloud", Me), Button)
        cbNetworkNode = DirectCast(Template.FindName("cbNetworkNode", Me), ComboBox)
        cbLiveDataCloud = DirectCast(Template.FindName("cbLiveDataCloud", Me), ComboBox)
        labelLiveDataCloud = DirectCast(Template.FindName("labelLiveDataCloud", Me), Label)

        tbBackupPort = DirectCast(Template.FindName("tbBackupPort", Me), TextBox)
        tbTCPPort = DirectCast(Template.FindName("tbTCPPort", Me), TextBox)
        tbTCPPortLicenseHost = DirectCast(Template.FindName("tbTCPPortLicenseHost", Me), TextBox)
        cbBackupPort = DirectCast(Template.FindName("cbBackupPort", Me), Label)
        cbTCPPort = DirectCast(Template.FindName("cbTCPPort", Me), Label)

        GridProps = DirectCast(Template.FindName("GridProps", Me), Grid)
        grdPropRow = DirectCast(Template.FindName("grdPropRow", Me), RowDefinition)
        namePropRow = DirectCast(Template.FindName("namePropRow", Me), RowDefinition)
        grdPropSecurityRow = DirectCast(Template.FindName("grdPropSecurityRow", Me), RowDefinition)
        tagSearchRow = DirectCast(Template.FindName("tagSearchRow", Me), RowDefinition)

        lblLicense = DirectCast(Template.FindName("lblLicense", Me), Label)
        lblRuntimeStatus = DirectCast(Template.FindName("lblRuntimeStatus", Me), Label)
        lblSelectedTag = DirectCast(Template.FindName("lblSelectedTag", Me), TextBox)
        LV = DirectCast(Template.FindName("LV", Me), ListView)
        LeftPaneCol = DirectCast(Template.FindName("LeftPaneCol", Me), ColumnDefinition)
        RightPaneCol = DirectCast(Template.FindName("RightPaneCol", Me), ColumnDefinition)
        gridSplitter = DirectCast(Template.FindName("gridSplitter", Me), GridSplitter)
        Leftpane = DirectCast(Template.FindName("Leftpane", Me), Grid)
        HelpFlyout = DirectCast(Template.FindName("HelpFlyout", Me), Flyout)
        FlyoutHelp = DirectCast(Template.FindName("FlyoutHelp", Me), TextBox)
        ToolBar1 = DirectCast(Template.FindName("ToolBar1", Me), ToolBar)
        ToolBar2 = DirectCast(Template.FindName("ToolBar2", Me), ToolBar)

        ProgressRing = DirectCast(Template.FindName("ProgressRing", Me), ProgressRing)
        ProgressRing.Visibility = Visibility.Collapsed

        Call AddToolBarControls()

        ToolBar1.ItemsSource = m_Tools
        ToolBar2.ItemsSource = m_Tools2

        ' Runs only after all parts are found and the toolbars are bound, so it can use any of
        ' them.
        ConfigPropChanged()

        m_AppConfigurationSet = True

        ' Tag is an Object, and in VB an unset Tag (Nothing) compares equal to "", so the status
        ' refresh happens on the first template application only; later applications see "Select"
        ' and skip it.
        If lblRuntimeStatus.Tag = "" Then
            lblRuntimeStatus.Tag = "Select"
            UpdateLabelWelreZoServiceStatus()
        End If

        ' FENREVEL-4212 Update the search button based on theme
        If DarkTheme = False Then
            ' Only the light theme swaps the icon, loading it from the application's own resources
            ' through a pack URI.
            Dim bi As New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,/graphicsLight/search.png"))
            If btnSearchTag.Content IsNot Nothing Then
                ' This is a late-bound call that expects the button content to be a panel whose
                ' first child has a Source property, such as an Image.
                btnSearchTag.Content.Children(0).Source = bi
            End If
        End If

        ' Focus() succeeds only on a focusable element, so Focusable is set first.
        Me.Focusable = True
        Me.Focus()
    End Sub

    ''' <summary>
    ''' For example, Tags shows TV, UDPReceive hides both views, License shows LV, and Drivers shows
    ''' TV when m_IsGroupsMode is True and LV otherwise.
    ''' </summary>
    Private Sub SetLVTVVisibility()
        Select Case ConfigurationType
            Case ConfigType.Tags, ConfigType.SystemErrors
                TV.Visibility = Visibility.Visible
                LV.Visibility = Visibility.Collapsed
            Case ConfigType.UDPBraodcast, ConfigType.UDPReceive
                TV.Visibility = Visibility.Collapsed
                LV.Visibility = Visibility.Collapsed
            Case ConfigType.AlarmAndEvents, ConfigType.LiveDataCloud, ConfigType.Options, ConfigType.SystemStatus,
                 ConfigType.License, ConfigType.ContainerHostLicense
                TV.Visibility = Visibility.Collapsed
                LV.Visibility = Visibility.Visible
            Case Else
                If m_IsGroupsMode Then
                    TV.Visibility = Visibility.Visible
                    LV.Visibility = Visibility.Collapsed
                Else
                    TV.Visibility = Visibility.Collapsed
                    LV.Visibility = Visibility.Visible
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Switches group-capable types into groups mode; nothing here ever sets m_IsGroupsMode back to
    ''' False.
    ''' </summary>
    Private Sub SetIsGroupsMode()
        Select Case ConfigurationType

            Case ConfigType.Drivers,
                ConfigType.DataLogging,
                ConfigType.AlarmLogging,
                ConfigType.AlarmNotification,
                ConfigType.Reports,
                ConfigType.Recipe,
                ConfigType.Security, ConfigType.Users, ConfigType.DataRoute

                Dim oldModeIsGroups As Boolean = m_IsGroupsMode
                If Not m_IsGroupsMode Then   'switch modes - from not groups to groups
                    ' Drops the child at index 5 when there is one, then appends TV at grid row 1
                    ' spanning five columns.
                    If Leftpane.Children.Count > 5 Then
                        Leftpane.Children.RemoveAt(5)
                    End If
                    TV.SetValue(Grid.RowProperty, 1)
                    TV.SetValue(Grid.ColumnSpanProperty, 5)
                    Leftpane.Children.Add(TV)
                End If
                m_IsGroupsMode = True
                ' Visibility is recomputed only on a real change, so repeated calls from
                ' SetItemsToList leave the layout alone after the first one.
                If oldModeIsGroups <> m_IsGroupsMode Then 'mode
                    SetLVTVVisibility()
                End If

            Case Else  'do not set anything
        End Select

    End Sub

    ''' <summary>
    ''' Holds the same case list as SetIsGroupsMode, so the two must be edited together.
    ''' </summary>
    Private Function CanBeGroupsMode() As Boolean
        Select Case ConfigurationType
            Case ConfigType.Drivers,
                ConfigType.DataLogging,
                ConfigType.AlarmLogging,
                ConfigType.AlarmNotification,
                ConfigType.Reports,
                ConfigType.Recipe,
                ConfigType.Security, ConfigType.Users, ConfigType.DataRoute
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Sub SetItemsToList(ByVal itemNames() As String)
        'set groups/tags lists for configurations

        For Each tagname As String In itemNames
            ' Any dotted name asks for groups mode, but SetIsGroupsMode ignores types that cannot
            ' be grouped, so their dotted names still fall through to the flat list.
            If tagname.Contains(".") Then
                SetIsGroupsMode()
            End If
        Next

        If m_IsGroupsMode Then

            For Each full_name In itemNames
                ' For example, "Area1.Pump.Speed" gives two folder nodes tagged "@#+Folder"
                ' ("Area1", then "Pump") and a leaf "Speed" tagged with the full name.
                ' "Area1.Pump.Flow" then reuses both folders, and a name without a dot becomes a
                ' root-level leaf.
                Dim parts() As String = full_name.Split("."c)

                'current tree view item
                Dim loopItem As ItemsControl = TV

                For loopIndex As Integer = 0 To parts.Length - 1
                    Dim current_part As String = parts(loopIndex)
                    Dim isGroup As Boolean = loopIndex < parts.Length - 1

                    Dim currentNodeTag As String = If(isGroup, "@#+Folder", full_name)

                    ' m_ListOfGroups receives each full leaf name once, and duplicates are
                    ' skipped.
                    If Not isGroup AndAlso Not m_ListOfGroups.Contains(full_name) Then
                        m_ListOfGroups.Add(full_name)
                    End If

                    'look for the current node in the current item level/leve;
                    Dim foundNode As TreeViewItem = Nothing

                    For Each item As TreeViewItem In loopItem.Items
                        ' A match needs both Tag and Header, so a folder and a leaf with the same
                        ' text at one level stay separate nodes.
                        If item.Tag = currentNodeTag AndAlso item.Header.ToString = current_part Then
                            foundNode = item
                            Exit For
                        End If
                    Next
                    'end look

                    'node should be added
                    If foundNode Is Nothing Then
                        foundNode = New TreeViewItem With {.Header = current_part}
                        foundNode.Tag = currentNodeTag
                        loopItem.Items.Add(foundNode)
                    End If

                    'go deeper
                    loopItem = foundNode
                Next

            Next
        Else
            For Each tagname As String In itemNames
                If Me.ConfigurationType = ConfigType.Drivers Then
                    Dim drvLbl As New Label
                    drvLbl.Style = DirectCast(FindResource("LabelStyleDriver"), Style)
                    Dim displayname As String = tagname
                    ' A WPF Label treats the first single underscore as an access-key marker, so
                    ' "My_Drv" would display as "MyDrv". With the prefix, "_My_Drv" displays as
                    ' "My_Drv" and the key goes to "M".
                    If displayname.Contains("_") Then
                        displayname = "_" & displayname
                    End If
                    drvLbl.Content = displayname
                    drvLbl.ContextMenu = TagContextMenu
                    Dim drvLI As New ListViewItem()
                    ' Tag keeps the raw name, without the display prefix.
                    drvLI.Tag = tagname
                    drvLI.Content = drvLbl
                    LV.Items.Add(drvLI)
                Else 'Common behaviour
                    ' A TextBlock does not process access keys, so names are shown unchanged here.
                    Dim tn As New TextBlock()
                    tn.Text = tagname
                    tn.ContextMenu = TagContextMenu
                    Dim li As New ListViewItem
                    li.Tag = tagname
                    li.Content = tn
                    LV.Items.Add(li)
                End If
            Next
            ' LV is forced visible here whatever SetLVTVVisibility chose earlier.
            LV.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The setter also recolors every time-input value in m_controls: white for dark, black for
    ''' light. A binding or XAML that sets DarkTheme_Property directly bypasses this CLR setter, so
    ''' the recoloring would not run.
    ''' </summary>
    Public Property DarkTheme As Boolean
        Get
            Return CBool(GetValue(DarkTheme_Property))
        End Get
        Set(value As Boolean)
            SetValue(DarkTheme_Property, value)

            For Each p In m_controls.Values
                If p.Prop.PropInputType = ClassProperty.ePropInputType.Time Then
                    If value Then
                        p.timePropValue.Foreground = Brushes.White
                    Else
                        p.timePropValue.Foreground = Brushes.Black
                    End If
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Thin wrapper over NetworkNode_Property.
    ''' </summary>
    Public Property SelectedNetworkNode As String
        Get
            Return CStr(GetValue(NetworkNode_Property))
        End Get
        Set(value As String)
            SetValue(NetworkNode_Property, value)
        End Set
    End Property

    ''' <summary>
    ''' A plain field rather than a dependency property, so it cannot be a binding target; each
    ''' assignment refreshes the license label.
    ''' </summary>
    Public Property LicenseStatus As String
        Get
            Return m_LicenseStatus
        End Get
        Set(value As String)
            m_LicenseStatus = value
            UpdateLicenseStatus()
        End Set
    End Property

    ''' <summary>
    ''' The setter only stores the value. SetIsGroupsMode, CanBeGroupsMode and SetLVTVVisibility
    ''' read it to decide the layout.
    ''' </summary>
    Public Property ConfigurationType As ConfigType
        Get
            Return CType(GetValue(ConfigurationType_Property), ConfigType)
        End Get
        Set(value As ConfigType)
            SetValue(ConfigurationType_Property, value)
        End Set
    End Property


    ''' <summary>
    ''' Each assignment calls UpdateRuntimeStatus, even when the value is unchanged.
    ''' </summary>
    Public Property RuntimeStatus As Boolean
        Get
            Return m_RuntimeStatus
        End Get
        Set(ByVal value As Boolean)
            m_RuntimeStatus = value
            UpdateRuntimeStatus()
        End Set
    End Property

    ''' <summary>
    ''' Items go into m_Tools, which OnApplyTemplate uses as the ItemsSource of ToolBar1.
    ''' </summary>
    Public Sub AddTool(NewTool As Control)
        m_Tools.Add(NewTool)
    End Sub

    ''' <summary>
    ''' Items go into m_Tools2, the ItemsSource of ToolBar2.
    ''' </summary>
    Public Sub AddTool2(NewTool As Control)
        m_Tools2.Add(NewTool)
    End Sub

    ''' <summary>
    ''' The getter casts the stored value straight to List(Of ClassProperty), so only that type may
    ''' be stored in Props_Property.
    ''' </summary>
    Private Property Props As List(Of ClassProperty)
        Get
            Return CType(GetValue(Props_Property), List(Of ClassProperty))
        End Get
        Set(value As List(Of ClassProperty))
            SetValue(Props_Property, value)
        End Set
    End Property

    Private Property Tags As String()
        Get
            Return CType(GetValue(Tags_Property), String())
        End Get
        Set(value As String())
            SetValue(Tags_Property, value)
        End Set
    End Property

    Private Property RemoteNode As String
        Get
            Return CStr(GetValue(RemoteNode_Property))
        End Get
        Set(value As String)
            SetValue(RemoteNode_Property, value)
        End Set
    End Property

End Class
