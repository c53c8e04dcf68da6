' Builds three informational pages inside the QuickStart window's rich text box, and supplies
' handlers that start helper programs or pass clicks on to the main window. Each Show routine
' follows the same order: call ClearClickEvent, clear the blocks of the shown document, and shade
' its own button light gray. It then appends an intro paragraph and one or more three-column link
' tables to FlowDocument, assigns FlowDocument to RichText and hides btnAction. Every link is a
' Hyperlink whose RequestNavigate event goes to LinkNavagate, so opening a target is left to that
' one handler. The remaining handlers either start executables found under the application's base
' directory or forward to parentMainWindow.
Imports MahApps.Metro.Controls
Imports System.ServiceModel
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuameFen.MainWindow
Imports System.Windows.Documents

Partial Public Class QuickStart
    Inherits MetroWindow


    ''' <summary>
    ''' Shows the developer page: an intro paragraph, then two link tables, one for the programmatic
    ''' interfaces and one for the driver SDK. Each table is a title row followed by three rows of
    ''' three links.
    ''' </summary>
    Private Sub ShowProgrammatic()
        ' ClearClickEvent runs ahead of the button shading below, so any button state it resets
        ' cannot undo this page's highlight.
        ClearClickEvent()

        ' Empties the document RichText currently shows. New content is built in FlowDocument,
        ' which becomes the shown document only at the end of this routine.
        RichText.Document.Blocks.Clear()
        ' Light gray marks this page's button as the selected one.
        btnProgrammatic.Background = Brushes.LightGray

        Dim para As New Paragraph
        ' The leading and trailing vbCrLf put a blank line above and below the intro text, all
        ' inside one paragraph.
        para.Inlines.Add(vbCrLf & "Build Automation apps using Developer Tools and APIs for .NET, web technologies, native iOS and Android mobile apps, and using a REST API for devices and applications on any platform. Developers can create automated configurations and deployments of FENREVEL-based systems, and even custom device or protocol drivers for integration with proprietary systems using the Universal Driver Interface SDK." & vbCrLf)
        ' Size 14 and a 5-unit margin give the intro the same body size as the link rows in the
        ' tables.
        para.FontSize = 14
        para.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(para)
        para = New Paragraph

        ' Three TableColumn objects fix the grid at three columns, and every later row fills its
        ' cells left to right.
        Dim table As New Table
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)

        ' One row group holds every row, so rows are reached by index 0 to 3 in the order they are
        ' added.
        table.RowGroups.Add(New TableRowGroup)
        table.RowGroups(0).Rows.Add(New TableRow)
        ' Title row: font settings on the TableRow are inherited by its cells, which gives a
        ' 20-point bold heading.
        With table.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            ' The vbCrLf inside the Run leaves an empty line under the title before the first link
            ' row.
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Programmatic Documents" & vbCrLf))))
            ' ColumnSpan 3 lets the single title cell stretch over all three columns instead of
            ' widening only the first one.
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        With table.RowGroups(0).Rows(1)
            ' Each link row sets its own size and weight, because the title row is a sibling and
            ' passes none of its formatting down.
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            ' Every link uses the same recipe: a new Paragraph, a Hyperlink with a deep sky blue
            ' foreground, display text, NavigateUri and the RequestNavigate handler, then the
            ' paragraph goes into a new cell.
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Overview")
            ' The Uri constructor runs while the page is built, so a malformed literal would throw
            ' here and not when the link is clicked.
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/data-sources/programmatic-interface/overview-programmatic-interface/")
            ' NavigateUri is the value LinkNavagate receives as the event's Uri. Without this
            ' handler the click raises RequestNavigate but nothing in this window responds.
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            ' Cells are appended in order, so this link lands in the first column of row 1.
            .Cells.Add(New TableCell(para))

            para = New Paragraph
            ' Fresh Paragraph and Hyperlink objects are needed for each cell. A WPF inline or
            ' block can belong to only one parent, so re-adding the previous instance would fail.
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add(".Net Realtime Data Access")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-net-realtime-data-access/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add(".Net FENREVEL Service Configuration")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-net-programmatic-configuration/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' Second link row, index 2, built exactly like the row above.
        With table.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            ' This hyperLink is declared inside the With block, so its scope ends with the block
            ' and it does not clash with the one declared in the previous row.
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add(".Net Realtime Database Data")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/read-database-data/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Universal Driver Interface")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/getting-started-udi/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("REST API")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/getting-started-rest-api/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' Last row of the first table; its three links fill every column.
        With table.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("WEB UI")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-web-ui-programming/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("HTTP API")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-http-api/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Example Source Code")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/other-resources/example-source-code/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        ' Adding the finished table after the intro paragraph fixes the page order: text first,
        ' then the programmatic links.
        FlowDocument.Blocks.Add(table)

        para = New Paragraph

        ' The variable now points to a new Table; the first table is already owned by FlowDocument
        ' and stays on the page.
        table = New Table
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)

        table.RowGroups.Add(New TableRowGroup)
        table.RowGroups(0).Rows.Add(New TableRow)
        With table.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            ' The second table's title is built the same way as the first: one bold 20-point cell
            ' spanning all three columns.
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Universal Driver Interface Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' The driver SDK links start here; rows 1 to 3 each hold three links, nine in all.
        With table.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Overview")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-udi/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Technical Overview")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/udi-technical-overview/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Create Driver")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/create-universal-driver-interface/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        With table.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Create Hosting Application")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/create-hosting-app/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Platform Support")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/udi-platform-support/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Deploy on Linux/Raspberry Pi")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/udi-deploy-linux-raspberry-pi/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' Final row of the driver table, again three cells so the grid stays full.
        With table.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("UDI for Raspberry Pi GPIO")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/udi-raspberry-pi-gpio/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Videos")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/videos-udi/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("FAQ")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/faqs-universal-driver-interface/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        ' The second table follows the first, so the driver links appear below the programmatic
        ' ones.
        FlowDocument.Blocks.Add(table)

        ' Assigning FlowDocument makes the built content visible in the rich text box.
        RichText.Document = FlowDocument
        ' This page offers only links, so the shared action button is hidden.
        btnAction.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows system requirements: an intro paragraph and one table. Under its title are a row of
    ''' three links and a row of two.
    ''' </summary>
    Private Sub ShowSysRequirements()
        ' Same opening steps as the other pages, so switching between pages starts from the same
        ' state.
        ClearClickEvent()

        RichText.Document.Blocks.Clear()
        ' Shading marks the requirements button as the selected page.
        btnSysRequirements.Background = Brushes.LightGray

        Dim para As New Paragraph
        para.Inlines.Add(vbCrLf & "Kestrel Plant Suite utilizes 3 Windows Services when running on Windows and 1 daemon service when running on Linux.  The main service is referred to as the FENREVEL Engine.  All services are multi-threaded and are compiled to Any CPU for execution on both 32 bit and 64 bit Windows operating systems and Linux 64 for Linux." & vbCrLf)
        para.FontSize = 14
        para.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(para)
        para = New Paragraph

        Dim table As New Table
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)

        table.RowGroups.Add(New TableRowGroup)
        table.RowGroups(0).Rows.Add(New TableRow)
        ' The title cell spans all three columns, matching the developer page.
        With table.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL System Requirements Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        With table.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Overview")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-system-requirements/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Operating Systems")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/getting-started-with-fenrevel/operating-systems/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Reccomended Hardware")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/getting-started-with-fenrevel/recommend-hardware/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' This row adds only two cells, so its third column stays empty.
        With table.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("SQL Server Requirements")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/getting-started-with-fenrevel/sql-system-requirements/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Installing SQL Server")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/installing-sql-server/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        ' Only one table is added here, so the page ends after the SQL Server links.
        FlowDocument.Blocks.Add(table)

        RichText.Document = FlowDocument
        ' Hidden as on the developer page, since nothing on this page uses btnAction.
        btnAction.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows the redundancy page with the same layout as the requirements page: an intro and one
    ''' table, holding a row of three links and a row of two.
    ''' </summary>
    Private Sub ShowRedundancy()
        ClearClickEvent()

        RichText.Document.Blocks.Clear()
        ' Shading this button alone shows which page is displayed.
        btnRedundancy.Background = Brushes.LightGray

        Dim para As New Paragraph
        para.Inlines.Add(vbCrLf & "Kestrel Plant Suite Service Oriented Architecture supports any number of parallel servers and client systems. Following are some key attributes that help promote automatic switchover of one system to another.  There multiple ways to implement redundancy for servers, data sources, databases, and applications." & vbCrLf)
        para.FontSize = 14
        para.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(para)
        para = New Paragraph

        Dim table As New Table
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)
        table.Columns.Add(New TableColumn)

        table.RowGroups.Add(New TableRowGroup)
        table.RowGroups(0).Rows.Add(New TableRow)
        With table.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Redundancy Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' First link row: the overview plus the two failover topics, one per column.
        With table.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Overview")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/overview-redundancy/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Driver Interface Failover")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/other-resources/driver-interface-failover/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Client Application Failover")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/other-resources/client-application-failover/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        table.RowGroups(0).Rows.Add(New TableRow)
        ' Two links here leave the third column blank for this row.
        With table.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal
            para = New Paragraph
            Dim hyperLink As New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Data Log to Same Table")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/redundant-data-logging-to-the-same-table-from-multiple-services/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))

            para = New Paragraph
            hyperLink = New Hyperlink()
            hyperLink.Foreground = Brushes.DeepSkyBlue
            hyperLink.Inlines.Add("Redundancy FAQ")
            hyperLink.NavigateUri = New Uri("https://docs.vendor.example/knowledge-base/frequently-asked-questions-redundancy/")
            AddHandler hyperLink.RequestNavigate, AddressOf LinkNavagate
            para.Inlines.Add(hyperLink)

            .Cells.Add(New TableCell(para))
        End With

        FlowDocument.Blocks.Add(table)

        RichText.Document = FlowDocument
        ' The action button is hidden because the redundancy page has nothing to act on.
        btnAction.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Starts the service control executable from the application's base directory. Process.Start
    ''' throws if the file cannot be found.
    ''' </summary>
    Private Sub FENREVELServicesApp(sender As Object, e As EventArgs)
        ' The returned Process is discarded, so this window neither waits for the program nor
        ' tracks it after it starts.
        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "\FENREVEL_Service_Control.exe")
    End Sub

    ''' <summary>
    ''' Starts the admin tool, then switches the window to the networking page.
    ''' </summary>
    Private Sub Security(sender As Object, e As EventArgs)
        ' The tool sits in the FENREVEL Engine subfolder under the base directory. If it is
        ' missing, Process.Start throws before ShowNetworking runs.
        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "\FENREVEL Engine\AdminCreate.exe")
        ' Process.Start returns once the tool has launched, so the networking page appears while
        ' the tool is still open.
        ShowNetworking()
    End Sub

    ''' <summary>
    ''' Login is delegated to the main window. parentMainWindow must be assigned before this fires,
    ''' otherwise the call raises NullReferenceException.
    ''' </summary>
    Private Sub Login(sender As Object, e As EventArgs)
        parentMainWindow.LogIn()
    End Sub

    ''' <summary>
    ''' Each Configure handler passes the original sender and args on to the main window's matching
    ''' mnuConfigure click handler. Choosing a step here therefore runs the same handler as the main
    ''' window's menu item.
    ''' </summary>
    Private Sub ConfigureDrivers(sender As Object, e As EventArgs)
        ' The sender passed on is the control clicked in this window, not a main-window menu item.
        parentMainWindow.mnuConfigureDrivers_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Tags follow the same forwarding pattern as drivers; nothing is changed on the way through.
    ''' </summary>
    Private Sub ConfigureTags(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureTags_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the data logging handler with the unchanged sender and args.
    ''' </summary>
    Private Sub ConfigureDataLogging(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureDataLogging_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the recipe handler; the (Object, EventArgs) signature lets any standard control
    ''' event be wired to it.
    ''' </summary>
    Private Sub ConfigureRecipe(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureRecipe_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the data route handler in the same way.
    ''' </summary>
    Private Sub ConfigureDataRoute(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureDataRoute_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the reports handler; no state in this window is read or changed first.
    ''' </summary>
    Private Sub ConfigureReports(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureReports_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the Excel handler with the clicked control as sender.
    ''' </summary>
    Private Sub ConfigureExcel(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureExcel_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the alarm logging handler, relying on parentMainWindow being set like the other
    ''' handlers do.
    ''' </summary>
    Private Sub ConfigureAlarmLogging(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureAlarmLogging_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the alarm notification handler in the same way.
    ''' </summary>
    Private Sub ConfigureAlarmNotification(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureAlarmNotification_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to the license handler, the last of the forwarding handlers in this class.
    ''' </summary>
    Private Sub ConfigureLicense(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureLicense_Click(sender, e)
    End Sub

End Class
