' Builds the alarming and trending help pages of a quick-start window as WPF flow content shown in
' the RichText control. Each of the two methods calls ClearClickEvent, empties the displayed
' document and shades its own section button. It then appends an intro paragraph and a table of
' help hyperlinks to the shared FlowDocument and assigns that document back to RichText. Every
' hyperlink sends its RequestNavigate event to LinkNavagate. The alarming page also embeds two
' buttons wired to ConfigureAlarmLogging and ConfigureAlarmNotification. Both methods hide
' btnAction and return nothing, acting only through the window's controls and the shared document.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

#Region "Fields"
#End Region


#Region "Methods"
    ''' <summary>
    ''' Lays out a three-column table of eleven rows. Row 0 is a title spanning all columns and row
    ''' 1 holds three section headers. Rows 2 to 6 hold links under those headers, row 7 holds two
    ''' more headers, and rows 8 to 10 hold the links for those two headers.
    ''' </summary>
    Private Sub ShowAlarming()
        ClearClickEvent()
        ' After any earlier call to ShowAlarming or ShowTrending, RichText.Document already is
        ' FlowDocument, so clearing it here is what stops the new blocks from being appended after
        ' the previous page's content.
        RichText.Document.Blocks.Clear()
        ' Marks this section as the one on show. Nothing in this method puts the colour back, so
        ' any reset of the button backgrounds has to happen elsewhere.
        btnAlarming.Background = Media.Brushes.LightGray

        Dim myParagraph As New Paragraph
        ' A plain string added to Inlines is wrapped in a Run. The leading and trailing vbCrLf put
        ' a blank line above and below the intro text.
        myParagraph.Inlines.Add(vbCrLf & "Set simple or complex alarm conditions and trigger notifications via email, SMS, or voice mail. System alarms can be logged for historical analysis, and displayed in real time within .NET, web, and other applications using FENREVEL Developer Tools and APIs." & vbCrLf)
        myParagraph.FontSize = 14
        ' A uniform Thickness of 5 sets the same margin, in device-independent units, on all four
        ' sides of the intro paragraph.
        myParagraph.Margin = New Thickness(5)
        ' Blocks go into FlowDocument rather than straight into RichText.Document; they only
        ' become visible through the assignment at the end of the method.
        FlowDocument.Blocks.Add(myParagraph)

        myParagraph = New Paragraph
        ' All three columns are declared up front. A row that adds fewer than three cells simply
        ' leaves its later columns blank.
        Dim myTable As New Table()
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.RowGroups.Add(New TableRowGroup())
        myTable.RowGroups(0).Rows.Add(New TableRow())

        ' Each row is fetched by position right after it is added, so the index must equal the
        ' number of rows added before it. Inserting a row means renumbering every later Rows(n),
        ' or formatting lands on the wrong row or the index goes out of range.
        Dim tableRow = myTable.RowGroups(0).Rows(0)
        ' FontSize and FontWeight set on a TableRow are inherited by the content of its cells.
        ' This gives sizes of 20 for the title, 18 for the header rows and 14 for the link rows.
        tableRow.FontSize = 20
        tableRow.FontWeight = FontWeights.Bold
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Alarming Documents" & vbCrLf))))
        ' Spanning all three columns lets the title sit alone on its row, above the three headers.
        tableRow.Cells(0).ColumnSpan = 3
        tableRow.Cells(0).TextAlignment = TextAlignment.Left

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(1)
        tableRow.FontSize = 18
        tableRow.FontWeight = FontWeights.Bold
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("Alarm Conditions"))))
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("Alarm Logging"))))
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("Alarm Notification"))))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(2)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        ' A fresh Paragraph is needed for every cell, because a flow element can belong to only
        ' one parent. Reusing one in a second cell would fail when it is added.
        myParagraph = New Paragraph()
        Dim myHyperlink As New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Setting Alarm Limits")
        ' The Uri constructor parses the string when the page is built, so a malformed address
        ' throws UriFormatException here rather than when the link is clicked.
        myHyperlink.NavigateUri = New Uri("https://help.example/data-sources/alarm-limits/")
        ' The hyperlink only raises RequestNavigate carrying its NavigateUri. What happens next is
        ' up to LinkNavagate, and every link on both pages is wired to it the same way.
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-alarm-logging/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-alarm-notification/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(3)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()
        ' The empty paragraph fills the first column, so the two links that follow sit under the
        ' Alarm Logging and Alarm Notification headers. Dropping it would shift them one column
        ' left.
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Logging Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-alarm-logging/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Notification Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-alarm-notification/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(4)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()
        ' Same empty leading cell as in row 3, keeping the FAQ links aligned under the logging and
        ' notification headers.
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Logging FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-alarm-logging/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Notification FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-alarm-notification/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(5)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()
        ' Again an empty first cell, so the API links line up under the second and third columns.
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Logging API")
        myHyperlink.NavigateUri = New Uri("https://help.example/sdk/articles/beldato_alarmlogginggroups.html")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Alarm Notification API")
        myHyperlink.NavigateUri = New Uri("https://help.example/sdk/articles/beldato_alarmnotificationgroups.html")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(6)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()
        ' The empty first cell keeps these two links under the logging and notification columns,
        ' like the rows above.
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Troubleshooting")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/troubleshooting-alarm-logging/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-alarm-notification/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(7)
        tableRow.FontSize = 18
        tableRow.FontWeight = FontWeights.Bold
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run(".Net Alarm Visualization"))))
        ' Only two headers are added, so for rows 7 to 10 the third column stays empty and the
        ' content shifts to the first two columns.
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("Web Alarm Visualization"))))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(8)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        ' No empty leading cell here, unlike rows 3 to 6, so the two links fall directly under the
        ' .Net and Web headers.
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-net-alarm/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-web-alarm//")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(9)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-net-alarm/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-web-alarm/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))


        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(10)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-net-alarm/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-web-alarm/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        ' The order of Blocks.Add calls is the display order: intro paragraph, then this table,
        ' then the button paragraph.
        FlowDocument.Blocks.Add(myTable)

        myParagraph = New Paragraph()
        ' The leading line break separates the buttons from the bottom of the table.
        myParagraph.Inlines.Add(vbCrLf)

        Dim myButton As New Button()
        myButton.Background = Media.Brushes.ForestGreen
        myButton.Content = "Configure Alarm Logging"
        AddHandler myButton.Click, AddressOf ConfigureAlarmLogging
        ' Adding a UIElement to Inlines wraps it in an InlineUIContainer, so the button flows
        ' inside the paragraph's text and is laid out like a word.
        myParagraph.Inlines.Add(myButton)
        ' The tab puts horizontal space between the two buttons on the same line.
        myParagraph.Inlines.Add(vbTab)

        myButton = New Button()
        myButton.Background = Media.Brushes.ForestGreen
        myButton.Content = "Configure Alarm Notification"
        ' A new Button instance is created rather than reusing the first one, since a control can
        ' have only one visual parent.
        AddHandler myButton.Click, AddressOf ConfigureAlarmNotification
        myParagraph.Inlines.Add(myButton)
        myParagraph.Inlines.Add(vbTab)

        FlowDocument.Blocks.Add(myParagraph)

        ' Assigning the document makes all the blocks built above visible. It also makes
        ' FlowDocument the document that the next call clears.
        RichText.Document = FlowDocument

        ' The page supplies its own configure buttons inside the document, and btnAction is hidden
        ' while it is shown.
        btnAction.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Follows the same steps as ShowAlarming but builds a shorter table: a spanning title, one
    ''' pair of headers and three rows of paired links, with no embedded buttons.
    ''' </summary>
    Private Sub ShowTrending()
        ClearClickEvent()
        ' Clears the previous page's blocks from the shared document before new ones are appended.
        ' Without this, switching from the alarming page would leave its content above the
        ' trending page.
        RichText.Document.Blocks.Clear()
        ' Shades the trending button. As in ShowAlarming, the other section button is not reset
        ' here.
        btnTrending.Background = Media.Brushes.LightGray

        Dim myParagraph As New Paragraph
        ' The vbCrLf on each side puts a blank line above and below the intro text, matching the
        ' alarming page.
        myParagraph.Inlines.Add(vbCrLf & "Real-time trending for WinForms, WPF, and Web applications and historical trending when combined with FENREVEL Data Logging" & vbCrLf)
        myParagraph.FontSize = 14
        myParagraph.Margin = New Thickness(5)
        FlowDocument.Blocks.Add(myParagraph)

        myParagraph = New Paragraph
        Dim myTable As New Table()
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.Columns.Add(New TableColumn())
        myTable.RowGroups.Add(New TableRowGroup())
        myTable.RowGroups(0).Rows.Add(New TableRow())

        ' Rows are again fetched by the position they were added at. Adding or removing a row
        ' means updating every later index.
        Dim tableRow = myTable.RowGroups(0).Rows(0)
        tableRow.FontSize = 20
        tableRow.FontWeight = FontWeights.Bold
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Trending Documents" & vbCrLf))))
        ' The title cell spans all three declared columns, although the rows below use only the
        ' first two.
        tableRow.Cells(0).ColumnSpan = 3
        tableRow.Cells(0).TextAlignment = TextAlignment.Left

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(1)
        tableRow.FontSize = 18
        tableRow.FontWeight = FontWeights.Bold
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run(".Net Trend Visualization"))))
        ' Only two header cells exist, so the third declared column stays empty throughout this
        ' table.
        tableRow.Cells.Add(New TableCell(New Paragraph(New Run("Web Trend Visualization"))))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(2)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        ' Each cell gets its own new Paragraph for the same single-parent reason as in
        ' ShowAlarming.
        myParagraph = New Paragraph()

        Dim myHyperlink As New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-net-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        ' The .Net link goes into the first cell, under the .Net header.
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Getting Started")
        myHyperlink.NavigateUri = New Uri("https://help.example/getting-started/getting-started-web-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        ' The Web link goes into the second cell, under the Web header.
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(3)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        ' With no empty leading cell, each link row's two links sit under the .Net and Web headers
        ' respectively.
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-net-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("Videos")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/videos-web-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        myTable.RowGroups(0).Rows.Add(New TableRow())
        tableRow = myTable.RowGroups(0).Rows(4)
        tableRow.FontSize = 14
        tableRow.FontWeight = FontWeights.Normal
        ' A new Paragraph again, because the previous one already belongs to a cell.
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-net-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))
        myParagraph = New Paragraph()

        myHyperlink = New Hyperlink()
        myHyperlink.Foreground = Media.Brushes.DeepSkyBlue
        myHyperlink.Inlines.Add("FAQ")
        myHyperlink.NavigateUri = New Uri("https://help.example/knowledge-base/frequently-asked-questions-web-trend/")
        AddHandler myHyperlink.RequestNavigate, AddressOf LinkNavagate
        myParagraph.Inlines.Add(myHyperlink)
        tableRow.Cells.Add(New TableCell(myParagraph))

        ' The table is added after the intro paragraph and is the last block on this page.
        FlowDocument.Blocks.Add(myTable)

        ' Makes the rebuilt trending content visible and leaves FlowDocument as the displayed
        ' document for the next switch.
        RichText.Document = FlowDocument

        ' No buttons are embedded in this page, so with btnAction hidden the trending page offers
        ' only its hyperlinks.
        btnAction.Visibility = Visibility.Hidden

    End Sub
#End Region

End Class
