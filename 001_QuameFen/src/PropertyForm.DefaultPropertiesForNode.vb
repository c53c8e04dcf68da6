' Fills the property form for whichever configuration area is selected, and keeps its status
' labels and license QR code current. Each ConfigType branch of GetDefaultPropertiesForNode loads
' default properties, rebuilds the property grid, fetches that area's names or settings, attaches
' button handlers once, and sets which buttons are enabled. m_LoadingProperites is raised for the
' duration of the load and cleared on every exit path. After a full load, the system status timer
' is restarted. Smaller helpers refresh the license and runtime labels, limit context menus and
' tooltips on the tree, and turn the license code into a WPF image.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports MahApps.Metro
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Threading
Imports BeldaTo
Imports System.IO
Imports System.Collections.Generic

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Set True by every branch except Drivers, SystemErrors and Tags, and only when default
    ''' properties loaded. Nothing in this file reads or clears it.
    ''' </summary>
    Private m_LoggingGroupSelected As Boolean

    ''' <summary>
    ''' One shared guard for all branches. Once any branch has attached its click handlers or
    ''' collapsed the buttons, no later call, for the same area or another, attaches or collapses
    ''' again.
    ''' </summary>
    Private m_TagHandlersAdded As Boolean

    ''' <summary>
    ''' Most branches follow the same order: fetch defaults with an empty name, clear the grid,
    ''' rebuild it with SetUpUIProps, then stop if m_Props is Nothing. The rebuild therefore runs
    ''' even when no defaults come back. Fetching names, wiring handlers and setting button states
    ''' happen only after that check passes.
    ''' </summary>
    Private Sub GetDefaultPropertiesForNode()
        ' Stays True until either the final reset below or one of the early-exit resets, so code
        ' that checks it can ignore changes made while the grid is being built.
        m_LoadingProperites = True
        Select Case ConfigurationType
            Case ConfigType.AlarmAndEvents
                ' A zero-height row hides the name field. This also happens for License,
                ' LiveDataCloud, Options, SystemStatus, UDPBraodcast, UDPReceive and Users.
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                ' Exit Sub skips the reset after End Select, so the flag must be cleared here. An
                ' early exit also returns before the status timer is started.
                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetAlarmAndEventNames()

                If Not m_TagHandlersAdded Then
                    ' In every branch that wires it, btnAddGroup carries the delete action and
                    ' btnAddTag carries the add action.
                    AddHandler btnAddTag.Click, Sub() AddAlarmAndEventGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteAlarmAndEventGroup()
                    m_TagHandlersAdded = True
                End If
                ' Add and delete start disabled in this area, unlike Tags, where both start
                ' enabled.
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False

                m_LoggingGroupSelected = True
            Case ConfigType.AlarmLogging
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetAlarmDBNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddAlarmLoggingGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteAlarmLoggingGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                ' btnSearchTag is enabled in most areas but is never wired in the AlarmAndEvents
                ' branch.
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.AlarmNotification
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetAlarmNotificationNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddAlarmNotificationGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteAlarmNotificationGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.DataLogging
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetDBNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddDBLoggingGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteDBLoggingGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnSearchTag.IsEnabled = True
                btnClearForm.IsEnabled = False

                m_LoggingGroupSelected = True
            Case ConfigType.Drivers
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                ' Drivers wires its buttons before loading its names, after the button states are
                ' set, and it does not set m_LoggingGroupSelected.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddDriver()
                    AddHandler btnAddGroup.Click, Sub() DeleteDriver()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True
                SecureGetDriverInterfaceNamesAndTypes()
            Case ConfigType.License, ConfigType.ContainerHostLicense
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetLicense()

                If Not m_TagHandlersAdded Then
                    ' This sits inside the one-time guard, so the buttons are collapsed only if no
                    ' earlier call has already set m_TagHandlersAdded. No click handlers are
                    ' attached for License.
                    btnAddTag.Visibility = Visibility.Collapsed
                    btnAddGroup.Visibility = Visibility.Collapsed
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False

                btnClearForm.IsEnabled = False

                m_LoggingGroupSelected = True
            Case ConfigType.LiveDataCloud
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetLiveDataCloud()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddLiveDataCloud()
                    AddHandler btnAddGroup.Click, Sub() DeleteLiveDataCloud()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False

                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.Options
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetOptions()

                If Not m_TagHandlersAdded Then
                    ' Options, like License and SystemStatus, has no add or delete action. It only
                    ' collapses the two buttons on the first guarded pass.
                    btnAddTag.Visibility = Visibility.Collapsed
                    btnAddGroup.Visibility = Visibility.Collapsed
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False

                btnClearForm.IsEnabled = False

                m_LoggingGroupSelected = True
            Case ConfigType.Recipe
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetRecipeNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddRecipeGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteRecipeGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.DataRoute
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetDataRouteNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddDataRouteGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteDataRouteGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.Reports
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetReportNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddReportGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteReportGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.Security
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetSecurityNames()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddSecurityGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteSecurityGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
            Case ConfigType.SystemErrors
                'GET BACK OUT PROPERTIES FORM AND ONLY SHOW THE TREEVIEW!
                GridProps.Visibility = Visibility.Hidden
                ' The SystemErrors branch hides the property grid, loads no default properties and
                ' leaves m_Props unchanged. SecureGetSystemErrors is passed Nothing rather than a
                ' selected item.
                Dim i As SystemErrorsTreeViewItem = Nothing
                SecureGetSystemErrors(i)
            Case ConfigType.SystemStatus
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetSystemStatus()

                If Not m_TagHandlersAdded Then
                    btnAddTag.Visibility = Visibility.Collapsed
                    btnAddGroup.Visibility = Visibility.Collapsed
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False

                m_LoggingGroupSelected = True
            Case ConfigType.Tags
                ' Tags builds the context menu and lists the tags under the empty group name
                ' before loading defaults. The grid is then hidden, although it is still cleared
                ' and rebuilt.
                CreateTagContextMenu()

                ShowGroupTags("", Nothing)

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddTag()
                    AddHandler btnAddGroup.Click, Sub() AddGroup()
                    AddHandler btnSearchTag.Click, Sub() SearchTag()
                    m_TagHandlersAdded = True
                End If

                GridProps.Visibility = Visibility.Hidden
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                ' Tags is the only branch that leaves add and group enabled after loading.
                ' btnClearForm is not touched here.
                btnAddTag.IsEnabled = True
                btnAddGroup.IsEnabled = True
                btnSearchTag.IsEnabled = True
            Case ConfigType.UDPBraodcast
                namePropRow.Height = New GridLength(0)
                ' UDPBraodcast is the only branch that also collapses the left pane. It sets no
                ' button states and wires no handlers.
                Leftpane.Width = 0
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetUDPBroadcast(False)

                m_LoggingGroupSelected = True
            Case ConfigType.UDPReceive
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                ' UDPReceive disables the buttons before fetching its settings and attaches no
                ' handlers.
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False

                SecureGetUDPReceive(False)

                m_LoggingGroupSelected = True
            Case ConfigType.Users
                namePropRow.Height = New GridLength(0)
                m_Props = GetDefaultProperties("")
                GridProps.Children.Clear()
                SetUpUIProps()

                If m_Props Is Nothing Then
                    m_LoadingProperites = False
                    Exit Sub
                End If

                SecureGetUsers()

                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddUsersGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteUser()
                    AddHandler btnSearchTag.Click, Sub() SearchGroupName()
                    m_TagHandlersAdded = True
                End If
                btnAddTag.IsEnabled = False
                btnAddGroup.IsEnabled = False
                btnClearForm.IsEnabled = False
                btnSearchTag.IsEnabled = True

                m_LoggingGroupSelected = True
        End Select

        ' Reached only when no early exit occurred, including the SystemErrors and Tags paths.
        m_LoadingProperites = False

        ' The interval is in milliseconds, so the status poll runs every second. It is reset and
        ' re-enabled on each successful call.
        TimerGetSystemStatus.Interval = 1000
        TimerGetSystemStatus.Enabled = True
    End Sub
    ''' <summary>
    ''' Shows the stored license status text as is. m_LicenseStatus must be set before this is
    ''' called.
    ''' </summary>
    Private Sub UpdateLicenseStatus()
        lblLicense.Content = m_LicenseStatus
    End Sub

    Private Sub UpdateRuntimeStatus()
        ' A value below 1 shows "Select" regardless of m_RuntimeStatus. For example, 0 gives
        ' "Select", and 2 with m_RuntimeStatus True gives "Running".
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 1 Then
            ' The status text is stored in Tag, not Content; UpdateLabelWelreZoServiceStatus
            ' runs after it is set.
            lblRuntimeStatus.Tag = ("Select")
        Else

            If m_RuntimeStatus Then
                lblRuntimeStatus.Tag = ("Running")
            Else
                lblRuntimeStatus.Tag = ("Stopped")
            End If
        End If
        ' Called on every path, so the label refresh always sees the Tag value just written.
        UpdateLabelWelreZoServiceStatus()
    End Sub

    ''' <summary>
    ''' Routes Click through the WPF routed event system using ClickEvent, so handlers attached with
    ''' AddHandler in code or XAML share one list. RaiseEvent ignores the sender argument, and the
    ''' source comes from the RoutedEventArgs instead.
    ''' </summary>
    Public Custom Event Click As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(ClickEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(ClickEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Allows a context menu only when the TreeViewItem containing the clicked element is the item
    ''' currently selected in TV. Setting Handled cancels the menu.
    ''' </summary>
    Private Sub ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

        If TV.SelectedItem Is Nothing Then
            e.Handled = True
        Else
            ' FindParent walks up from the clicked element to its enclosing TreeViewItem, so
            ' clicks on text or icons inside an item still match it.
            Dim control = FENREVELProp.FindParent(Of TreeViewItem)(sender)
            If control IsNot TV.SelectedItem Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks every tooltip opening as handled, which suppresses it for any element this handler is
    ''' attached to.
    ''' </summary>
    Private Sub ToolTipOpenning(sender As Object, e As ToolTipEventArgs)
        e.Handled = True
    End Sub

    'Creates the QR code image from the license code
    Private Sub UpdateQRCodeImage()
        ' Reads the current value of the LicenseCode property control. The m_controls entry must
        ' exist, which means the License grid must already be built.
        Dim QRText As String = m_controls("LicenseCode").Prop.PropValue

        ' With an empty code the method returns early and leaves any previous image in place.
        If QRText = "" Then Exit Sub

        Dim QRGenerator As New QRCoder.QRCodeGenerator
        ' ECC level Q lets a QR code be read with roughly a quarter of its data damaged, at the
        ' cost of a denser symbol.
        Dim QRData As QRCoder.QRCodeData = QRGenerator.CreateQrCode(QRText, QRCoder.QRCodeGenerator.ECCLevel.Q)
        Dim QRCode As New QRCoder.QRCode(QRData)

        ' The argument is the number of pixels per QR module. For example, a 25-module symbol
        ' renders at 500 by 500 pixels before any quiet zone.
        Dim QRBMP As System.Drawing.Bitmap = QRCode.GetGraphic(20)

        QRCode_Image.Source = BitmapToImageSource(QRBMP)

        Exit Sub

    End Sub
    ''' <summary>
    ''' Converts a GDI+ bitmap into a WPF BitmapImage by round-tripping it through an in-memory BMP.
    ''' </summary>
    Private Function BitmapToImageSource(ByVal bitmap As System.Drawing.Bitmap) As System.Windows.Media.Imaging.BitmapImage

        Using memory As New System.IO.MemoryStream()
            ' Save leaves the stream positioned at its end, so the rewind below is needed or the
            ' decoder would read nothing.
            bitmap.Save(memory, System.Drawing.Imaging.ImageFormat.Bmp)
            memory.Position = 0

            Dim bitmapImage As New System.Windows.Media.Imaging.BitmapImage()
            bitmapImage.BeginInit()
            bitmapImage.StreamSource = memory
            ' OnLoad makes EndInit decode the whole stream immediately. Without it, the image
            ' would read from the stream after the Using block has disposed it.
            bitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bitmapImage.EndInit()

            ' Assigning to the function name sets the return value. The Using block still disposes
            ' the stream when it exits.
            BitmapToImageSource = bitmapImage
        End Using
    End Function

End Class
