' Fills the window's RichText viewer with a help page for one of two product areas, either data
' logging or recipes, and turns the shared btnAction button into that area's configure command.
' ShowDataLogging and ShowRecipe follow the same steps. Each one calls ClearClickEvent, empties
' the current document and shades its own menu button light gray. It then appends an introductory
' paragraph and a three-column table of help hyperlinks to the FlowDocument member, assigns that
' document to RichText, and finally relabels, shows and rewires btnAction. Every hyperlink routes
' its RequestNavigate event to LinkNavagate, so link handling is the same on both pages.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents

#End Region ' Imports

Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

#Region "Constants and Variables"

#End Region ' Constants and Variables

#Region "Documents"

    ''' <summary>
    ''' Builds the data logging page: a 14-point intro paragraph, then a table with a bold title row
    ''' and five link rows grouped as support, featured, best practices, more, and fix-issues. It
    ''' ends by pointing btnAction at ConfigureDataLogging.
    ''' </summary>
    Private Sub ShowDataLogging()
        ' Runs before btnAction gets its new Click handler at the end of this method, so the call
        ' must stay first.
        ClearClickEvent()

        ' Empties the blocks of whatever document RichText currently shows. Once an earlier call
        ' has assigned FlowDocument to RichText.Document, this clears that same object, and the
        ' blocks added below do not pile up on top of the previous page.
        RichText.Document.Blocks.Clear()

        ' Marks this page's menu button as the selected one; only this button's background is
        ' changed here.
        btnDataLog.Background = Brushes.LightGray

        Dim para1 As New Paragraph()
        ' The line breaks before and after the sentence add blank space above and below the intro
        ' text inside the paragraph.
        para1.Inlines.Add(ControlChars.NewLine + "You can log data to SQL Server, Oracle, Access, MySQL, PostgreSQL, Cassandra, MongoDB, MariaDB, SQLite, InfluxDB, SQL Azure, Amazon Aurora, Amazon RDS, Amazon Redshift, Google Firebase, and CSV files based on event, continuously, time of day, or on data change." + ControlChars.NewLine)
        para1.FontSize = 14
        para1.Margin = New Thickness(5)
        ' Blocks go onto FlowDocument in display order: this paragraph first, then the table added
        ' near the end of the method.
        FlowDocument.Blocks.Add(para1)

        Dim paraTable As New Paragraph()
        ' The table gets exactly three columns, so each link row holds at most three cells; a
        ' fourth cell would fall outside the declared columns.
        Dim tableTVR As New Table()
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        ' All rows go into this single row group, which is why every later row is reached through
        ' RowGroups(0).
        tableTVR.RowGroups.Add(New TableRowGroup())
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        ' Each row is fetched by index right after it is added, so the index has to equal the
        ' number of rows added before it: 0 here, then 1 through 5. Inserting a row in the middle
        ' means renumbering all the rows after it.
        Dim TitleRow As TableRow = tableTVR.RowGroups(0).Rows(0)
        TitleRow.FontSize = 20
        TitleRow.FontWeight = FontWeights.Bold
        TitleRow.Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Datalogging Documents" + ControlChars.NewLine))))
        ' Spanning all three columns keeps the title in one cell across the full table width
        ' instead of squeezing it into the first column.
        TitleRow.Cells(0).ColumnSpan = 3
        ' The title text ends with a line break, which leaves a gap between the title and the
        ' first link row.
        TitleRow.Cells(0).TextAlignment = TextAlignment.Left

        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim SupportRow As TableRow = tableTVR.RowGroups(0).Rows(1)
        SupportRow.FontSize = 14
        SupportRow.FontWeight = FontWeights.Normal
        ' These variables are reassigned for each cell. Each cell receives a new Paragraph and
        ' Hyperlink, so no element ends up in two cells.
        Dim SupportPara As Paragraph
        Dim SupportHL As Hyperlink

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("Getting Started")
        ' New Uri throws if the string is not a well-formed URI, and that exception would stop the
        ' page partway through being built.
        SupportHL.NavigateUri = New Uri("https://help.example/getting-started/getting-started-data-logging/")
        ' Navigation is passed to LinkNavagate. Every hyperlink on both pages uses this same
        ' handler, so a change to how links open belongs there.
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("Parameter Properties")
        SupportHL.NavigateUri = New Uri("https://help.example/data-destinations/logging-group-common-properties/")
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("One Click Datalogging")
        SupportHL.NavigateUri = New Uri("https://help.example/data-destinations/one-click-database/")
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        ' Third row, index 2; same cell pattern as the row above, with its own three links.
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim FeaturedRow As TableRow = tableTVR.RowGroups(0).Rows(2)
        FeaturedRow.FontSize = 14
        FeaturedRow.FontWeight = FontWeights.Normal

        Dim FeaturedPara As Paragraph
        Dim FeaturedHL As Hyperlink

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("High Speed Logging From PLC")
        FeaturedHL.NavigateUri = New Uri("https://help.example/data-destinations/log-buffered-data-from-a-plc-or-controller/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("High Speed Logging From .Net")
        FeaturedHL.NavigateUri = New Uri("https://help.example/knowledge-base/data-logging-high-speed-data-from-visual-studio-applications/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("Azure SQL Logging")
        FeaturedHL.NavigateUri = New Uri("https://help.example/data-destinations/windows-azure-setup/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        ' Index 3, the fourth row.
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim BestPracticesRow As TableRow = tableTVR.RowGroups(0).Rows(3)
        BestPracticesRow.FontSize = 14
        BestPracticesRow.FontWeight = FontWeights.Normal
        Dim BestPracticesPara As Paragraph
        Dim BestPracticesHL As Hyperlink

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("Amazon RDS and Auroa Logging")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/data-destinations/setup-amazon-rds-db-iiot/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("Logging from Multiple Services")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/other-resources/redundant-data-logging-to-the-same-table-from-multiple-services/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("Performance Benchmarks")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/knowledge-base/data-historian-performance/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        ' Index 4, the fifth row.
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim MoreRow As TableRow = tableTVR.RowGroups(0).Rows(4)
        MoreRow.FontSize = 14
        MoreRow.FontWeight = FontWeights.Normal
        Dim MorePara As Paragraph
        Dim MoreHL As Hyperlink

        MorePara = New Paragraph()
        MoreHL = New Hyperlink()
        MoreHL.Foreground = Brushes.DeepSkyBlue
        MoreHL.Inlines.Add("Programmatic Interface")
        MoreHL.NavigateUri = New Uri("https://help.example/sdk/articles/beldato_datalogginggroups.html")
        AddHandler MoreHL.RequestNavigate, AddressOf LinkNavagate
        MorePara.Inlines.Add(MoreHL)
        MoreRow.Cells.Add(New TableCell(MorePara))

        MorePara = New Paragraph()
        MoreHL = New Hyperlink()
        MoreHL.Foreground = Brushes.DeepSkyBlue
        MoreHL.Inlines.Add("Videos")
        MoreHL.NavigateUri = New Uri("https://help.example/video/videos-data-logging/")
        AddHandler MoreHL.RequestNavigate, AddressOf LinkNavagate
        MorePara.Inlines.Add(MoreHL)
        MoreRow.Cells.Add(New TableCell(MorePara))

        MorePara = New Paragraph()
        MoreHL = New Hyperlink()
        MoreHL.Foreground = Brushes.DeepSkyBlue
        MoreHL.Inlines.Add("FAQ")
        MoreHL.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-data-logging/")
        AddHandler MoreHL.RequestNavigate, AddressOf LinkNavagate
        MorePara.Inlines.Add(MoreHL)
        MoreRow.Cells.Add(New TableCell(MorePara))

        ' Index 5 is the last row. It gets only two cells, so its third column stays empty.
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim FixIssuesRow As TableRow = tableTVR.RowGroups(0).Rows(5)
        FixIssuesRow.FontSize = 14
        FixIssuesRow.FontWeight = FontWeights.Normal
        Dim FixIssuesPara As Paragraph
        Dim FixIssuesHL As Hyperlink

        FixIssuesPara = New Paragraph()
        FixIssuesHL = New Hyperlink()
        FixIssuesHL.Foreground = Brushes.DeepSkyBlue
        FixIssuesHL.Inlines.Add("How To")
        FixIssuesHL.NavigateUri = New Uri("https://help.example/knowledge-base/how-to-data-logging/")
        AddHandler FixIssuesHL.RequestNavigate, AddressOf LinkNavagate
        FixIssuesPara.Inlines.Add(FixIssuesHL)
        FixIssuesRow.Cells.Add(New TableCell(FixIssuesPara))

        FixIssuesPara = New Paragraph()
        FixIssuesHL = New Hyperlink()
        FixIssuesHL.Foreground = Brushes.DeepSkyBlue
        FixIssuesHL.Inlines.Add("Troubleshooting")
        FixIssuesHL.NavigateUri = New Uri("https://help.example/troubleshooting/troubleshooting-datalogging/")
        AddHandler FixIssuesHL.RequestNavigate, AddressOf LinkNavagate
        FixIssuesPara.Inlines.Add(FixIssuesHL)
        FixIssuesRow.Cells.Add(New TableCell(FixIssuesPara))

        ' The table is added after the intro paragraph, so it appears below that text.
        FlowDocument.Blocks.Add(tableTVR)
        ' Assigning FlowDocument is what puts the blocks added above on screen in the RichText
        ' control.
        RichText.Document = FlowDocument

        ' btnAction is shared by both pages. Only its label and Click handler show which page is
        ' active; the visibility and green background are set the same way on each page.
        btnAction.Content = "Configure Data Logging"
        btnAction.Visibility = Visibility.Visible
        ' AddHandler adds to the existing handlers and does not replace them. That is why
        ' ClearClickEvent runs at the top of the method, before this attachment.
        AddHandler btnAction.Click, AddressOf ConfigureDataLogging
        btnAction.Background = Brushes.ForestGreen
    End Sub

    ''' <summary>
    ''' Builds the recipe page in the same order as ShowDataLogging. The differences are the intro
    ''' text, the title, and four link rows instead of five, and btnAction is bound to
    ''' ConfigureRecipe.
    ''' </summary>
    Private Sub ShowRecipe()
        ' Has to run before the ConfigureRecipe handler is attached at the end of the method.
        ClearClickEvent()

        ' Clears the displayed document so the recipe blocks replace the previous page rather than
        ' add to it.
        RichText.Document.Blocks.Clear()

        btnRecipe.Background = Brushes.LightGray

        Dim para1 As New Paragraph()
        ' Wrapped in line breaks like the data logging intro, for the same spacing.
        para1.Inlines.Add(ControlChars.NewLine + "The FENREVEL Recipe product provides data transfer from databases to Industry 4.0 data. The data target can be from local or remote FENREVEL Services of Tag Parameter Values.  The execution can be continuous up to 1 second speed, event driven from a Tag Parameter value, or at a specific time of day." + ControlChars.NewLine)
        para1.FontSize = 14
        ' 2.5 * 2 evaluates to 5, giving the same five-unit margin on every side as the data
        ' logging intro paragraph.
        para1.Margin = New Thickness(2.5 * 2)
        FlowDocument.Blocks.Add(para1)

        Dim paraTable As New Paragraph()
        Dim tableTVR As New Table()
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.RowGroups.Add(New TableRowGroup())
        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        ' Row indexes here run from 0 to 4 and must match the order in which rows are added.
        Dim TitleRow As TableRow = tableTVR.RowGroups(0).Rows(0)
        TitleRow.FontSize = 20
        TitleRow.FontWeight = FontWeights.Bold
        TitleRow.Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Recipe Documents" + ControlChars.NewLine))))
        ' Spans the three declared columns so the title fills the table's full width.
        TitleRow.Cells(0).ColumnSpan = 3
        TitleRow.Cells(0).TextAlignment = TextAlignment.Left

        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        Dim SupportRow As TableRow = tableTVR.RowGroups(0).Rows(1)
        SupportRow.FontSize = 14
        SupportRow.FontWeight = FontWeights.Normal
        ' Reused for each support cell. Each assignment creates a new Paragraph and Hyperlink, so
        ' no inline is shared between cells.
        Dim SupportPara As Paragraph
        Dim SupportHL As Hyperlink

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("Overview")
        ' A malformed URI string would make New Uri throw and leave the page half built.
        SupportHL.NavigateUri = New Uri("https://help.example/knowledge-base/overview-recipe/")
        ' Sends link activation to LinkNavagate, the same handler the data logging links use.
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("Getting Started")
        SupportHL.NavigateUri = New Uri("https://help.example/getting-started/getting-started-recipe/")
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        SupportPara = New Paragraph()
        SupportHL = New Hyperlink()
        SupportHL.Foreground = Brushes.DeepSkyBlue
        SupportHL.Inlines.Add("Add, Delete, Modify")
        SupportHL.NavigateUri = New Uri("https://help.example/data-sources/recipe/add-delete-modify-recipe/")
        AddHandler SupportHL.RequestNavigate, AddressOf LinkNavagate
        SupportPara.Inlines.Add(SupportHL)
        SupportRow.Cells.Add(New TableCell(SupportPara))

        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        ' Index 2: the featured row, with three cells.
        Dim FeaturedRow As TableRow = tableTVR.RowGroups(0).Rows(2)
        FeaturedRow.FontSize = 14
        FeaturedRow.FontWeight = FontWeights.Normal

        Dim FeaturedPara As Paragraph
        Dim FeaturedHL As Hyperlink

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("Recipe Properties")
        FeaturedHL.NavigateUri = New Uri("https://help.example/data-sources/recipe/recipe-common-properties/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("Save and Load")
        FeaturedHL.NavigateUri = New Uri("https://help.example/data-sources/recipe/save-load-recipes/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        FeaturedPara = New Paragraph()
        FeaturedHL = New Hyperlink()
        FeaturedHL.Foreground = Brushes.DeepSkyBlue
        FeaturedHL.Inlines.Add("CSV Export and Import")
        FeaturedHL.NavigateUri = New Uri("https://help.example/knowledge-base/recipes-csv-export-and-import/")
        AddHandler FeaturedHL.RequestNavigate, AddressOf LinkNavagate
        FeaturedPara.Inlines.Add(FeaturedHL)
        FeaturedRow.Cells.Add(New TableCell(FeaturedPara))

        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        ' Index 3: the best practices row, which holds the programmatic interface, video and FAQ
        ' links.
        Dim BestPracticesRow As TableRow = tableTVR.RowGroups(0).Rows(3)
        BestPracticesRow.FontSize = 14
        BestPracticesRow.FontWeight = FontWeights.Normal
        Dim BestPracticesPara As Paragraph
        Dim BestPracticesHL As Hyperlink

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("Programmatic Interface")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/knowledge-base/recipes-programmatic-interface/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("Videos")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/knowledge-base/videos-recipe/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        BestPracticesPara = New Paragraph()
        BestPracticesHL = New Hyperlink()
        BestPracticesHL.Foreground = Brushes.DeepSkyBlue
        BestPracticesHL.Inlines.Add("FAQ")
        BestPracticesHL.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-recipe/")
        AddHandler BestPracticesHL.RequestNavigate, AddressOf LinkNavagate
        BestPracticesPara.Inlines.Add(BestPracticesHL)
        BestPracticesRow.Cells.Add(New TableCell(BestPracticesPara))

        tableTVR.RowGroups(0).Rows.Add(New TableRow())
        ' Index 4 is the last recipe row. It has a single cell, so its second and third columns
        ' stay empty.
        Dim FixIssuesRow As TableRow = tableTVR.RowGroups(0).Rows(4)
        FixIssuesRow.FontSize = 14
        FixIssuesRow.FontWeight = FontWeights.Normal
        Dim FixIssuesPara As Paragraph
        Dim FixIssuesHL As Hyperlink

        FixIssuesPara = New Paragraph()
        FixIssuesHL = New Hyperlink()
        FixIssuesHL.Foreground = Brushes.DeepSkyBlue
        FixIssuesHL.Inlines.Add("Troubleshooting")
        FixIssuesHL.NavigateUri = New Uri("https://help.example/troubleshooting/troubleshooting-recipe/")
        AddHandler FixIssuesHL.RequestNavigate, AddressOf LinkNavagate
        FixIssuesPara.Inlines.Add(FixIssuesHL)
        FixIssuesRow.Cells.Add(New TableCell(FixIssuesPara))

        ' The table is placed after the intro paragraph in FlowDocument.
        FlowDocument.Blocks.Add(tableTVR)
        ' Shows the assembled recipe document in the RichText control.
        RichText.Document = FlowDocument

        btnAction.Content = "Configure Recipe"
        btnAction.Visibility = Visibility.Visible
        ' This is attached after ClearClickEvent ran at the top of the method, so ConfigureRecipe
        ' is added to btnAction's Click event on every visit to this page.
        AddHandler btnAction.Click, AddressOf ConfigureRecipe
        btnAction.Background = Brushes.ForestGreen
    End Sub

#End Region ' Documents

End Class
