' Builds the Drivers page of the QuickStart window and points the shared action button at driver
' configuration. One method clears the rich-text view and fills the shared FlowDocument member
' with paragraphs: an intro, a heading, and every interface row with its documentation, video and
' troubleshooting hyperlinks. The document is handed to RichText only at the end, so everything
' added along the way appears in one step. Each hyperlink sends its RequestNavigate event to
' LinkNavagate, and the button's Click goes to ConfigureDrivers. After the intro and heading,
' every row goes into one Paragraph object, so all rows share that paragraph's layout settings.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports System.Timers
Imports System.Windows.Controls.Primitives

Partial Public Class QuickStart
    Inherits MetroWindow

    ''' <summary>
    ''' Renders the Drivers page. It runs top to bottom, and its only conditions are the Parent
    ''' guards. It builds three paragraphs: an intro, a bold heading, and one long paragraph that
    ''' holds every group heading and interface row, with rows split by line breaks inside it. Order
    ''' matters at the two ends: old content and click wiring are dealt with first, and the document
    ''' is attached and the button rewired last.
    ''' </summary>
    Private Sub ShowDrivers()
        ' Runs before ConfigureDrivers is attached at the end. AddHandler adds a delegate instead
        ' of replacing one, so repeated visits to this page would stack Click handlers on
        ' btnAction unless earlier ones are removed elsewhere.
        ClearClickEvent()
        ' Clears whatever document RichText currently shows. When that is the same object as
        ' FlowDocument, this empties it, so the blocks below do not follow the previous page's
        ' content.
        RichText.Document.Blocks.Clear()
        btnDrivers.Background = Brushes.LightGray
        ' Intro paragraph. Inlines.Add with a string wraps the text in a Run, and the leading and
        ' trailing line breaks leave blank space above and below the sentence inside this
        ' paragraph.
        Dim documentation As New Paragraph()
        documentation.Inlines.Add(vbCrLf + "FENREVEL has several Device, PLC and IoT Driver interfaces available to allow you to read and write data to external devices and IoT systems. Below you will find a list of the Drivers interfaces available and links to videos and documentation to assist you in your configuration." & vbCrLf & vbCrLf)
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        ' Blocks.Add appends, so paragraphs appear in the order they are added here.
        FlowDocument.Blocks.Add(documentation)

        ' A fresh Paragraph, so the heading's size of 20 and bold weight do not touch the intro.
        ' The variable is reassigned only once more after this.
        documentation = New Paragraph()
        documentation.Margin = New Thickness(0)
        documentation.FontSize = 20
        documentation.FontWeight = FontWeights.Bold
        documentation.Inlines.Add("FENREVEL Driver Documents")
        FlowDocument.Blocks.Add(documentation)

        ' This is the last new Paragraph. Every row from Allen Bradley through Kafka is appended
        ' to this same object, so they all share one FontSize, Margin, TextIndent and
        ' TextAlignment. Whatever the latest assignment sets applies to the whole block.
        documentation = New Paragraph()
        documentation.FontSize = 14
        documentation.Margin = New Thickness(0)
        documentation.TextAlignment = TextAlignment.Left
        documentation.Inlines.Add(vbCrLf)
        ' The group heading is a Bold wrapping a Run inside the shared paragraph, so it takes the
        ' paragraph's size of 14. Its trailing line break starts the first row on a new line.
        documentation.Inlines.Add(New Bold(New Run("PLC Interfaces:" + vbCrLf)))
        ' Each row follows the same pattern: a label, tabs, up to three hyperlinks separated by
        ' tabs, then a line break. Shorter labels such as Siemens, Modbus and Kafka get two tabs
        ' and longer ones such as MTConnect get one, so the link columns start at shared tab
        ' stops.
        documentation.Inlines.Add("Allen Bradley " + vbTab)
        ' A new Hyperlink is created for every link because a WPF inline can belong to only one
        ' parent collection. Reusing one instance in a second place would be rejected rather than
        ' copied.
        Dim helper As New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/getting-started-allen-bradley/")
        ' Clicking raises RequestNavigate with this link's NavigateUri. The event is routed to
        ' LinkNavagate, which is where the click is acted on. The same handler is attached to
        ' every link in this method.
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-allen-bradley/" + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/data-sources/allen-bradley/troubleshooting-allen-bradley/" + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        ' The paragraph is attached to the document here, once. From now on documentation.Parent
        ' is the FlowDocument, so each later Parent guard finds a parent and skips the add. Later
        ' rows still show because they are inlines of this paragraph, which is already attached.
        FlowDocument.Blocks.Add(documentation)

        ' The Siemens row continues in the same paragraph. The line break added just before puts
        ' it on its own line.
        documentation.Inlines.Add("Siemens " + vbTab + vbTab)
        ' These four settings act on the whole paragraph, not just this row. TextIndent indents
        ' only the paragraph's first line. Margin 5 replaces the 0 set when the paragraph was
        ' created, so the Allen Bradley row is also laid out with a margin of 5. Setting the same
        ' values again for each later row changes nothing.
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-siemens/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-siemens/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-siemens/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        ' A Paragraph freshly created before a row would have no parent and would be attached
        ' here. The shared paragraph already has one, so it is not added a second time, which WPF
        ' would refuse.
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("Modbus " + vbTab + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-modbus/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-modbus/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-modbus/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("MTConnect" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-mtconnect/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-mtconnect/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-mtconnect/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        ' Two line breaks in a row end the PLC group and leave one blank line before the OPC
        ' Servers heading.
        documentation.Inlines.Add(vbCrLf)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' The second group heading sits in the same paragraph as the PLC rows. It is bold only
        ' through the Bold element, not through any paragraph setting.
        documentation.Inlines.Add(New Bold(New Run("OPC Servers:" + vbCrLf)))
        documentation.Inlines.Add("OPC DA" + vbTab + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-opc/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-opc/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-opc/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("OPC UA" + vbTab + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-opcua/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-opc-ua/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-opcua/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' The OPC A&E row has a single Documentation link, no Videos or Troubleshooting. It ends
        ' with two line breaks so a blank line separates it from the IoT group.
        documentation.Inlines.Add("OPC A&E" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/overview-alarm-events-opc/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf + vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' The IoT group heading follows the same pattern as the earlier ones: a bold run ending in
        ' a line break, then the rows.
        documentation.Inlines.Add(New Bold(New Run("IoT:" + vbCrLf)))
        documentation.Inlines.Add("MQTT Client" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-mqtt/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-mqtt/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Troubleshooting")
        helper.NavigateUri = New Uri("https://docs.example/troubleshooting/troubleshooting-mqtt/" & vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' From MQTT Broker onward each row has only Documentation and Videos links. The row ends
        ' with a line break right after Videos instead of a tab and a third link.
        documentation.Inlines.Add("MQTT Broker" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/data-destinations/mqtt-broker/mqtt-broker/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-mqtt-broker/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' Sparkplug B EoN and Sparkplug B Host are separate rows, each with its own Documentation
        ' link and its own Videos hyperlink instance.
        documentation.Inlines.Add("Sparkplug B EoN" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/sparkplug-b-eon-node/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-sparkplug-b/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("Sparkplug B Host" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/sparkplug-b-host-app/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-sparkplug-b/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("Azure IoT Hub" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-azure-iot-data-hub/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-azure-iot/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        documentation.Inlines.Add("AWS IoT Gateway" + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/getting-started/getting-started-aws-iot-gateway/  ")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-aws-iot/  " + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' Kafka is the last row, and its line break closes the shared paragraph. Two tabs follow
        ' the short label to reach the same column as the other short labels.
        documentation.Inlines.Add("Kafka" + vbTab + vbTab)
        documentation.TextIndent = 10
        documentation.FontSize = 14
        documentation.Margin = New Thickness(5)
        documentation.TextAlignment = TextAlignment.Left
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Documentation ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/kafka-consumer/")
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbTab)
        helper = New Hyperlink
        helper.Foreground = Brushes.DeepSkyBlue
        helper.Inlines.Add("Videos ")
        helper.NavigateUri = New Uri("https://docs.example/knowledge-base/videos-kafka/" + vbCrLf)
        AddHandler helper.RequestNavigate, AddressOf LinkNavagate
        documentation.Inlines.Add(helper)
        documentation.Inlines.Add(vbCrLf)
        If documentation.Parent Is Nothing Then FlowDocument.Blocks.Add(documentation)

        ' Assigning FlowDocument makes RichText show everything built above. All blocks were added
        ' to FlowDocument beforehand, so assembly does not depend on what RichText showed earlier.
        RichText.Document = FlowDocument
        ' The action button is shared across pages. Its text, visibility, Click handler and colour
        ' are all set here, so the page shown most recently decides what the button says and does.
        btnAction.Content = "Configure Drivers"
        btnAction.Visibility = Windows.Visibility.Visible
        ' Click now runs ConfigureDrivers. Together with the call at the start of the method, this
        ' is all the Click wiring this method does.
        AddHandler btnAction.Click, AddressOf ConfigureDrivers
        btnAction.Background = Brushes.ForestGreen
    End Sub

End Class
