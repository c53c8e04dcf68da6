' Builds the Visualization page of the QuickStart window as a WPF flow document and shows it in
' the RichText box. ShowVisualization first calls ClearClickEvent and empties the displayed
' document. It then appends a title paragraph and a two-column table of documentation links to
' FlowDocument, and only then assigns that document to RichText. Left-hand cells list UI engine
' and WPF links, and right-hand cells list Web HMI and WinForms links. Every hyperlink sends its
' RequestNavigate event to LinkNavagate, which receives the link's NavigateUri in the event
' arguments.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

#Region "Visualization"

    ''' <summary>
    ''' The steps run in a fixed order: click state and old blocks are cleared, new blocks are
    ''' appended, and only at the end is the finished document handed to RichText and btnAction
    ''' hidden.
    ''' </summary>
    Private Sub ShowVisualization()

        ' Called before anything else, so whatever it resets from the previous page is done before
        ' this page sets its own button state.
        ClearClickEvent()

        'clear document
        RichText.Document.Blocks.Clear()

        ' Light gray shades the button that opened this page.
        btnVisualization.Background = Brushes.LightGray

        'Title
        Dim paragraph = New Paragraph
        ' vbNewLine on both sides pads the title with an empty line above and below, all inside
        ' one paragraph.
        paragraph.Inlines.Add(vbNewLine & "Visualize (read and write) FENREVEL data in Cross Platform, Web, WinForms, and WPF Applications" & vbNewLine)
        paragraph.FontSize = 14
        paragraph.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(paragraph)


        paragraph = New Paragraph
        ' Two columns: each row below adds its cells left to right, so the order of the two
        ' Cells.Add calls in a row decides which column a link lands in.
        Dim table As New Table()
        table.Columns.Add(New TableColumn())
        table.Columns.Add(New TableColumn())
        table.RowGroups.Add(New TableRowGroup())
        ' Rows are later reached by their index in Rows, so each With block must use the index of
        ' the row just added. Inserting a row in the middle means renumbering every later index;
        ' for example, a new row after Rows(2) turns the old Rows(3) into Rows(4).
        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(0)

            ' Font size and weight set on a row are inherited by the cells and runs added to it.
            ' Header rows therefore use 18 or 20 bold, and link rows use 14 normal.
            .FontSize = 20
            .FontWeight = FontWeights.Bold

            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Visualization Documents" & vbNewLine))))
            ' The single header cell gets a ColumnSpan so it stretches across the row instead of
            ' filling only the left column.
            .Cells(0).ColumnSpan = 3
            .Cells(0).TextAlignment = TextAlignment.Left

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(1)

            .FontSize = 18
            .FontWeight = FontWeights.Bold

            .Cells.Add(New TableCell(New Paragraph(New Run("Open UI Engine - No Code"))))
            .Cells.Add(New TableCell(New Paragraph(New Run("Web HMI - For Developers"))))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(2)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Overview")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/docs/uiengine/")
            ' Each link subscribes separately, but the address travels in NavigateUri, so one
            ' shared handler serves every link by reading the Uri from the event arguments.
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Overview")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/data-destinations/visualization-html5-web-application/overview-web-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        ' Link rows follow one pattern: a fresh Paragraph and Hyperlink per cell, left cell first.
        ' Copy an existing row block when adding a row, then update its index.
        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(3)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/docs/uiengine/getting-started/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/getting-started/getting-started-web-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(4)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Reference")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/docs/uiengine/reference/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Reference")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/knowledge-base/overview-web-hmi-reference/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(5)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Quick Start")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/docs/uiengine/getting-started/quick.html")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Web HMI Wizard")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/data-destinations/visualization-html5-web-application/web-hmi-wizard/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(6)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Videos")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/video/videos-ui-engine/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Videos")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/video/videos-web-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(7)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            ' Two empty runs make a blank spacer row between the two link groups.
            .Cells.Add(New TableCell(New Paragraph(New Run(""))))
            .Cells.Add(New TableCell(New Paragraph(New Run(""))))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(8)

            .FontSize = 18
            .FontWeight = FontWeights.Bold

            ' The second header group follows the same column split: WPF on the left, WinForms on
            ' the right.
            .Cells.Add(New TableCell(New Paragraph(New Run("WPF Visualization"))))
            .Cells.Add(New TableCell(New Paragraph(New Run("WinForms Visualization"))))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(9)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            ' This row reuses the outer paragraph variable rather than a local p. The title
            ' paragraph was already added to FlowDocument, so reassigning the variable leaves that
            ' block in place.
            paragraph = New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started - Visual Studio")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/getting-started/getting-started-wpf-visual-studio/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            paragraph.Inlines.Add(link)
            .Cells.Add(New TableCell(paragraph))

            paragraph = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/getting-started/getting-started-net-winform-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            paragraph.Inlines.Add(link)
            .Cells.Add(New TableCell(paragraph))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(10)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Getting Started - Expression Blend")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/knowledge-base/getting-started-wpf-expression-blend/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Videos")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/knowledge-base/videos-net-winform-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        table.RowGroups(0).Rows.Add(New TableRow())

        With table.RowGroups(0).Rows(11)

            .FontSize = 14
            .FontWeight = FontWeights.Normal

            Dim p As New Paragraph
            Dim link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Videos")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/video/videos-wpf-visual-studio/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

            p = New Paragraph
            link = New Hyperlink()
            link.Foreground = Brushes.DeepSkyBlue
            link.Inlines.Add("Troubleshooting")
            link.NavigateUri = New System.Uri("https://docs.vendor.example/troubleshooting/troubleshooting-net-winform-hmi/")
            AddHandler link.RequestNavigate, AddressOf LinkNavagate
            p.Inlines.Add(link)
            .Cells.Add(New TableCell(p))

        End With

        ' The table is appended after the title, so it renders below it.
        FlowDocument.Blocks.Add(table)

        ' Assigning FlowDocument here, after all blocks are in place, puts the complete page on
        ' screen in one step.
        RichText.Document = FlowDocument

        ' Hidden keeps the button's layout space, unlike Collapsed, so surrounding controls do not
        ' shift when this page is shown.
        btnAction.Visibility = Visibility.Hidden

    End Sub

#End Region

End Class
