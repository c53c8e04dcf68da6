' Builds the Tags help page in the QuickStart window's rich-text area. The page is an introductory
' paragraph followed by three three-column tables of help-topic hyperlinks, grouped under bold
' headings for tags, calculation tags and JSON. ShowTags first resets the display and highlights
' btnTags. It then appends paragraphs and tables to FlowDocument in display order and assigns that
' document to RichText. Last, it turns the shared btnAction button into a "Configure Tags"
' launcher. Every hyperlink sends its RequestNavigate event to LinkNavagate, and the button's
' Click goes to ConfigureTags.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

#Region "Form Level Variables"


#End Region

#Region "Main Window Functions"

    ''' <summary>
    ''' Rebuilds the whole page on every call, so each call starts from an empty document and makes
    ''' fresh Hyperlink objects; blocks are never appended to a previous rendering of this page.
    ''' </summary>
    Private Sub ShowTags()
        ' Runs before any content is built and before a new Click handler is attached to btnAction
        ' at the end of this method.
        ClearClickEvent()
        ' Empties the currently displayed document so that the blocks added below are the only
        ' content once FlowDocument is assigned.
        RichText.Document.Blocks.Clear()
        ' Gray background marks Tags as the selected section button.
        btnTags.Background = Brushes.LightGray
        Dim par As New Paragraph
        ' The vbCrLf at each end puts a blank line above and below the introductory text inside
        ' the single paragraph.
        par.Inlines.Add(vbCrLf & "FENREVEL Tags are the center of your project. You will define tags for each data point used in your project. Adding tags can be accomplished in a number of ways (Manually, Using CSV Export and Import, and Programmatically)." & vbCrLf)
        par.FontSize = 14
        ' A uniform 5-unit margin on all four sides of the intro paragraph.
        par.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(par)
        ' Each table has three equal columns; every link row fills cells left to right, so a row
        ' with fewer than three cells leaves its right-hand columns blank.
        Dim tbl As New Table
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        ' All rows go into this one row group, which is why every row below is reached through
        ' RowGroups(0).
        tbl.RowGroups.Add(New TableRowGroup)

        ' Rows are always added and then read back by their new index (0, 1, 2, ...); each With
        ' must use the index of the row just added, or its settings land on the wrong row.
        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(0)
            ' Font settings on the row are inherited by the paragraphs in its cells, so the
            ' heading text is 20pt bold without styling the Run itself.
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Tag Documents" & vbCrLf))))
            ' Spanning all three columns lets the heading run across the table width instead of
            ' sitting in the first column only.
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(1)
            .FontSize = 14
            ' Set explicitly on each link row so these rows show normal 14pt text and do not pick
            ' up the heading row's bold 20pt styling.
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            ' link is declared inside the With block, so each row block can declare its own;
            ' within a block the same variable is reassigned to a new Hyperlink for each cell.
            Dim link = New Hyperlink
            ' The explicit foreground colour overrides the default hyperlink colour for every link
            ' on the page.
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started")
            ' NavigateUri only carries the target; the RequestNavigate event hands that Uri to the
            ' handler in its event arguments.
            link.NavigateUri = New Uri("https://help.example/getting-started/getting-started-tags/")
            ' Each Hyperlink is new on every call, so handlers do not pile up on links when the
            ' page is rebuilt.
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            ' Cells are placed in the order they are added, so the order of these blocks sets the
            ' column order of the links.
            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Parameter Properties")
            link.NavigateUri = New Uri("https://help.example/data-sources/parameter-properties/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Tag Variables")
            link.NavigateUri = New Uri("https://help.example/data-sources/tag-variables/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Alarm Limits")
            link.NavigateUri = New Uri("https://help.example/data-sources/alarm-limits/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Time On and Counts")
            link.NavigateUri = New Uri("https://help.example/data-sources/time-on-and-counts/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Totals")
            link.NavigateUri = New Uri("https://help.example/data-sources/total/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("CSV Import and Export")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/tag-csv-export-and-import/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Programmatic Interface")
            link.NavigateUri = New Uri("https://help.example/data-sources/tags-programmatic-interface/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Watch Window")
            link.NavigateUri = New Uri("https://help.example/getting-started-with-fenrevel/system-configuration/fenrevel_service/watch-window/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        ' Rows 1 through 4 hold three links each; together with the single link in row 5 this
        ' table shows 13 links.
        With tbl.RowGroups(0).Rows(4)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Videos")
            link.NavigateUri = New Uri("https://help.example/video/videos-tags/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("FAQ")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-tags/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("How To")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/how-to-web-tags/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        ' Row 5 holds one link, leaving the second and third columns of this row empty.
        With tbl.RowGroups(0).Rows(5)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Troubleshooting")
            link.NavigateUri = New Uri("https://help.example/troubleshooting/troubleshooting-tags/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        ' The first table enters the document after all of its rows are complete, placing it after
        ' the intro paragraph.
        FlowDocument.Blocks.Add(tbl)

        ' A paragraph holding only a line break acts as vertical space between the first and
        ' second tables.
        par = New Paragraph
        par.Inlines.Add(vbCrLf)
        FlowDocument.Blocks.Add(par)

        ' Rebinding tbl to a new Table leaves the first table in place, because the document still
        ' holds a reference to it.
        tbl = New Table
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        tbl.RowGroups.Add(New TableRowGroup)

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            ' Same heading pattern as the first table: one cell spanning three columns, bold 20pt.
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Calculation Tag Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_gettingstarted.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Math Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_math.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Trig Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_trig.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        ' The second table repeats the first table's layout, with three links in each of rows 1 to
        ' 3.
        With tbl.RowGroups(0).Rows(2)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Compare Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_compare.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Limit Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_limit.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Logical Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_logical.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(3)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Text Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_text.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Statistic Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_statistics.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Date Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_date.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        ' Row 4 holds only two cells, so the third column of this last row stays empty; this table
        ' has 11 links in all.
        With tbl.RowGroups(0).Rows(4)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Tag Alias Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_tagalias.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("JSON Functions")
            link.NavigateUri = New Uri("https://help.example/sdk/articles/calc_functions_json.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        ' Added directly after the first table's spacer paragraph; no extra spacer is inserted
        ' before the third table.
        FlowDocument.Blocks.Add(tbl)

        ' The third table uses the same three-column, single-row-group layout with a spanning
        ' heading row.
        tbl = New Table
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        tbl.Columns.Add(New TableColumn)
        tbl.RowGroups.Add(New TableRowGroup)

        tbl.RowGroups(0).Rows.Add(New TableRow)
        With tbl.RowGroups(0).Rows(0)
            .FontSize = 20
            .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL JSON Documents" & vbCrLf))))
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left
        End With

        tbl.RowGroups(0).Rows.Add(New TableRow)
        ' The third table has only one link row, filled in all three columns.
        With tbl.RowGroups(0).Rows(1)
            .FontSize = 14
            .FontWeight = FontWeights.Normal

            par = New Paragraph
            Dim link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("JSON Handling")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/fenrevel-json-features/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("JSON Data Source")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/fenrevel-json-data-source/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

            par = New Paragraph
            link = New Hyperlink
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("JSON How To")
            link.NavigateUri = New Uri("https://help.example/knowledge-base/how-to-json/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            par.Inlines.Add(link)

            .Cells.Add(New TableCell(par))

        End With

        ' The JSON table is the last block, so it appears at the bottom of the page.
        FlowDocument.Blocks.Add(tbl)

        ' Assigning FlowDocument here makes it the displayed document of RichText with all blocks
        ' built above in their final order.
        RichText.Document = FlowDocument

        ' btnAction is shared between pages: its caption, visibility, handler and colour are set
        ' per page, so every one of these four lines is needed for this page.
        btnAction.Content = "Configure Tags"
        btnAction.Visibility = Visibility.Visible
        ' AddHandler appends to the Click handlers btnAction already has rather than replacing
        ' them.
        AddHandler btnAction.Click, AddressOf ConfigureTags
        ' The green background sets the action button apart from the gray-highlighted section
        ' button.
        btnAction.Background = Brushes.ForestGreen
    End Sub

#End Region

End Class
