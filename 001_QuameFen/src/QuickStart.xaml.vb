' Quick-start help window that swaps topic pages into the RichText control. Each topic button's
' Click handler calls a Show method. ShowServices and ShowSecurity each follow the same sequence:
' call ClearClickEvent, highlight their own button, empty the displayed document, then rebuild the
' shared FlowDocument field. The rebuilt page holds guidance paragraphs, an optional screenshot
' and a three-column table of documentation hyperlinks whose RequestNavigate events all go to
' LinkNavagate. The method then makes that document RichText's content again and repurposes
' btnAction for the topic. On Loaded the window opens on the Services page and sets cb_DoNotShow
' from Settings_DoNotShowQuickStart.
Imports System.Windows.Controls.Primitives
Imports MahApps.Metro.Controls
Imports QuameFen.ModuleNetworkConnect


Partial Public Class QuickStart
    Inherits MetroWindow

    ''' <summary>
    ''' This field is reused by every topic rather than recreated. After the first topic is shown,
    ''' it is the same object as RichText.Document, so the Blocks.Clear at the start of the next
    ''' topic empties this field too. Example: Services leaves six blocks here (title, three text
    ''' paragraphs, the screenshot paragraph and the table). Clicking Security clears them to zero
    ''' and adds two, one paragraph and one table.
    ''' </summary>
    Dim FlowDocument As New FlowDocument
    ''' <summary>
    ''' Built once per window by parsing an ARGB hex string with BrushConverter. ConvertFrom returns
    ''' Object, so this assignment compiles only through an implicit narrowing conversion to Brush.
    ''' </summary>
    Dim btnBackBrush As Brush = New BrushConverter().ConvertFrom("#FF2F2F2F")
    ''' <summary>
    ''' Friend access lets other code in the same assembly hand this window a reference to a
    ''' MainWindow.
    ''' </summary>
    Friend parentMainWindow As MainWindow

    ''' <summary>
    ''' InitializeComponent must run first so the XAML-named controls used by every handler below
    ''' exist before Loaded fires.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Services is the page shown each time the window loads. The checkbox is only initialised here
    ''' from Settings_DoNotShowQuickStart.
    ''' </summary>
    Private Sub QuickStart_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ShowServices()
        cb_DoNotShow.IsChecked = Settings_DoNotShowQuickStart
    End Sub

    ''' <summary>
    ''' Each topic button is bound one-to-one through Handles to its Show method, which rebuilds the
    ''' whole page. Clicking the topic already displayed simply rebuilds it from scratch.
    ''' </summary>
    Private Sub BtnServices_Click(sender As Object, e As RoutedEventArgs) Handles btnServices.Click
        ShowServices()
    End Sub

    ''' <summary>
    ''' Declared with no parameters: VB relaxed delegate conversion lets a Handles clause bind a
    ''' parameterless Sub to the Click event.
    ''' </summary>
    Private Sub btnSecurity_Click() Handles btnSecurity.Click
        ShowSecurity()
    End Sub

    Private Sub BtnNetwork_Click(sender As Object, e As RoutedEventArgs) Handles btnNetwork.Click
        ShowNetworking()
    End Sub

    Private Sub BtnLicense_Click(sender As Object, e As RoutedEventArgs) Handles btnLicense.Click
        ShowLicense()
    End Sub

    Private Sub BtnOptions_Click(sender As Object, e As RoutedEventArgs) Handles btnOptions.Click
        ShowOptions()
    End Sub

    Private Sub BtnDrivers_Click(sender As Object, e As RoutedEventArgs) Handles btnDrivers.Click
        ShowDrivers()
    End Sub

    Private Sub BtnTags_Click(sender As Object, e As RoutedEventArgs) Handles btnTags.Click
        ShowTags()
    End Sub

    Private Sub BtnDataLog_Click(sender As Object, e As RoutedEventArgs) Handles btnDataLog.Click
        ShowDataLogging()
    End Sub

    Private Sub BtnRecipe_Click(sender As Object, e As RoutedEventArgs) Handles btnRecipe.Click
        ShowRecipe()
    End Sub

    Private Sub BtnAlarming_Click(sender As Object, e As RoutedEventArgs) Handles btnAlarming.Click
        ShowAlarming()
    End Sub

    Private Sub BtnTrending_Click(sender As Object, e As RoutedEventArgs) Handles btnTrending.Click
        ShowTrending()
    End Sub

    Private Sub BtnDataRoute_Click(sender As Object, e As RoutedEventArgs) Handles btnDataRoute.Click
        ShowDataRoute()
    End Sub

    Private Sub BtnExcel_Click(sender As Object, e As RoutedEventArgs) Handles btnExcel.Click
        ShowExcel()
    End Sub

    Private Sub BtnReports_Click(sender As Object, e As RoutedEventArgs) Handles btnReports.Click
        ShowReports()
    End Sub

    Private Sub BtnVisualization_Click(sender As Object, e As RoutedEventArgs) Handles btnVisualization.Click
        ShowVisualization()
    End Sub

    Private Sub BtnProgrammatic_Click(sender As Object, e As RoutedEventArgs) Handles btnProgrammatic.Click
        ShowProgrammatic()
    End Sub

    Private Sub BtnSysRequirements_Click(sender As Object, e As RoutedEventArgs) Handles btnSysRequirements.Click
        ShowSysRequirements()
    End Sub

    ''' <summary>
    ''' Like every other topic handler, this one only forwards to its Show method; all page building
    ''' happens there.
    ''' </summary>
    Private Sub BtnRedundancy_Click(sender As Object, e As RoutedEventArgs) Handles btnRedundancy.Click
        ShowRedundancy()
    End Sub

    ''' <summary>
    ''' Builds the Services topic: guidance text, a screenshot, a table of nine documentation links,
    ''' and btnAction wired to FENREVELServicesApp.
    ''' </summary>
    Private Sub ShowServices()

        ' Runs before anything else on the page. This matters because the AddHandler at the end of
        ' this method appends to btnAction's existing Click handlers rather than replacing them.
        ClearClickEvent()
        ' LightGray marks Services as the active topic in the button list.
        btnServices.Background = Brushes.LightGray
        ' This must precede the additions below. Once a topic has been shown, RichText.Document is
        ' the FlowDocument field itself, so skipping the clear would stack the new blocks under
        ' the old page. On the very first call it clears the document supplied by XAML, while the
        ' field is still empty.
        RichText.Document.Blocks.Clear()

        ' Centered 16-point bold title. The body paragraphs that follow use 14 points with a
        ' uniform 5-unit margin.
        Dim firstParagraph As New Paragraph(New Bold(New Run("Welcome to the FENREVEL quick start guide.")))
        firstParagraph.TextAlignment = TextAlignment.Center
        firstParagraph.FontSize = 16

        FlowDocument.Blocks.Add(firstParagraph)
        ' The same variable is reused for each new Paragraph. Each one is added to Blocks before
        ' the variable is replaced, so earlier paragraphs stay in the document.
        firstParagraph = New Paragraph(New Run("This guide is designed to get your first projects off the ground quickly while walking you through the basic requirements for setting up your first system. This guide also provides links to videos and documentation for each of the topics on the left."))
        firstParagraph.FontSize = 14
        firstParagraph.Margin = New Thickness(5)
        firstParagraph.TextAlignment = TextAlignment.Left
        FlowDocument.Blocks.Add(firstParagraph)

        firstParagraph = New Paragraph(New Run("There are a few steps that should be taken just after installing FENREVEL so let’s get them out of the way so the configuration tool will be properly configured to communicate with your local or remote FENREVEL services."))
        firstParagraph.FontSize = 14
        firstParagraph.Margin = New Thickness(5)
        firstParagraph.TextAlignment = TextAlignment.Left
        FlowDocument.Blocks.Add(firstParagraph)

        firstParagraph = New Paragraph()
        ' Strings passed to Inlines.Add become Run elements, so the bold label and the plain
        ' instructions sit together in one paragraph.
        firstParagraph.Inlines.Add(New Bold(New Run("FENREVEL Service:")))
        firstParagraph.Inlines.Add(" The first step is to start the FENREVEL services. You may have already completed this task when installing FENREVEL." & vbCrLf)
        firstParagraph.Inlines.Add(" Click the FENREVEL Services button below to start or check the status of the FENREVEL Services. The Services should be set to running as in the image below." & vbCrLf & " You can skip this step If you have already started the FENREVEL Services." & vbCrLf)
        ' Font size, margin and alignment are set after the inlines are added; the order does not
        ' matter because these properties apply to the paragraph as a whole.
        firstParagraph.FontSize = 14
        firstParagraph.Margin = New Thickness(5)
        firstParagraph.TextAlignment = TextAlignment.Left
        firstParagraph.Inlines.Add(vbCrLf)
        FlowDocument.Blocks.Add(firstParagraph)

        firstParagraph = New Paragraph()

        ' The image gets a fixed 420 by 420 box with Stretch.Fill, so a non-square screenshot is
        ' scaled unevenly to fill it.
        Dim myImage As New Image()
        myImage.Width = 420
        myImage.Height = 420
        ' The pack URI loads the screenshot from the application's resources, not from a file path
        ' on disk.
        myImage.Source = New BitmapImage(New Uri("pack://application:,,/Images/Services.PNG"))
        myImage.Stretch = Stretch.Fill
        ' InlineUIContainer lets a UIElement such as an Image sit inside a Paragraph's inline
        ' flow. TextTop aligns its top with the top of the text line.
        Dim Inline As New InlineUIContainer(myImage)
        Inline.BaselineAlignment = BaselineAlignment.TextTop
        firstParagraph.Inlines.Add(Inline)
        FlowDocument.Blocks.Add(firstParagraph)

        ' The table has three columns: one header row spanning all of them, then three rows of
        ' three hyperlinks, nine links in total.
        Dim myTable As New Table()
        ' Create 3 Columns. 
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())

        ' Create 1 row group.
        myTable.RowGroups.Add(New TableRowGroup())

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        ' Rows are addressed by a hard-coded index right after each Add, so the index must equal
        ' the number of rows already added. Inserting a row means renumbering every later With.
        With myTable.RowGroups(0).Rows(0)
            ' Font settings on the TableRow are inherited by its cells, making this header
            ' 20-point bold while the link rows reset to 14-point normal.
            .FontSize = 20
            .FontWeight = FontWeights.Bold

            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Service Documents" & vbCrLf))))
            ' ColumnSpan 3 lets the single header cell cover the full width of the three-column
            ' table.
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        With myTable.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            ' hlink is declared inside each With block, so it is scoped to that row and must be
            ' declared again in the next row's block.
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Overview")
            ' Outside a navigation host, a Hyperlink does not follow NavigateUri by itself. The
            ' RequestNavigate handler attached next receives the request instead.
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/overview-service/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            ' Each added cell fills the next column from left to right, so link order in the code
            ' is column order on screen.
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Selecting Service")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/selecting-service/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Runtime Control")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/runtime-control/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        With myTable.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Service Logon")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/service-logon/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Service Control Manager")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/service-control-manager/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("FENREVEL Service Control")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/service-control/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        With myTable.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Service Options")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/service-defaults/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Remoting Security")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/system-configuration/remoting-security/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Service FAQ")
            ' Unlike the other eight links in this table, this last link points into the
            ' knowledge-base section rather than system-configuration.
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-windows-services/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With
        ' Add the table.
        FlowDocument.Blocks.Add(myTable)
        ' Assigning the field makes it RichText's document from here on, which is why the next
        ' topic's Clear also empties it.
        RichText.Document = FlowDocument
        ' btnAction is shared by both pages built here. Each sets its caption, visibility, colour
        ' and Click handler as its last step.
        btnAction.Content = "FENREVEL Services"
        btnAction.Visibility = Windows.Visibility.Visible
        ' FENREVELServicesApp runs when the action button is clicked while this page is showing,
        ' alongside any handler still attached from before.
        AddHandler btnAction.Click, AddressOf FENREVELServicesApp
        btnAction.Background = Brushes.ForestGreen
    End Sub

    ''' <summary>
    ''' Builds the Security topic the same way as ShowServices, but with no title or screenshot. It
    ''' adds one guidance paragraph, then a table whose header is followed by eight links, and wires
    ''' btnAction to Security.
    ''' </summary>
    Private Sub ShowSecurity()
        ClearClickEvent()
        btnSecurity.Background = Brushes.LightGray
        ' The same ordering rule as in ShowServices applies: clear before adding, because the
        ' field and RichText.Document are one object after the first topic.
        RichText.Document.Blocks.Clear()

        Dim firstParagraph As New Paragraph()
        ' This page's single paragraph starts with a vbCrLf Run. The bold Note and Security labels
        ' are separate inlines interleaved with plain text inside it.
        firstParagraph.Inlines.Add(vbCrLf & "The first step Is to create an Admin User for the FENREVEL configuration tool to Login with when connecting to the FENREVEL service. This user Is what you will use each time you create or modify an FENREVEL configuration. It Is important that you remember the Admin username and password that you created." & vbCrLf)
        firstParagraph.Inlines.Add(New Bold(New Run(" Note: ")))
        firstParagraph.Inlines.Add(" If you should forget the Admin username and password you can repeat this process to create a new Admin User." & vbCrLf & "Click the ")
        firstParagraph.Inlines.Add(New Bold(New Run("Security ")))
        firstParagraph.Inlines.Add("button below to create an Admin User. Once you have created an Admin user you can then go to Configure Security or Configure Users to add additional security groups and users as needed." & vbCrLf & " Skip this step If you have already created an Admin user.")
        firstParagraph.FontSize = 14
        firstParagraph.Margin = New Thickness(5)
        firstParagraph.TextAlignment = TextAlignment.Left
        FlowDocument.Blocks.Add(firstParagraph)

        Dim myTable As New Table()
        ' Create 3 Columns. 
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())

        ' Create 1 row group.
        myTable.RowGroups.Add(New TableRowGroup())

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        ' Header row 0 spans all three columns, matching the Services page layout.
        With myTable.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold

            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Security Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        ' Rows 1 and 2 each receive three link cells, filling every column.
        With myTable.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Overview")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/overview-security/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Getting Started")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-security/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Restrict Tag Access")
            hlink.NavigateUri = New Uri("https://docs.example/getting-started/restrict-tag-access/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        With myTable.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("CSV Import and Export")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/security-groups-and-users-csv-export-and-import/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Programmatic Interface")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/security-and-users-programmatic-interface/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Security Videos")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-security/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With

        ' Add 1 row.
        myTable.RowGroups(0).Rows.Add(New TableRow())
        ' Only two cells are added to this row, so its third column stays empty.
        With myTable.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            firstParagraph = New Paragraph()
            Dim hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Security Updates")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/security-updates/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))

            firstParagraph = New Paragraph()
            hlink = New Hyperlink()
            hlink.Foreground = Brushes.DeepSkyBlue
            hlink.Inlines.Add("Security FAQ")
            hlink.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-security/")
            AddHandler hlink.RequestNavigate, AddressOf LinkNavagate
            firstParagraph.Inlines.Add(hlink)
            .Cells.Add(New TableCell(firstParagraph))
        End With
        ' Add the table.
        FlowDocument.Blocks.Add(myTable)
        ' Makes the field RichText's document again so the next topic's Clear acts on it.
        RichText.Document = FlowDocument
        btnAction.Content = "Security"
        btnAction.Visibility = Windows.Visibility.Visible
        ' Security runs when btnAction is clicked on this page. ClearClickEvent ran at the top of
        ' this method, before this handler was added.
        AddHandler btnAction.Click, AddressOf Security
        btnAction.Background = Brushes.ForestGreen
    End Sub

End Class
