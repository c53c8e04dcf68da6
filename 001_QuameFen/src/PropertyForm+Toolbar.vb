' Builds the configuration form's toolbar, picking light or dark icons by theme. Each button gets
' a horizontal StackPanel of icon and label and is passed to AddTool or AddTool2. The current
' ConfigurationType decides which extra buttons appear and which import, export and action
' handlers the shared CSV buttons call. Two flags, m_ToolbarLoadedOnce and
' m_ServiceStartHandlerAdded, let the method be called again to rebuild the toolbar without
' attaching the same Click handler twice. StartStopService depends on the runtime button's layout
' set up here, because it reads the label text to choose between starting and stopping.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Partial Public Class PropertyForm

    Inherits System.Windows.Controls.Control


#Region "Form Load, Close, Configuration Setup"

#Region "toolbar tools"
    ''' <summary>
    ''' Rebuilds both tool collections from scratch. The button fields already exist, so each call
    ''' reassigns their content and margins, while handlers are attached only on the first call.
    ''' </summary>
    Public Sub AddToolBarControls()
        ' m_Tools is the only collection checked; m_Tools2 is cleared next without its own check,
        ' so both are expected to exist together.
        If m_Tools Is Nothing Then Exit Sub

        ' Clearing first stops a repeated call from adding the same buttons twice.
        m_Tools.Clear()
        m_Tools2.Clear()

#Region "Toolbar Create System Error Button"
        ' The three points form an upward triangle in a 20 by 20 box: base from (0,20) to (20,20),
        ' apex at (10,0) centred over it.
        Dim point1 As New Point(0, 20)
        Dim point2 As New Point(20, 20)
        Dim point3 As New Point(10, 0)
        Dim myPointCollection As New PointCollection()
        myPointCollection.Add(point1)
        myPointCollection.Add(point2)
        myPointCollection.Add(point3)
        ' The points go into a fresh PointCollection on each call, so rebuilding replaces the
        ' outline rather than adding to it.
        ShapeSystemError.Points = myPointCollection
        btnShapeSystemError.Content = ShapeSystemError
        AddTool(btnShapeSystemError)
#End Region

        'create start/stop runtime tool
        Dim uriImage As BitmapImage

        ' Each icon below picks the same file name from graphicsDark or graphicsLight, so the two
        ' themes need matching file names in both folders.
        If DarkTheme Then
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.control.pause.png"))
        Else
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.control.pause.png"))
        End If
        'Start / Stop Runtime Button with Image And Label

        Dim stackStartRuntime As New StackPanel

        ' The image goes in as child 0 and the label as child 1. StartStopService reads
        ' Children(1) to find the label, so this order must stay as it is.
        stackStartRuntime.Orientation = Orientation.Horizontal
        Dim imgStartRuntime As New Image()
        imgStartRuntime.Source = uriImage
        stackStartRuntime.Children.Add(imgStartRuntime)
        Dim lblStartRuntime As New System.Windows.Controls.Label
        ' Each rebuild sets the label to "Stop Runtime". StartStopService compares against this
        ' exact text, so the wording must match there too.
        lblStartRuntime.Content = "Stop Runtime"
        lblStartRuntime.Padding = New System.Windows.Thickness(0)
        stackStartRuntime.Children.Add(lblStartRuntime)

        btnStartRuntime.Content = stackStartRuntime
        ' The 2-unit left margin keeps this button close to the one before it; buttons with a
        ' 10-unit margin start a visibly separate group.
        btnStartRuntime.Margin = New System.Windows.Thickness(2, 0, 0, 0)

        ' This has its own flag, not m_ToolbarLoadedOnce, because the runtime button's handler is
        ' the same for every configuration type. Without the flag, each rebuild would add another
        ' subscription and one click would toggle the service more than once.
        If m_ServiceStartHandlerAdded = False Then
            AddHandler btnStartRuntime.Click, AddressOf StartStopService
            m_ServiceStartHandlerAdded = True
        End If

        ' The runtime button and the CSV buttons go through AddTool2, while Load and Save go
        ' through AddTool.
        AddTool2(btnStartRuntime)

        'Load
        If DarkTheme = True Then
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.folder.open.png"))
        Else
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.folder.open.png"))
        End If

        ' The 10-unit left margin separates Load and Save from the buttons before them.
        btnLoad.Margin = New System.Windows.Thickness(10, 0, 0, 0)

        'Load Button with Image And Label
        Dim stackLoad As New StackPanel

        stackLoad.Orientation = Orientation.Horizontal
        Dim imgLoad As New Image()
        imgLoad.Source = uriImage
        stackLoad.Children.Add(imgLoad)
        Dim lblLoad As New System.Windows.Controls.Label
        lblLoad.Content = "Load"
        lblLoad.Padding = New System.Windows.Thickness(0)
        stackLoad.Children.Add(lblLoad)

        btnLoad.Content = stackLoad
        ' Load and Save get no Click handler in this method.
        AddTool(btnLoad)

        'Save
        If DarkTheme = True Then
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.disk.png"))
        Else
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.disk.png"))
        End If

        btnSave.Margin = New System.Windows.Thickness(2, 0, 0, 0)
        'Save Button with Image And Label
        Dim stackSave As New StackPanel

        stackSave.Orientation = Orientation.Horizontal
        Dim imgSave As New Image()
        imgSave.Source = uriImage
        stackSave.Children.Add(imgSave)
        Dim lblSave As New System.Windows.Controls.Label
        lblSave.Content = "Save"
        lblSave.Padding = New System.Windows.Thickness(0)
        stackSave.Children.Add(lblSave)

        btnSave.Content = stackSave
        AddTool(btnSave)

        '****************BEGIN CSV BUTTONS() ****************************************
        ' CSV Import
        If DarkTheme = True Then
            ' The same CSV Import and Export buttons are shared by every configuration type; only
            ' the handlers wired in the Select Case below differ.
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.door.enter.png"))
        Else
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.door.enter.png"))
        End If

        ' The 10-unit margin sets the CSV pair apart, and Export then sits 2 units after Import.
        btnCSVImport.Margin = New System.Windows.Thickness(10, 0, 0, 0)


        'CSV Import Button with Image And Label
        Dim stackCSVImport As New StackPanel

        stackCSVImport.Orientation = Orientation.Horizontal
        Dim imgCSVImport As New Image()
        imgCSVImport.Source = uriImage
        stackCSVImport.Children.Add(imgCSVImport)
        Dim lblCSVImport As New System.Windows.Controls.Label
        lblCSVImport.Content = "CSV Import"
        lblCSVImport.Padding = New System.Windows.Thickness(0)
        stackCSVImport.Children.Add(lblCSVImport)

        btnCSVImport.Content = stackCSVImport
        AddTool2(btnCSVImport)

        'CSV Export
        If DarkTheme = True Then
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.door.leave.png"))
        Else
            uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.door.leave.png"))
        End If

        btnCSVExport.Margin = New System.Windows.Thickness(2, 0, 0, 0)

        'CSV Export Button with Image And Label
        Dim stackCSVExport As New StackPanel

        stackCSVExport.Orientation = Orientation.Horizontal
        Dim imgCSVExport As New Image()
        imgCSVExport.Source = uriImage
        stackCSVExport.Children.Add(imgCSVExport)
        Dim lblCSVExport As New System.Windows.Controls.Label
        lblCSVExport.Content = "CSV Export"
        lblCSVExport.Padding = New System.Windows.Thickness(0)
        stackCSVExport.Children.Add(lblCSVExport)

        btnCSVExport.Content = stackCSVExport
        ' Both CSV buttons are added for every type. Types that should not offer CSV hide them
        ' later by setting Visibility rather than leaving them out.
        AddTool2(btnCSVExport)


        ' Handlers are attached only when m_ToolbarLoadedOnce is False, so the handlers wired on
        ' the first call stay in place for later rebuilds. Calling again with a different
        ' ConfigurationType changes labels and visibility but not which handlers the shared
        ' buttons call.
        Select Case ConfigurationType
            '****************END CSV BUTTONS()********************************

            'Tag export, import and other stuff
            Case ConfigType.Tags
                ' Tags connects CSV import and export to the tag configuration routines.
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVTagConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVTagConfiguration
                End If

                'One Click Import Button
                If DarkTheme = True Then
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.camera.flash.png"))
                Else
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.camera.flash.png"))
                End If

                ' The One Click Import button opens its own group with a 10-unit margin and goes
                ' to AddTool2 with the CSV buttons.
                btnOneClickImport.Margin = New System.Windows.Thickness(10, 0, 0, 0)

                'OCI Button with Image And Label
                Dim stackOCI As New StackPanel

                stackOCI.Orientation = Orientation.Horizontal
                Dim imgOCI As New Image()
                imgOCI.Source = uriImage
                stackOCI.Children.Add(imgOCI)
                Dim lblOCI As New System.Windows.Controls.Label
                lblOCI.Content = "One Click Import"
                lblOCI.Padding = New System.Windows.Thickness(0)
                stackOCI.Children.Add(lblOCI)

                btnOneClickImport.Content = stackOCI
                If m_ToolbarLoadedOnce = False Then
                    ' This button object is also used for DataLogging with a different label and
                    ' handler. Whichever type is active on the first call decides which handler it
                    ' gets.
                    AddHandler btnOneClickImport.Click, AddressOf BtnOneClickImport_Click
                End If

                AddTool2(btnOneClickImport)

                'Live Grid View Button
                'change the design of the button
                If DarkTheme = True Then
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.monitor.png"))
                Else
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.monitor.png"))
                End If

                ' The watch-window button goes through AddTool, so it joins the Load and Save
                ' collection rather than the CSV one.
                btnLiveGridView.Margin = New System.Windows.Thickness(10, 0, 0, 0)

                'Live Grid View Button with Image And Label
                Dim stackLiveGridView As New StackPanel

                stackLiveGridView.Orientation = Orientation.Horizontal
                Dim imgLiveGridView As New Image()
                imgLiveGridView.Source = uriImage
                stackLiveGridView.Children.Add(imgLiveGridView)
                Dim lblLiveGridView As New System.Windows.Controls.Label
                lblLiveGridView.Content = "Watch Window"
                lblLiveGridView.Padding = New System.Windows.Thickness(0)
                stackLiveGridView.Children.Add(lblLiveGridView)

                btnLiveGridView.Content = stackLiveGridView
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnLiveGridView.Click, AddressOf btnLiveGridView_Click

                End If

                AddTool(btnLiveGridView)

                'Driver export and import

            Case ConfigType.Drivers
                ' Drivers only rewires the CSV pair and adds no extra buttons.
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVDriverConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVDriverConfiguration
                End If

            Case ConfigType.DataLogging
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVDBConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVDBConfiguration
                End If


                'equal datalog to oneclickimport
                If DarkTheme = True Then
                    ' DataLogging reuses btnOneClickImport with the same flash icon but a new
                    ' label, "One Click Data Logging", and a different click handler.
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.camera.flash.png"))
                Else
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.camera.flash.png"))
                End If

                btnOneClickImport.Margin = New System.Windows.Thickness(10, 0, 0, 0)

                'One Click Data Logging Button with Image And Label
                Dim stackOCI As New StackPanel

                stackOCI.Orientation = Orientation.Horizontal
                Dim imgOCI As New Image()
                imgOCI.Source = uriImage
                stackOCI.Children.Add(imgOCI)
                Dim lblOCI As New System.Windows.Controls.Label
                lblOCI.Content = "One Click Data Logging"
                lblOCI.Padding = New System.Windows.Thickness(0)
                stackOCI.Children.Add(lblOCI)

                btnOneClickImport.Content = stackOCI
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnOneClickImport.Click, AddressOf BtnOneClickDataLog_Click
                End If
                ' This reaches AddTool2 just as in the Tags case, because the two cases share one
                ' button.
                AddTool2(btnOneClickImport)

                'alarm logging export and import

            Case ConfigType.AlarmLogging
                ' The remaining CSV cases follow one pattern: attach a matching import and export
                ' routine to the shared buttons on the first call only.
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVAlarmDBConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVAlarmConfiguration
                End If

            Case ConfigType.AlarmAndEvents
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVAEConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVAEConfiguration
                End If

            Case ConfigType.AlarmNotification
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVAlarmNotificationConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVAlarmNotification
                End If

            ' License hides both CSV buttons and wires no handler for them.
            Case ConfigType.License
                btnCSVImport.Visibility = Visibility.Collapsed
                btnCSVExport.Visibility = Visibility.Collapsed
            ' ContainerHostLicense hides the CSV buttons and also the runtime button added earlier
            ' in this method.
            Case ConfigType.ContainerHostLicense
                btnCSVImport.Visibility = Visibility.Collapsed
                btnCSVExport.Visibility = Visibility.Collapsed
                btnStartRuntime.Visibility = Visibility.Collapsed
            ' SystemErrors turns the export button into a refresh command. Its content becomes
            ' plain text in place of the icon-and-label StackPanel built above.
            Case ConfigType.SystemErrors
                btnCSVImport.Visibility = Visibility.Collapsed
                btnCSVExport.Visibility = Visibility.Visible
                btnCSVExport.Content = "Refresh System Errors"

                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVExport.Click, AddressOf RefreshSystemErrors
                End If
                ' For a license host, SystemErrors also hides the runtime button.
                If SetAsLicenseHost = True Then
                    btnStartRuntime.Visibility = Visibility.Collapsed
                End If

            Case ConfigType.LiveDataCloud
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVLiveDataCloudConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVLiveDataCloudConfiguration
                End If

            Case ConfigType.Options
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVOptionsConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVOptions
                End If

            Case ConfigType.Recipe
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVRecipeConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVRecipeConfiguration
                End If

            Case ConfigType.DataRoute
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVDataRouteConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVDataRouteConfiguration
                End If

            ' Reports is the only case that adds the report designer button. It builds the button,
            ' adds it through AddTool, then makes it visible and wires it to RunReportDesigner.
            Case ConfigType.Reports

                'Report Designer Button
                If DarkTheme = True Then
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsDark/appbar.cog.png"))
                Else
                    uriImage = New BitmapImage(New Uri("pack://application:,,/graphicsLight/appbar.cog.png"))
                End If

                btnReportDesigner.Margin = New System.Windows.Thickness(10, 0, 0, 0)

                'Report Designer Button with Image And Label
                Dim btnReportDesignerstack As New StackPanel

                btnReportDesignerstack.Orientation = Orientation.Horizontal
                Dim btnReportDesignerimg As New Image()
                btnReportDesignerimg.Source = uriImage
                btnReportDesignerstack.Children.Add(btnReportDesignerimg)
                Dim btnReportDesignerlblLiveGridView As New System.Windows.Controls.Label
                btnReportDesignerlblLiveGridView.Content = "Report Designer"
                btnReportDesignerlblLiveGridView.Padding = New System.Windows.Thickness(0)
                btnReportDesignerstack.Children.Add(btnReportDesignerlblLiveGridView)

                btnReportDesigner.Content = btnReportDesignerstack

                btnReportDesigner.Visibility = Visibility.Collapsed
                AddTool(btnReportDesigner)

                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVReportConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVReportConfiguration
                End If

                btnReportDesigner.Visibility = Visibility.Visible
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnReportDesigner.Click, AddressOf RunReportDesigner
                End If

            Case ConfigType.Security
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVSecurityConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVSecurityConfiguration
                End If

            ' SystemStatus uses the same pattern as SystemErrors, changing the export button into
            ' a text-only clipboard command.
            Case ConfigType.SystemStatus
                btnCSVImport.Visibility = Visibility.Collapsed
                btnCSVExport.Visibility = Visibility.Visible
                btnCSVExport.Content = "Copy to Clipboard"

                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVExport.Click, AddressOf CopySystemStatusToClipboard
                End If

            Case ConfigType.UDPBraodcast
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVUDPBroadcastConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVUDPBroadcastConfiguration
                End If

            Case ConfigType.UDPReceive
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVUDPReceiveConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVUDPReceiveConfiguration
                End If

            Case ConfigType.Users
                If m_ToolbarLoadedOnce = False Then
                    AddHandler btnCSVImport.Click, AddressOf ImportCSVUserConfiguration
                    AddHandler btnCSVExport.Click, AddressOf ExportCSVUserConfiguration
                End If

        End Select

        ' Set only after the Select Case, so every handler for the first configuration type is
        ' attached before later calls start skipping AddHandler.
        m_ToolbarLoadedOnce = True

    End Sub


    'Start/Stop Runtime
    Private Sub StartStopService()
        ' Needs m_OPCWCF to be set before it can start or stop anything. Without it, the method
        ' shows an error naming OEM_Engine_Service and returns.
        If m_OPCWCF Is Nothing Then
            ' The message box comes from the Xceed WPF Toolkit, not the standard WPF MessageBox.
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' This late-bound chain reads the Content of the label at child index 1 of the StackPanel
        ' built in AddToolBarControls. If the text is exactly "Stop Runtime" the runtime is
        ' stopped; any other text starts it. The method takes no parameters, yet it works as a
        ' Click handler because VB allows a handler to leave out the event's arguments.
        If btnStartRuntime.Content.Children(1).Content = "Stop Runtime" Then
            StopRuntime()
        Else
            StartRuntime()
        End If
    End Sub



#End Region

#End Region


End Class
