' Fills a rich text box on a MahApps.Metro window with a help page for one of three setup topics
' (networking, licensing or options) and sets up one shared action button for that topic. Each
' Show method runs the same sequence: call ClearClickEvent, empty the box's current document,
' highlight its topic button, and append an intro paragraph plus a three-column table of
' documentation hyperlinks to the window's FlowDocument. It then assigns that document to the box,
' relabels btnAction and attaches the topic's Click handler. FlowDocument, RichText and btnAction
' are shared by all three methods, so the one that ran last decides what the box shows and what
' btnAction does. Every hyperlink raises RequestNavigate into LinkNavagate.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Builds the networking page: an explanation of the network node setting, a bold title row,
    ''' then four rows of links. It then turns btnAction into a Login button wired to Login.
    ''' </summary>
    Private Sub ShowNetworking()
        ' Runs first in every Show method, before the AddHandler on btnAction near the end.
        ' AddHandler appends to the Click invocation list rather than replacing it.
        ClearClickEvent()

        ' Clears whatever document the box currently shows. Once a Show method has assigned
        ' FlowDocument to RichText.Document, this clears FlowDocument itself, so blocks from the
        ' previous topic are not left above the new ones.
        RichText.Document.Blocks.Clear()
        ' Marks this topic's button. The code here sets only this button's background and leaves
        ' the other topic buttons alone.
        btnNetwork.Background = Brushes.LightGray


        Dim MyParagraph As New Paragraph
        ' Inlines.Add with a plain string wraps it in a Run. The vbCrLf at each end pads the text
        ' with line breaks inside the paragraph.
        MyParagraph.Inlines.Add(vbCrLf + "By default, the Network Node is defined as localhost. This is the location where the FENREVEL services you want to configure are installed. If FENREVEL is installed on this machine, then localhost is the correct Network Node entry. If the FENREVEL is on a remote machine, then enter the ip address or domain name of the remote machine. The Network Node can also be entered on each configuration screen to allow you to edit multiple local and remote FENREVEL services. By default, the Configuration application will communicate with the FENREVEL Services over Port 58727. With the backup port being 58737." + vbCrLf)
        ' Bold wraps a Run, so "Note:" and later "Login " render bold while the plain-string
        ' inlines keep normal weight. Inlines render in the order they are added.
        MyParagraph.Inlines.Add(New Bold(New Run("Note:")))
        MyParagraph.Inlines.Add(" The Network Node is not the location of a PLC you want to connect to. PLC connections are defined in the Driver Configuration." + vbCrLf + vbCrLf + " Click the ")
        MyParagraph.Inlines.Add(New Bold(New Run("Login ")))
        MyParagraph.Inlines.Add("Button below to LogIn using your Admin credentials and enter the correct Network Node." + vbCrLf)
        ' Size, margin and alignment are set on the paragraph, so they apply to all of its
        ' inlines, the bold ones included.
        MyParagraph.FontSize = 14
        MyParagraph.Margin = New Thickness(5)
        MyParagraph.TextAlignment = TextAlignment.Left
        ' Added to the window's FlowDocument, not to RichText.Document directly. The box shows it
        ' only after the assignment further down.
        Me.FlowDocument.Blocks.Add(MyParagraph)

        ' Three columns are declared. Each link row fills up to three cells left to right, and the
        ' title row spans all of them.
        Dim MyTable As New Table
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)

        ' A single row group holds every row. Each row is reached by index right after its
        ' Rows.Add, so the index in each With must equal the number of rows added before it: 0 for
        ' the title, then 1, 2, 3 and 4.
        MyTable.RowGroups.Add(New TableRowGroup)
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' Font size and weight set on the TableRow are inherited by the paragraphs in its cells.
        ' That is how the title becomes 20 point bold without styling the Run itself.
        With MyTable.RowGroups(0).Rows(0)
            .FontSize = 20 : .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Networking Documents" + vbCrLf))))
            ' ColumnSpan 3 stretches the single title cell across all three declared columns
            ' instead of leaving it in the first one.
            .Cells(0).ColumnSpan = 3 : .Cells(0).TextAlignment = TextAlignment.Left
        End With
        ' This Rows.Add and the Rows(1) below are tied together. Inserting a row above would shift
        ' every later index.
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' Each row sets its own size and weight. Row properties flow down to the row's cells, not
        ' across to sibling rows, so nothing carries over from the bold title row.
        With MyTable.RowGroups(0).Rows(1)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            ' A Dim inside a With block is scoped to that block, which is why each later row can
            ' declare MyParagraph1 and MyHyperLink1 again.
            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Getting Started")
            ' New Uri parses the string immediately and throws UriFormatException on a malformed
            ' address. A bad link therefore stops the whole page from being built at this point.
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-networking/")
            ' Navigation is left to LinkNavagate, which receives the RequestNavigate event
            ' carrying this NavigateUri.
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            ' A fresh Paragraph and Hyperlink are made for every cell. Each text element sits in
            ' one place in the document tree, so the previous instances cannot be reused in the
            ' next cell.
            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Basic Networking")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/networking/basic-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Live Data Cloud Networking")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/networking/live-data-cloud-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' Third row, index 2. The pattern repeats: add the row, then address it by its index.
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(2)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Network Forwarding")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/networking/network-forwarding/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Unidirectional Networking")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-udp-broadcast/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Changing Network Port Number")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/change-default-network-port-number/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' Index 3 matches the fourth Rows.Add call on this row group.
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(3)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Networking Videos")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/video/videos-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Networking FAQ")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Troubleshooting Networking")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' The last row holds a single link, so only its first column gets a cell. A row may carry
        ' fewer cells than the table has columns.
        With MyTable.RowGroups(0).Rows(4)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Networking FAQ")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-networking/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))
        End With

        ' The table renders below the intro paragraph because blocks display in the order they are
        ' added.
        Me.FlowDocument.Blocks.Add(MyTable)
        ' Assigning the window's FlowDocument to the box makes the new blocks visible. After this
        ' assignment the box and FlowDocument refer to the same document, which is what lets the
        ' Clear at the top of the next Show call empty it.
        Me.RichText.Document = FlowDocument

        '--------------------------------------------------------------------------

        btnAction.Visibility = Visibility.Visible
        ' btnAction is shared by all three pages. Its label and handler are rewritten by whichever
        ' Show method ran last.
        btnAction.Content = "Login"
        ' AddHandler adds Login to the Click list. If an earlier handler were still attached, both
        ' would run on one click, in the order they were added.
        AddHandler btnAction.Click, AddressOf Login
        btnAction.Background = Brushes.ForestGreen

    End Sub

    ''' <summary>
    ''' Builds the licensing page with the same sequence as the networking page: intro text, title
    ''' row and four link rows. btnAction then becomes a Configure License button wired to
    ''' ConfigureLicense.
    ''' </summary>
    Private Sub ShowLicense()
        ClearClickEvent()

        ' Same clearing step as in ShowNetworking. It acts on whatever document the box holds at
        ' this moment.
        RichText.Document.Blocks.Clear()
        btnLicense.Background = Brushes.LightGray

        Dim MyParagraph As New Paragraph
        ' Two separate string inlines, each wrapped in its own Run and padded with line breaks on
        ' both sides.
        MyParagraph.Inlines.Add(vbCrLf + "Press the License button below to activate a Demo or purchase license. " + vbCrLf)
        MyParagraph.Inlines.Add(vbCrLf + "For a Demo License Select the Activate Demo button on the license screen. " + vbCrLf)
        MyParagraph.FontSize = 14
        MyParagraph.Margin = New Thickness(5)
        MyParagraph.TextAlignment = TextAlignment.Left
        Me.FlowDocument.Blocks.Add(MyParagraph)

        ' Same three-column layout as the other pages, with a title row spanning all three
        ' columns.
        Dim MyTable As New Table
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)

        MyTable.RowGroups.Add(New TableRowGroup)
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' Title row, index 0. It is 20 point bold through row-level inheritance.
        With MyTable.RowGroups(0).Rows(0)
            .FontSize = 20 : .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL License Documents" + vbCrLf))))
            .Cells(0).ColumnSpan = 3 : .Cells(0).TextAlignment = TextAlignment.Left
        End With
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' Rows 1 to 3 each carry three links. Row 4 carries two, leaving its third column empty.
        With MyTable.RowGroups(0).Rows(1)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Overview")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/overview-license-activation/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Activate with Internet")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/license-activation/activate-license-with-serial-number-via-internet/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Manual Activation")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/license-activation/activate-license-with-license-code-manually/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' The row index follows the order of the Rows.Add calls, so this is index 2.
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(2)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Move License")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/license-activation/move-software-license/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Update Version")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/license-activation/update-software-version/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("License Properties")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/license-activation/license-properties/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(3)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Software Licensing")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/software-licensing/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Software Maintenance")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/software-maintenance/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("End User License Agreement")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/other-resources/end-user-license-agreement/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' Index 4, the fifth row. Its With block adds only two cells.
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(4)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("License FAQ")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-license/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Troubleshooting")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-license/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' Blocks go to the window's FlowDocument and appear only once it is assigned to the box on
        ' the next line.
        Me.FlowDocument.Blocks.Add(MyTable)
        Me.RichText.Document = FlowDocument

        '--------------------------------------------------------------------------

        btnAction.Visibility = Visibility.Visible
        ' Relabels the shared action button for the licensing page. The label and the handler
        ' attached next need to change together.
        btnAction.Content = "Configure License"
        ' Attached after ClearClickEvent has run at the top of the method, as in the other two
        ' pages.
        AddHandler btnAction.Click, AddressOf ConfigureLicense
        btnAction.Background = Brushes.ForestGreen

    End Sub

    ''' <summary>
    ''' Builds the options page: one intro paragraph, a title row and two full rows of three links.
    ''' btnAction then switches to Configure Options, wired to ConfigureOptions.
    ''' </summary>
    Private Sub ShowOptions()
        ClearClickEvent()

        ' Empties the box's current document before the options blocks are appended, so the
        ' previous page's content does not remain.
        RichText.Document.Blocks.Clear()
        btnOptions.Background = Brushes.LightGray


        Dim MyParagraph As New Paragraph
        ' The intro is a single string inline, padded with vbCrLf the same way as the other pages'
        ' intros.
        MyParagraph.Inlines.Add(vbCrLf + "The Options section provides information on how to set up the various options for your FENREVEL service. For example the default configuration files to be used on system startup" + vbCrLf)
        MyParagraph.FontSize = 14
        MyParagraph.Margin = New Thickness(5)
        MyParagraph.TextAlignment = TextAlignment.Left
        Me.FlowDocument.Blocks.Add(MyParagraph)

        ' Same three columns as the other pages. This table has only three rows, at indices 0 to
        ' 2.
        Dim MyTable As New Table
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)
        MyTable.Columns.Add(New TableColumn)

        MyTable.RowGroups.Add(New TableRowGroup)
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(0)
            .FontSize = 20 : .FontWeight = FontWeights.Bold
            .Cells.Add(New TableCell(New Paragraph(New Run("FENREVEL Options Documents" + vbCrLf))))
            .Cells(0).ColumnSpan = 3 : .Cells(0).TextAlignment = TextAlignment.Left
        End With
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        ' Row index 1, with three links, one per column.
        With MyTable.RowGroups(0).Rows(1)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Overview")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/overview-options/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Options FAQ")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-options/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Typical Deployment")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/getting-started-with-fenrevel/typical-deployments/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' Row index 2, the last row of this table. A further row would be added the same way and
        ' addressed as Rows(3).
        MyTable.RowGroups(0).Rows.Add(New TableRow)

        With MyTable.RowGroups(0).Rows(2)
            .FontSize = 14 : .FontWeight = FontWeights.Normal

            Dim MyParagraph1 As New Paragraph
            Dim MyHyperLink1 As New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Getting Started Video")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/video/videos-getting-started/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("Getting Started FAQ")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/frequently-asked-questions-getting-started/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

            MyParagraph1 = New Paragraph
            MyHyperLink1 = New Hyperlink
            MyHyperLink1.Foreground = Brushes.DeepSkyBlue
            MyHyperLink1.Inlines.Add("FENREVEL File Locations")
            MyHyperLink1.NavigateUri = New Uri("https://docs.example/knowledge-base/fenrevel-file-locations/")
            AddHandler MyHyperLink1.RequestNavigate, AddressOf LinkNavagate
            MyParagraph1.Inlines.Add(MyHyperLink1)
            .Cells.Add(New TableCell(MyParagraph1))

        End With

        ' The table goes after the intro, and the page is shown by assigning FlowDocument to the
        ' box.
        Me.FlowDocument.Blocks.Add(MyTable)
        Me.RichText.Document = FlowDocument

        '--------------------------------------------------------------------------

        btnAction.Visibility = Visibility.Visible
        ' The label must describe the handler attached on the next line, since the same button
        ' serves every page.
        btnAction.Content = "Configure Options"
        ' Adds ConfigureOptions to btnAction's Click list. It is the handler a click runs until
        ' another Show method rewires the button.
        AddHandler btnAction.Click, AddressOf ConfigureOptions
        btnAction.Background = Brushes.ForestGreen

    End Sub

End Class
