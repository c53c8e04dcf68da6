' Reacts to changes of the form's dependency properties and to selection in the tree, and reshapes
' the form to match. The shared property-changed callbacks forward to instance methods.
' ConfigPropChanged rebuilds toolbar captions, pane widths and Load/Save click handlers for the
' current ConfigurationType. TV_SelectedItemChanged records the last selected tag or group and, in
' groups mode, calls LoadSelectedGroupItem, which settles pending edits before filling the
' property grid. The dark-theme callback reruns CheckSetUpUIProps, which refreshes tabs, the tree
' and the service connection. These paths share the m_TreeViewLastSelected*, m_ApplyChanges,
' m_NameChanged, m_LoadingProperites and m_LoadSaveHandlerAdded fields.
Imports System.ComponentModel
Imports System.Windows.Markup.XamlReader
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.IO.File
Imports System.Reflection
Imports System.Security.Cryptography

Imports Newtonsoft.Json

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.Oid
Imports QuameFen.OPCClassic
Imports System.Net.Configuration
Imports Xceed.Wpf.Toolkit
Imports Microsoft.Win32
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Point = System.Windows.Point
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Xaml
Imports System.Windows.Automation
Imports System.Runtime.Serialization.Formatters.Binary
Imports ProtoBuf
Imports ProtoBuf.Serializers
Imports ProtoBuf.ProtoContractAttribute
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Net.Security
Imports System.Web.Services.Description
Imports QuameFen.FENREVELService
Imports FENREVEL_DriverLibrary
Imports Color = System.Windows.Media.Color
Imports ColorConverter = System.Windows.Media.ColorConverter
Imports System.Windows.Media.Animation
Imports System.Reflection.Emit

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Private Triggered Events"
    ''' <summary>
    ''' Lays out the shared form for the current ConfigurationType and is reached through
    ''' ConfigTypePropertyChanged. Most branches follow one pattern: set the Add/Delete captions,
    ''' disable Add, Delete and Clear until a selection enables them, hide the selected-item label,
    ''' attach that type's Load/Save handlers, and show the toolbars. This method only ever sets
    ''' m_LoadSaveHandlerAdded to True, so a later ConfigurationType change here keeps whichever
    ''' Load/Save handlers were attached first.
    ''' </summary>
    Private Sub ConfigPropChanged()

        ' Once m_AppConfigurationSet is True, the whole layout step is skipped, so nothing below
        ' changes on later ConfigurationType changes.
        If m_AppConfigurationSet Then Exit Sub

        ' Runs before the type-specific branch so that the branch settings below are applied last
        ' and win for the controls they both touch.
        SetLVTVVisibility()

        If Me.ConfigurationType = PropertyForm.ConfigType.AlarmAndEvents Then
            btnAddTag.Content = "Add Server"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Server"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            ' Without this guard, each pass through ConfigPropChanged would add another
            ' subscription, and one click would then run the load or save routine several times.
            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadAlarmAndEventConfiguration
                AddHandler btnSave.Click, AddressOf SaveAlarmAndEventConfiguration
                m_LoadSaveHandlerAdded = True
            End If

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.AlarmLogging Then
            btnAddTag.Content = "Add Group"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Group"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadAlarmLogConfiguration
                AddHandler btnSave.Click, AddressOf SaveAlarmLogConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ' Toolbars and the license label are set visible in the branches that use them; the
            ' Tags branch leaves them as they already are.
            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.AlarmNotification Then
            btnAddTag.Content = "Add Group"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Group"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadAlarmNotificationConfiguration
                AddHandler btnSave.Click, AddressOf SaveAlarmNotificationConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.DataLogging Then
            btnAddTag.Content = "Add Group"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Group"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadDataLogConfiguration
                AddHandler btnSave.Click, AddressOf SaveDataLogConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Drivers Then
            btnAddTag.Content = "Add Driver"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Driver"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                ' Drivers is wired to the same tag Load/Save routines as the Tags branch.
                AddHandler btnLoad.Click, AddressOf LoadTagConfiguration
                AddHandler btnSave.Click, AddressOf SaveTagConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.License Then

            ' License hides the Add/Delete buttons instead of renaming them and attaches no
            ' Load/Save handlers, since Load and Save are hidden as well.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""
            btnLoad.Visibility = Windows.Visibility.Collapsed
            btnSave.Visibility = Windows.Visibility.Collapsed

            ' A zero-width left column removes the tree pane, and the splitter is hidden because
            ' there is nothing left to resize. The null check guards the case where LeftPaneCol
            ' has not been created.
            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed

            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible

            lblLicense.Visibility = Windows.Visibility.Visible
            btnApplyChanges.Visibility = Windows.Visibility.Collapsed
            btnClearForm.Visibility = Windows.Visibility.Collapsed

            ' Zero width removes the space the hidden Clear button would still take up in the
            ' grid.
            colClearForm.Width = New Windows.GridLength(0)

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.ContainerHostLicense Then

            ' Same layout as License, plus the port swap below.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""
            btnLoad.Visibility = Windows.Visibility.Collapsed
            btnSave.Visibility = Windows.Visibility.Collapsed

            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible

            lblLicense.Visibility = Windows.Visibility.Visible
            btnApplyChanges.Visibility = Windows.Visibility.Collapsed
            btnClearForm.Visibility = Windows.Visibility.Collapsed

            colClearForm.Width = New Windows.GridLength(0)

            ' Standard and backup TCP port fields and the runtime start button are hidden, and
            ' only the license-host port box is shown.
            tbTCPPort.Visibility = Windows.Visibility.Collapsed
            tbBackupPort.Visibility = Windows.Visibility.Collapsed
            cbTCPPort.Visibility = Windows.Visibility.Collapsed
            cbBackupPort.Visibility = Windows.Visibility.Collapsed
            btnStartRuntime.Visibility = Windows.Visibility.Collapsed
            tbTCPPortLicenseHost.Visibility = Windows.Visibility.Visible


        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.LiveDataCloud Then
            ' LiveDataCloud items have their Name field hidden when loaded; see
            ' LoadSelectedGroupItem.
            btnAddTag.Content = "Add LDC"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete LDC"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadLiveDataCloudConfiguration
                AddHandler btnSave.Click, AddressOf SaveLiveDataCloudConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Options Then

            ' Options gets the License layout without the Clear column change and attaches no
            ' Load/Save handlers.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""
            btnLoad.Visibility = Windows.Visibility.Collapsed
            btnSave.Visibility = Windows.Visibility.Collapsed
            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Recipe Then

            ' Recipe follows the same group-editing pattern as Alarm Logging, with its own
            ' captions and handlers.
            btnAddTag.Content = "Add Recipe"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Recipe"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadRecipeConfiguration
                AddHandler btnSave.Click, AddressOf SaveRecipeConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible
        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.DataRoute Then
            ' DataRoute reuses the group captions but has its own load/save routines.
            btnAddTag.Content = "Add Group"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Group"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadDataRouteConfiguration
                AddHandler btnSave.Click, AddressOf SaveDataRouteConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Reports Then

            ' Reports follows the same pattern with report captions.
            btnAddTag.Content = "Add Report"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Report"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadReportConfiguration
                AddHandler btnSave.Click, AddressOf SaveReportConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible


        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Security Then

            ' Security and Users both attach the security Load/Save routines, so either view saves
            ' the same configuration.
            btnAddTag.Content = "Add Group"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete Group"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadSecurityConfiguration
                AddHandler btnSave.Click, AddressOf SaveSecurityConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.SystemErrors Then

            ' SystemErrors collapses the right (property) column instead of the left one, leaving
            ' only the tree-side pane visible.
            RightPaneCol.Width = New System.Windows.GridLength(0)

            gridSplitter.Visibility = Windows.Visibility.Collapsed

            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""
            btnLoad.Visibility = Windows.Visibility.Collapsed
            btnSave.Visibility = Windows.Visibility.Collapsed
            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible

            lblLicense.Visibility = Windows.Visibility.Visible
            btnApplyChanges.Visibility = Windows.Visibility.Collapsed
            btnClearForm.Visibility = Windows.Visibility.Collapsed

            colClearForm.Width = New Windows.GridLength(0)

            ' When SetAsLicenseHost is True, the port controls switch the same way as in
            ' ContainerHostLicense.
            If SetAsLicenseHost Then
                tbTCPPort.Visibility = Windows.Visibility.Collapsed
                tbBackupPort.Visibility = Windows.Visibility.Collapsed
                cbTCPPort.Visibility = Windows.Visibility.Collapsed
                cbBackupPort.Visibility = Windows.Visibility.Collapsed
                btnStartRuntime.Visibility = Windows.Visibility.Collapsed
                tbTCPPortLicenseHost.Visibility = Windows.Visibility.Visible
            End If

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.SystemStatus Then

            ' SystemStatus uses the License layout: a right pane only, with no add, delete, load,
            ' save, apply or clear controls.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""
            btnLoad.Visibility = Windows.Visibility.Collapsed
            btnSave.Visibility = Windows.Visibility.Collapsed

            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed
            End If


            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible

            lblLicense.Visibility = Windows.Visibility.Visible
            btnApplyChanges.Visibility = Windows.Visibility.Collapsed
            btnClearForm.Visibility = Windows.Visibility.Collapsed

            colClearForm.Width = New Windows.GridLength(0)

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Tags Then

            ' Tags keeps Add Group as a second add action instead of a delete. It hides only the
            ' Clear button and leaves the selected-item label and toolbars unchanged.
            btnAddTag.Content = "Add Tag"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Add Group"
            btnAddGroup.IsEnabled = False

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadTagConfiguration
                AddHandler btnSave.Click, AddressOf SaveTagConfiguration
                m_LoadSaveHandlerAdded = True
            End If
            btnClearForm.Visibility = Windows.Visibility.Collapsed
            colClearForm.Width = New Windows.GridLength(0)

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.UDPBraodcast Then

            ' UDP broadcast has no Add/Delete, but it still gets Load/Save handlers, and the left
            ' pane is removed.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadUDPBroacastConfiguration
                AddHandler btnSave.Click, AddressOf SaveUDPBroacastConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed
            End If

        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.UDPReceive Then

            ' UDP receive uses the same layout as UDP broadcast, with its own load/save routines.
            btnAddTag.Visibility = Windows.Visibility.Collapsed
            btnAddTag.IsEnabled = False
            btnAddGroup.Visibility = Windows.Visibility.Collapsed
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadUDPReceiveConfiguration
                AddHandler btnSave.Click, AddressOf SaveUDPReceiveConfiguration
                m_LoadSaveHandlerAdded = True
            End If

            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

            If LeftPaneCol IsNot Nothing Then
                LeftPaneCol.Width = New System.Windows.GridLength(0)
                gridSplitter.Visibility = Windows.Visibility.Collapsed
            End If


        ElseIf Me.ConfigurationType = PropertyForm.ConfigType.Users Then

            ' Users reuses the Security load/save routines shown above; only the captions differ.
            btnAddTag.Content = "Add User"
            btnAddTag.IsEnabled = False
            btnAddGroup.Content = "Delete User"
            btnAddGroup.IsEnabled = False
            btnClearForm.IsEnabled = False
            lblSelectedTag.Visibility = Windows.Visibility.Collapsed
            lblSelectedTag.Text = ""

            If m_LoadSaveHandlerAdded = False Then
                AddHandler btnLoad.Click, AddressOf LoadSecurityConfiguration
                AddHandler btnSave.Click, AddressOf SaveSecurityConfiguration
                m_LoadSaveHandlerAdded = True
            End If
            ToolBar1.Visibility = Windows.Visibility.Visible
            ToolBar2.Visibility = Windows.Visibility.Visible
            lblLicense.Visibility = Windows.Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' Dependency-property callbacks must be Shared, so this one finds the owning PropertyForm
    ''' instance and forwards the change to ConfigPropChanged.
    ''' </summary>
    Private Shared Sub ConfigTypePropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim PropForm = TryCast(source, PropertyForm)

        PropForm.ConfigPropChanged()

    End Sub

    ''' <summary>
    ''' Caches the NetworkNode value in m_SelectedNetworkNode. CheckSetUpUIProps passes that field
    ''' to GetWelreZoService.
    ''' </summary>
    Private Shared Sub NetworkNodePropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim PropForm = TryCast(source, PropertyForm)

        ' Reads the current value from the object, not from e.NewValue. Both hold the same value
        ' once the callback fires.
        PropForm.m_SelectedNetworkNode = PropForm.GetValue(PropertyForm.NetworkNode_Property)

    End Sub


    ''' <summary>
    ''' Tracks what the tree has selected. A tag selection fills m_TreeViewLastSelectedTag and
    ''' clears the group. Any other selection fills m_TreeViewLastSelectedGroup and clears the tag.
    ''' In groups mode, that other kind of selection also loads its properties.
    ''' </summary>
    Private Sub TV_SelectedItemChanged() Handles TV.SelectedItemChanged

        ' While skipSelectChange is set, the change is ignored entirely, and all tracking fields
        ' keep their previous values.
        If skipSelectChange Then Exit Sub
        ' Restores the previous tag's normal style before the new selection is tracked.
        clearPrevForeground()
        ' A cleared selection resets every tracking field. Without this, the following code would
        ' fail on a Nothing item.
        If TV.SelectedItem Is Nothing Then
            m_TreeViewLastSelectedTag = ""
            m_TreeViewLastSelectedGroup = Nothing
            m_LastSelectedCC = Nothing
            Exit Sub
        End If
        ' The item kind is decided by comparing the runtime type's full name with
        ' m_TagControlType. Tag entries are ContentControls whose Tag holds the tag name.
        Dim mySelectedItemType As String = TV.SelectedItem.GetType.FullName
        Select Case mySelectedItemType
            Case m_TagControlType
                Dim cC As ContentControl
                cC = CType(TV.SelectedItem, ContentControl)
                m_TreeViewLastSelectedTag = cC.Tag
                m_TreeViewLastSelectedGroup = Nothing

            Case Else
                ' The item's Tag is passed both as the name and as the folder test. A Tag equal to
                ' "@#+Folder" marks a folder, and a folder makes LoadSelectedGroupItem clear the
                ' form instead of loading it.
                If m_IsGroupsMode Then

                    Dim mySelectedItem As TreeViewItem = TV.SelectedItem
                    LoadSelectedGroupItem(TV.SelectedItem.tag, mySelectedItem.Tag = "@#+Folder", "TVItemSelected")

                End If

                ' The group item is recorded even when not in groups mode, so
                ' m_TreeViewLastSelectedGroup always reflects a non-tag selection.
                m_TreeViewLastSelectedGroup = TV.SelectedItem
                m_TreeViewLastSelectedTag = ""

        End Select


        ' Only when m_UpKey or m_DownKey is set does a selection change also run TagSelected or
        ' GroupSelected. Both flags are cleared first, so the next selection change that does not
        ' set them only updates the tracking fields.
        If m_UpKey Or m_DownKey Then
            m_UpKey = False
            m_DownKey = False

            If mySelectedItemType = m_TagControlType Then
                TagSelected()
            Else
                GroupSelected()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shows the properties of a group item picked in the tree (TV_SelectedItemChanged, groups mode) or
    ''' in the list (LVItemSelected). Caption titles the missing-Name message. Returns True once the
    ''' item is loaded; False for a folder or when loading stops.
    ''' </summary>
    Private Function LoadSelectedGroupItem(myTagName As String, IsFolder As Boolean, Caption As String) As Boolean
        ' Pending edits are settled before another item replaces the form. A pending rename is
        ' discarded with a notice. Other edits are applied only if the user confirms in
        ' dlgApplyChanges. In every case the flags are reset, so the unsaved state does not carry
        ' over to the newly loaded item.
        If m_ApplyChanges Then

            If m_NameChanged Then
                Xceed.Wpf.Toolkit.MessageBox.Show("New Name was not saved.", "Name Change Aborted", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                Dim myApplyChangesDLG As New dlgApplyChanges
                If myApplyChangesDLG.ShowDialog = True Then
                    ApplyChanges()
                End If
            End If

            btnApplyChanges.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
        End If

        If Not IsFolder Then
            lblSelectedTag.Text = ""
            ' m_LoadingProperites stays True while the controls are filled, and every exit from
            ' this branch sets it back to False.
            m_LoadingProperites = True
            If m_Props IsNot Nothing Then
                ' The property controls are rebuilt from the defaults when no defaults exist or
                ' the counts differ. For example, 12 current properties against 10 defaults clears
                ' the grid and recreates it through SetUpUIProps. If GetDefaultProperties returns
                ' Nothing, loading stops and the function returns False.
                If m_DefaultProps.Count < 1 Or m_Props.Count <> m_DefaultProps.Count Then
                    m_Props.Clear()
                    m_Props = GetDefaultProperties("")
                    GridProps.Children.Clear()
                    SetUpUIProps()
                    If m_Props Is Nothing Then
                        m_LoadingProperites = False
                        Return False
                    End If
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = True
                btnClearForm.IsEnabled = True
            End If

            GetProperties(myTagName)
            ' Set again after GetProperties so the flag is True during the Name update below,
            ' whatever GetProperties left it as.
            m_LoadingProperites = True

            Dim classPropName As New ClassProperty
            ' A failed lookup of the "Name" control is caught, reported under the caller's
            ' Caption, and ends loading with False.
            Try
                classPropName = m_controls("Name").Prop
            Catch ex As Exception
                Xceed.Wpf.Toolkit.MessageBox.Show("Service is Missing Name Property", Caption, MessageBoxButton.OK, MessageBoxImage.Error)
                m_LoadingProperites = False
                Return False
            End Try

            ' For every type except LiveDataCloud, the Name field is shown and overwritten with
            ' the selected item's name. LiveDataCloud hides the field and keeps its loaded value.
            If Me.ConfigurationType <> PropertyForm.ConfigType.LiveDataCloud Then
                m_controls("Name").Visibility = Windows.Visibility.Visible
                classPropName.PropValue = myTagName
            Else
                m_controls("Name").Visibility = Windows.Visibility.Collapsed
            End If

            ' The updated property is written back and Refresh is called so the control shows the
            ' new value.
            m_controls("Name").Prop = classPropName
            m_controls("Name").Refresh()

            ' A star height gives the property row all remaining vertical space once an item is
            ' loaded.
            grdPropRow.Height = New GridLength(1, GridUnitType.Star)

            m_LastSelectedTagName = myTagName

            ' These Update*DriverInterfaces calls run after m_LastSelectedTagName is set, so they
            ' see the newly selected item.
            UpdateValueDriverInterfaces()
            UpdateHiHiDriverInterfaces()
            UpdateHiDriverInterfaces()
            UpdateLoDriverInterfaces()
            UpdateLoLoDriverInterfaces()
            UpdateDigDriverInterfaces()
            UpdateROCDriverInterfaces()
            UpdateTargetDriverInterfaces()
            ' Clearing m_SelectedGroup and setting m_TagSelected to True below mark this load as
            ' an item selection rather than a group selection.
            m_SelectedGroup = ""

            lblSelectedTag.Text = myTagName
            btnAddTag.IsEnabled = False

            ' In Security, the item named "Default" cannot be deleted. Selecting "Default" leaves
            ' Delete disabled, while any other name enables it.
            If Me.ConfigurationType = PropertyForm.ConfigType.Security Then
                Dim myIsDefault As Boolean = CStr(classPropName.PropValue) = "Default"
                btnAddGroup.IsEnabled = Not myIsDefault
            Else
                btnAddGroup.IsEnabled = True
            End If

            btnClearForm.IsEnabled = True
            m_TagSelected = True

            UpdateDatabaseText()
            UpdateTableNameText()

            m_LoadingProperites = False
            Return True
        Else ' this is a folder item.
            ClearForm()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the previously highlighted tag to the TVTagNotSelected style, but only if that tag
    ''' is still in m_TagTreeViewItems. Any exception, such as a missing style resource, is
    ''' swallowed so that a selection change can continue.
    ''' </summary>
    Private Sub clearPrevForeground()
        Try
            If m_LastSelectedCC IsNot Nothing Then
                If m_TagTreeViewItems.ContainsKey(m_LastSelectedCC.Tag) Then
                    m_LastSelectedCC.Style = FindResource("TVTagNotSelected")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Props, Tags and RemoteNode changes need no immediate action here, so their callbacks are
    ''' empty.
    ''' </summary>
    Private Shared Sub PropsPropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub TagsPropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub RemoteNodePropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' A theme change rebuilds the tabs, tree and service view through CheckSetUpUIProps, then
    ''' re-adds the toolbar controls, presumably so they pick up the new theme.
    ''' </summary>
    Private Shared Sub DarkThemePropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim PropForm = TryCast(source, PropertyForm)
        PropForm.CheckSetUpUIProps()
        PropForm.AddToolBarControls()

    End Sub

    ''' <summary>
    ''' Does nothing until parentMainWindow is set. The steps run in order inside one Try, so an
    ''' exception in an early step, such as UpdateTreeView, silently skips the later ones, including
    ''' GetWelreZoService.
    ''' </summary>
    Private Sub CheckSetUpUIProps()

        If parentMainWindow IsNot Nothing Then
            Try
                UpdateTabs()
                UpdateEnabledTabs()
                UpdateTreeView()
                GetWelreZoService(m_SelectedNetworkNode, True, False, "", "")
            Catch ex As Exception

            End Try


        End If

    End Sub

    ''' <summary>
    ''' Swaps each tab's icon and style to match DarkTheme. The code expects every tab header to be
    ''' a StackPanel with the Image at child 0 and the Label at child 1, and it takes the icon file
    ''' name from the tab's Tag.
    ''' </summary>
    Private Sub UpdateTabs()

        If m_MyTab Is Nothing Then
            Exit Sub
        End If

        For Each sPanel As TabItem In m_MyTab.Items

            Dim MyStackPanel As StackPanel = sPanel.Header
            Dim MyImage As Image = MyStackPanel.Children(0)
            Dim MyLabel As System.Windows.Controls.Label = MyStackPanel.Children(1)
            Dim myBitMapImage As BitmapImage
            If DarkTheme Then
                myBitMapImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/" & sPanel.Tag))
                sPanel.Style = FindResource("TabItemDark")
            Else
                myBitMapImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/" & sPanel.Tag))
                sPanel.Style = FindResource("TabItemLight")
            End If
            MyImage.Source = myBitMapImage

        Next

    End Sub

#End Region

End Class
