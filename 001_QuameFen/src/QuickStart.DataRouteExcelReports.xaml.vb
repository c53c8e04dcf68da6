Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

#Region "Documents"

    ''' <summary>
    ''' Builds the data route page: an intro paragraph, a table of documentation links, and
    ''' btnAction pointed at ConfigureDataRoute.
    ''' </summary>
    Private Sub ShowDataRoute()
        ' Must run before the AddHandler on btnAction below, as in ShowDataLogging.
        ClearClickEvent()
        ' Clears whatever document the box currently shows. After the first page that is
        ' FlowDocument itself, so the blocks added below start from an empty document.
        RichText.Document.Blocks.Clear()
        ' ClearClickEvent has just reset every area button, so only this one stays highlighted.
        btnDataRoute.Background = Brushes.LightGray

        ' AddIntroParagraph and AddDocumentsTable append to FlowDocument, so they must follow the
        ' Clear above.
        AddIntroParagraph("Data Route transfers values from source Tags to destination Tags of local or remote FENREVEL Services, with an optional delay for each route, and between Tags and databases.")
        ' Six entries make three text and address pairs, so the loop runs with i = 0, 2, 4 and
        ' fills exactly one row of three links.
        AddDocumentsTable("FENREVEL Data Route Documents", {
            "Getting Started", "https://help.example/getting-started/getting-started-data-route/",
            "Data Route Properties", "https://help.example/data-route/data-route-properties/",
            "Troubleshooting", "https://help.example/troubleshooting/troubleshooting-data-route/"})
        RichText.Document = FlowDocument

        ' ClearClickEvent later detaches ConfigureDataRoute by matching this exact caption, so the
        ' text must stay identical to its Case string.
        btnAction.Content = "Configure Data Route"
        btnAction.Visibility = Visibility.Visible
        AddHandler btnAction.Click, AddressOf ConfigureDataRoute
        btnAction.Background = Brushes.ForestGreen
    End Sub

    ''' <summary>
    ''' Builds the Excel page; btnAction starts the Excel Tag Browser through ConfigureExcel.
    ''' </summary>
    Private Sub ShowExcel()
        ' Same sequence as ShowDataRoute; the caption set below must again match ClearClickEvent.
        ClearClickEvent()
        RichText.Document.Blocks.Clear()
        btnExcel.Background = Brushes.LightGray

        AddIntroParagraph("The Excel Tag Browser browses the Tags of local and remote FENREVEL Services and places their live values in Excel cells.")
        AddDocumentsTable("FENREVEL Excel Documents", {
            "Getting Started", "https://help.example/getting-started/getting-started-excel/",
            "Excel Tag Browser", "https://help.example/excel/excel-tag-browser/",
            "Troubleshooting", "https://help.example/troubleshooting/troubleshooting-excel/"})
        RichText.Document = FlowDocument

        btnAction.Content = "Configure Excel"
        btnAction.Visibility = Visibility.Visible
        AddHandler btnAction.Click, AddressOf ConfigureExcel
        btnAction.Background = Brushes.ForestGreen
    End Sub

    ''' <summary>
    ''' Builds the reports page; btnAction opens the Reports configuration through ConfigureReports.
    ''' </summary>
    Private Sub ShowReports()
        ' Same sequence; "Configure Reports" is the caption ClearClickEvent matches to remove
        ' ConfigureReports.
        ClearClickEvent()
        RichText.Document.Blocks.Clear()
        btnReports.Background = Brushes.LightGray

        AddIntroParagraph("Reports are designed with the Report Designer and run by the FENREVEL Service from logged data and alarms, on a schedule or on an event, and can be saved as files or sent by email.")
        AddDocumentsTable("FENREVEL Reports Documents", {
            "Getting Started", "https://help.example/getting-started/getting-started-reports/",
            "Report Properties", "https://help.example/reports/report-properties/",
            "Troubleshooting", "https://help.example/troubleshooting/troubleshooting-reports/"})
        RichText.Document = FlowDocument

        btnAction.Content = "Configure Reports"
        btnAction.Visibility = Visibility.Visible
        AddHandler btnAction.Click, AddressOf ConfigureReports
        btnAction.Background = Brushes.ForestGreen
    End Sub

    Private Sub AddIntroParagraph(Text As String)
        Dim para1 As New Paragraph()
        ' The line breaks before and after the text leave blank space around the intro.
        para1.Inlines.Add(ControlChars.NewLine + Text + ControlChars.NewLine)
        para1.FontSize = 14
        para1.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(para1)
    End Sub

    ''' <summary>
    ''' Adds a three-column table: the title across the top, then the links, given as text and
    ''' address pairs, three to a row. Every link opens through LinkNavagate.
    ''' </summary>
    Private Sub AddDocumentsTable(Title As String, Links As String())
        ' An empty Links array skips the loop and leaves only the title row. With an odd count the
        ' last entry is ignored, because the loop stops at Length - 2: seven entries give i = 0,
        ' 2, 4, and Links(6) is unused.
        Dim tableTVR As New Table()
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.Columns.Add(New TableColumn())
        tableTVR.RowGroups.Add(New TableRowGroup())

        Dim TitleRow As New TableRow()
        TitleRow.FontSize = 20
        TitleRow.FontWeight = FontWeights.Bold
        TitleRow.Cells.Add(New TableCell(New Paragraph(New Run(Title + ControlChars.NewLine))))
        ' The span of 3 must match the three columns added above.
        TitleRow.Cells(0).ColumnSpan = 3
        TitleRow.Cells(0).TextAlignment = TextAlignment.Left
        tableTVR.RowGroups(0).Rows.Add(TitleRow)

        Dim LinkRow As TableRow = Nothing
        For i As Integer = 0 To Links.Length - 2 Step 2
            ' A new row starts when there is none yet or the current one is full. For example,
            ' four links fill one row of three, then a second row with a single cell.
            If LinkRow Is Nothing OrElse LinkRow.Cells.Count = 3 Then
                LinkRow = New TableRow()
                LinkRow.FontSize = 14
                LinkRow.FontWeight = FontWeights.Normal
                tableTVR.RowGroups(0).Rows.Add(LinkRow)
            End If
            Dim LinkPara As New Paragraph()
            Dim LinkHL As New Hyperlink()
            LinkHL.Foreground = Brushes.DeepSkyBlue
            LinkHL.Inlines.Add(Links(i))
            ' New Uri throws UriFormatException on a malformed or relative address, so every
            ' address entry must be absolute.
            LinkHL.NavigateUri = New Uri(Links(i + 1))
            ' Each Hyperlink is new on every call, so the handler is attached once per link and
            ' does not pile up when a page is shown again.
            AddHandler LinkHL.RequestNavigate, AddressOf LinkNavagate
            LinkPara.Inlines.Add(LinkHL)
            LinkRow.Cells.Add(New TableCell(LinkPara))
        Next

        ' The table is appended after the intro paragraph, so on-screen order follows the order of
        ' these calls.
        FlowDocument.Blocks.Add(tableTVR)
    End Sub

#End Region ' Documents

End Class
