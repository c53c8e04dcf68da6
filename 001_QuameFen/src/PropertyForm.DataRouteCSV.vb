' Imports and exports data route configuration through CSV files. ImportCSVDataRouteConfiguration
' reads a master CSV and finds each row's Name column. It then loads a companion CSV for every
' name and sends everything to the connected service in one call, as protobuf packets or as nested
' object arrays depending on the selected version. CSVImportDataRouteTags and
' CSVExportDataRouteTags are routed event handlers that ask for a file and pass it to
' CSVImportDataRouteFields or CSVExportDataRouteFields. Both imports take the delimiter from the
' header line and split rows with their own quote-aware scanner, and both import entry points
' check m_OPCWCF before showing a dialog.
Imports System.IO
Imports System.Windows

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Imports a CSV file data route field names and values and data route tags
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ImportCSVDataRouteConfiguration()
        ' Every later step uses this service connection, so the import refuses to start without
        ' it, before any file dialog is shown.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' ShowDialog returns a nullable Boolean, and comparing it with True treats both a cancel
        ' and Nothing as no selection.
        Dim openFileDlg As New Microsoft.Win32.OpenFileDialog()
        openFileDlg.Filter = "Text documents (.csv)|*.csv"
        Dim result? As Boolean
        result = openFileDlg.ShowDialog()
        If result = True Then
            If openFileDlg.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The flag is set before the file is read, so the form is marked for saving even when
            ' reading or sending fails later.
            PromptForSaveChanges = True
            ' open file and read data
            Dim FileNameToRead As String
            FileNameToRead = openFileDlg.FileName
            Dim RL As System.IO.StreamReader
            Dim line As String
            Dim nbrFields As Integer
            Dim OpenFileWasSuccessful As Boolean
            Dim Lines As String()
            ' nbrFields first counts data lines after the header. Further down it is reused to
            ' hold the header's column count.
            nbrFields = 0
            OpenFileWasSuccessful = False
            Try
                ' StreamReader reads as UTF-8 unless a byte order mark in the file says otherwise.
                RL = New System.IO.StreamReader(FileNameToRead)
                ' The first line is always stored at index 0 as the header, and after it only
                ' non-empty lines are appended. An empty file stores Nothing at index 0 and leaves
                ' nbrFields at 0.
                line = RL.ReadLine
                ReDim Preserve Lines(nbrFields)
                Lines(nbrFields) = line
                OpenFileWasSuccessful = True
                Do Until line Is Nothing
                    line = RL.ReadLine
                    If Not line Is Nothing Then
                        If line.Length > 0 Then
                            nbrFields += 1
                            ReDim Preserve Lines(nbrFields)
                            Lines(nbrFields) = line
                        End If
                    End If
                Loop
                RL.Close()
            Catch exp As Exception
                ' Only a failure to open or read the first line is reported. An error later in
                ' reading is silent, and the lines gathered so far are still imported.
                If Not OpenFileWasSuccessful Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf &
                                "Exception: " & exp.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' RL is still Nothing when the constructor failed, so this Close is wrapped to
                ' swallow that case.
                Try
                    RL.Close()
                Catch ex As Exception
                End Try
            End Try
            ' A file holding only a header, or nothing at all, ends the import without any
            ' message.
            If nbrFields < 1 Then
                Exit Sub
            End If
            ' import the generated configuration
            Dim ABUsernameAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                Dim NetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Dim AsyncWSCallStatus As String()
                ' Below version 164 nothing is sent, so AsyncWSCallStatus stays Nothing and the
                ' user sees the generic import error.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                        ' Protobuf packets are used only from version 300 when the service also
                        ' reports UseProtobuf. Otherwise the object-array call further down is
                        ' used.
                        Dim UseProtocolBuffers As Boolean = (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf() And m_OPCWCF.UseProtobuf()
                        Dim dbX1 As New CSV_DB_With_Fields()
                        Dim dbXfields As New ArrayList
                        Dim dbXTags As New ArrayList
                        ' Both payload shapes start with the whole master file. In the protobuf
                        ' form it is CSVDBStrings; in the array form it is the first element of
                        ' dbXTags, which later gets tag name and string array pairs.
                        If UseProtocolBuffers Then
                            dbX1.CSVDBStrings = Lines
                        Else
                            dbXTags.Add(Lines)
                        End If
                        Dim TagNamesFound As New ArrayList
                        Dim NameIndex As Integer = -1
                        Dim WordIndex As Integer = -1
                        Dim nameEndPosn As Integer
                        Dim Delimiter As String = ","
                        Dim firstline As String = ""
                        Dim tagName As String = ""
                        For Each line In Lines
                            ' The first entry of Lines is the header. The delimiter is the
                            ' character right after "Name", so a header "Name;Type;Unit" gives
                            ' ";", and without that match the comma default stays.
                            If firstline = "" Then
                                firstline = line
                                nameEndPosn = firstline.IndexOf("Name")
                                If nameEndPosn >= 0 AndAlso firstline.Length > nameEndPosn + 4 Then
                                    Delimiter = firstline.Substring(nameEndPosn + 4, 1)
                                End If
                                ' nbrFields becomes the header's column count, which every data
                                ' row must match. NameIndex is the first column whose trimmed text
                                ' is exactly "Name".
                                Dim TagWords As String() = line.Split(Delimiter)
                                nbrFields = TagWords.GetLength(0)
                                WordIndex = -1
                                For Each fieldWord As String In TagWords
                                    WordIndex += 1
                                    If fieldWord.Trim = "Name" Then
                                        NameIndex = WordIndex
                                        Exit For
                                    End If
                                Next
                            Else
                                ' Data rows are split by a character scanner instead of Split, so
                                ' delimiters inside quoted fields stay part of the value.
                                If WordIndex > -1 Then
                                    Dim TagWords As String() = {}
                                    ' line(0) needs a non-empty row, which holds because Lines
                                    ' keeps only non-empty rows after the header.
                                    Dim leadingQuote As Boolean = (line(0) = """"c)
                                    If leadingQuote Then
                                        line = Delimiter & line
                                    End If
                                    Dim lineLength As Integer = line.Length
                                    Dim TagWord As String = ""
                                    If lineLength > 0 Then
                                        For i As Integer = 0 To lineLength - 1
                                            ' Each delimiter stores the text built so far as one
                                            ' field. For example a,"b,c",d yields a, then the
                                            ' quoted b,c, then d, which makes three fields.
                                            If line(i) = Delimiter Then
                                                ReDim Preserve TagWords(TagWords.GetLength(0))
                                                TagWords(TagWords.GetLength(0) - 1) = TagWord.Trim
                                                TagWord = ""
                                                ' A quote right after the delimiter opens a quoted
                                                ' field. i jumps past the delimiter and the quote,
                                                ' and the inner loop copies characters up to the
                                                ' closing quote.
                                                If (i + 2) < lineLength Then
                                                    If line(i + 1) = """"c Then
                                                        i += 2
                                                        Dim nbrQuotesFound As Integer = 1
                                                        Dim skip As Boolean = False
                                                        Dim j As Integer
                                                        ' nbrQuotesFound starts at 1 for the opening quote.
                                                        ' A quote followed by the delimiter closes the field
                                                        ' only when the count is even, so in "x"",y" the
                                                        ' comma after the doubled quote stays in the value.
                                                        For j = i To lineLength - 1
                                                            If line(j) = """"c Then
                                                                nbrQuotesFound += 1
                                                                ' A quote as the last character of the row stores
                                                                ' the field at once and moves i to the end, so the
                                                                ' outer loop stops too.
                                                                If j = lineLength - 1 Then
                                                                    ReDim Preserve TagWords(TagWords.GetLength(0))
                                                                    TagWords(TagWords.GetLength(0) - 1) = TagWord.Trim
                                                                    TagWord = ""
                                                                    i = j
                                                                    Exit For
                                                                End If
                                                                If line(j + 1) = Delimiter And nbrQuotesFound Mod 2 = 0 Then
                                                                    ' i is left on the closing quote. The loop's Next
                                                                    ' then lands on the delimiter, which stores the field.
                                                                    i = j
                                                                    Exit For
                                                                End If
                                                            End If
                                                            If skip Then
                                                                skip = False
                                                            Else
                                                                ' A doubled quote adds one quote character and sets
                                                                ' skip so that the second is left out. "x""y"
                                                                ' therefore yields x"y, while both quotes still
                                                                ' count toward nbrQuotesFound.
                                                                TagWord &= line(j)
                                                                If line(j) = """"c AndAlso j < lineLength - 1 AndAlso line(j + 1) = """"c Then
                                                                    skip = True
                                                                End If
                                                            End If
                                                        Next
                                                        ' When no closing quote was found, the scan reached
                                                        ' the end of the line. i is moved there so the outer
                                                        ' loop ends, and the gathered text is stored after
                                                        ' the loop.
                                                        If j >= lineLength - 1 Then
                                                            i = j
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If i > 0 And i < lineLength - 1 Then
                                                    ' Quotes that touch a delimiter are dropped and all
                                                    ' other characters are kept. A quoted first field
                                                    ' gets a delimiter put in front of it, and the empty
                                                    ' field that adds is removed afterwards.
                                                    If Not ((line(i - 1) = Delimiter Or line(i + 1) = Delimiter) And line(i) = """"c) Then
                                                        TagWord &= line(i)
                                                    End If
                                                Else
                                                    ' At the first and last positions every quote is
                                                    ' dropped and every other character is kept.
                                                    If line(i) <> """"c Then
                                                        TagWord &= line(i)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' The last field has no delimiter after it, so it is
                                        ' stored here when any text remains.
                                        If TagWord.Length > 0 Then
                                            ReDim Preserve TagWords(TagWords.GetLength(0))
                                            TagWords(TagWords.GetLength(0) - 1) = TagWord.Trim
                                            TagWord = ""
                                        End If
                                        If leadingQuote Then
                                            TagWords = TagWords.Skip(1).ToArray()
                                        End If
                                    End If
                                    ' Rows whose field count differs from the header's are left
                                    ' out without notice. Only the Name column of matching rows is
                                    ' kept.
                                    If TagWords.GetLength(0) = nbrFields Then
                                        tagName = TagWords(NameIndex)
                                        TagNamesFound.Add(tagName)
                                    End If
                                End If
                            End If
                        Next
                        If TagNamesFound.Count > 0 Then
                            For Each tagName In TagNamesFound
                                ' Empty names are skipped, so no file ending in "_.csv" is looked
                                ' up.
                                If tagName <> "" Then
                                    ' Each name points to a companion file beside the master file.
                                    ' Every ".csv" and ".CSV" in the path is removed and
                                    ' "_name.csv" is appended, so routes.csv with the name Pump1
                                    ' gives routes_Pump1.csv.
                                    Dim dbName As String = FileNameToRead
                                    dbName = dbName.Replace(".csv", "")
                                    dbName = dbName.Replace(".CSV", "")
                                    dbName &= "_" & tagName & ".csv"
                                    'Read in Database File
                                    Dim TR As System.IO.StreamReader
                                    Try
                                        'open file and read data
                                        TR = New System.IO.StreamReader(dbName)
                                        Dim DBfields As New ArrayList
                                        ' All lines of the companion file are kept, blank ones
                                        ' included, unlike the master file.
                                        line = TR.ReadLine
                                        Do Until line Is Nothing
                                            DBfields.Add(line)
                                            line = TR.ReadLine
                                        Loop
                                        ' An empty companion file adds nothing, so its tag is left
                                        ' out of the payload.
                                        If DBfields.Count > 0 Then
                                            If UseProtocolBuffers Then
                                                Dim DBXTagStrings As New CSV_DB_Fields
                                                DBXTagStrings.DBName = tagName
                                                DBXTagStrings.CSVStrings = DBfields.ToArray(GetType(String))
                                                dbXfields.Add(DBXTagStrings)
                                            Else
                                                dbXTags.Add(tagName)
                                                dbXTags.Add(DBfields.ToArray(GetType(String)))
                                            End If
                                        End If
                                        TR.Close()
                                    Catch ex As Exception
                                        ' A missing or unreadable companion file drops only that
                                        ' tag, and the loop goes on with the others. TR may still
                                        ' be Nothing, so this Close is wrapped.
                                        Try
                                            TR.Close()
                                        Catch ex1 As Exception
                                        End Try
                                    End Try
                                End If
                            Next
                        End If

                        Try
                            'if added in service, else not needed as we will just pass in array of strings below
                            If UseProtocolBuffers Then
                                Dim dbStream As New MemoryStream()
                                ' Below version 311 the user name and encrypted password travel
                                ' inside the database message. From 311 with a remote host, the
                                ' user name is blank and the ComputeABAsString value goes in
                                ' EncryptedPassword. From 311 without a remote host, neither field
                                ' is set here, and the credentials go into ConfigPack further
                                ' down.
                                dbX1.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    dbX1.UserName = ABUsernameAndPassword.User
                                    dbX1.EncryptedPassword = ABUsernameAndPassword.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        dbX1.UserName = ""
                                        dbX1.EncryptedPassword = ABFunctions.ComputeABAsString(ABUsernameAndPassword.User, ABUsernameAndPassword.PasswordEncrypted)
                                    End If
                                End If
                                ' The message is serialized only after all companion files are
                                ' read, so CSVDBFields holds every tag that had data.
                                dbX1.CSVDBFields = dbXfields.ToArray(GetType(CSV_DB_Fields))
                                ProtoBuf.Serializer.Serialize(dbStream, dbX1)
                                Dim dbSData As Byte() = dbStream.ToArray()
                                Dim MemStream As New MemoryStream()
                                ' The serialized database becomes DataAsBytes of an outer packet.
                                ' A remote host switches the packet to the remote-host version and
                                ' names that host.
                                Dim Package As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    'hostname on
                                    Package.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    Package.LDCMode = LDC_Handling_Modes.Remote_Request
                                    Package.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    Package.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 1394 with the ConfigPack wrapping is used only from
                                ' version 311 when no remote host is selected. Every other case
                                ' sends command 394 with the plain bytes.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    If m_RemoteSCADAHostNameSelected = "" Then
                                        Package.CommandNumber = 1394
                                        dbSData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(ABUsernameAndPassword.User, ABUsernameAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID, dbSData)
                                    Else
                                        Package.CommandNumber = 394
                                    End If
                                Else
                                    Package.CommandNumber = 394
                                End If
                                Package.DataAsBytes = dbSData
                                ProtoBuf.Serializer.Serialize(MemStream, Package)
                                Dim ByteData As Byte()
                                ByteData = MemStream.ToArray()
                                ' The reply is decoded as a string array, the same shape the
                                ' object-array call returns, so the message code below serves both
                                ' paths.
                                Dim OEMRData As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ByteData, NetworkUserAndPassword.User, NetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                AsyncWSCallStatus = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(OEMRData))
                            Else
                                ' The object-array call nests its arguments. A remote host adds a
                                ' leading part naming the host before the command name.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    AsyncWSCallStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportDataRoutesWithFields",
                                        New Object() {1, ABUsernameAndPassword.User, ABUsernameAndPassword.PasswordEncrypted, dbXTags.ToArray(GetType(Object))}})))
                                Else
                                    AsyncWSCallStatus = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportDataRoutesWithFields",
                                        New Object() {1, ABUsernameAndPassword.User, ABUsernameAndPassword.PasswordEncrypted, dbXTags.ToArray(GetType(Object))}})))
                                End If
                            End If
                        Catch ex As Exception
                            ' Any failure while building or sending the request marks the
                            ' connection offline. AsyncWSCallStatus then stays Nothing, and the
                            ' generic error message follows.
                            SetAsOffline()
                        End Try
                    End If
                End If
                Dim Message As String
                ' The reply's second element is shown as the status. A reply with fewer than two
                ' elements throws here and lands in the outer Catch.
                If AsyncWSCallStatus Is Nothing Then
                    Message = "Error Importing Data Route Groups"
                Else
                    Message = AsyncWSCallStatus(1)
                End If
                Xceed.Wpf.Toolkit.MessageBox.Show(Message, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                ' After the import, the remote host or the network node that was chosen is
                ' selected again.
                If LDCIsSelected Then
                    SelectRemoteSCADAHost()
                Else
                    SelectNetworkNode(False, False, "", "")
                End If
                ' The flag is set again whether or not the service reported success.
                PromptForSaveChanges = True
            Catch ex As Exception
                ' Parsing faults also end here, such as a header without a Name column, which
                ' makes TagWords(NameIndex) throw. The message hints that the file may be a plain
                ' tag list.
                Xceed.Wpf.Toolkit.MessageBox.Show("If you are importing list of tags instead of a master file select the Tags tab, right click on the field list, and select CSV Import instead." & vbCrLf & ex.Message,
                                "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Imports data route tags from a CSV file chosen by the user into the DataRouteTags
    ''' control. The sender must be a FENREVELProp, or CType throws.
    ''' </summary>
    Private Sub CSVImportDataRouteTags(ByVal Sender As System.Object, _
                                     ByVal e As System.Windows.RoutedEventArgs)
        ' The service connection is checked before the cast and the file dialog, as in the
        ' configuration import.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + OEM_Engine_Service + " First", OEM_Engine_Service + " Not Selected",
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim OP As New FENREVELProp
        OP = CType(Sender, FENREVELProp)
        Dim openFileDlg As New Microsoft.Win32.OpenFileDialog()
        openFileDlg.Filter = "Text documents (.csv)|*.csv"
        Dim result? As Boolean
        result = openFileDlg.ShowDialog()
        If result = True Then
            If openFileDlg.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' open file and read data
            Dim FileNameToRead As String
            FileNameToRead = openFileDlg.FileName
            ' All reading and parsing happens in CSVImportDataRouteFields.
            CSVImportDataRouteFields(FileNameToRead)
        End If
    End Sub

    ''' <summary>
    ''' Reads a tag list CSV whose header names the columns, builds one DataRouteTag for each
    ''' non-empty row, and adds them all together to the DataRouteTags control. Tags are handed over
    ''' only after the whole file has been read, so a bad row ends the import with nothing added.
    ''' </summary>
    Private Sub CSVImportDataRouteFields(ByVal FileNameToRead As String)
        'open file and read data
        If FileNameToRead <> "" Then
            Dim Tags As New ArrayList
            Dim line As String
            Dim linesplit As String
            Dim WordArray As String
            Dim Destination As String
            Dim Selected As Boolean = False
            Dim Source As String = ""
            ' These defaults are set once. A column missing from the header keeps its default for
            ' every row, while a present column overwrites the value on each row.
            Dim Datatype As String = "Double"
            Dim Fixed As String = "0"
            Dim ValueAsOLE As Double = 0
            ' A column index of -1 means the column is absent. Only Destination Tag is required.
            Dim DestinationFieldWords As Integer = -1
            Dim SelectedFieldWords As Integer = -1
            Dim SourceFieldWords As Integer = -1
            Dim DataTypeFieldWords As Integer = -1
            Dim ValueFieldWords As Integer = -1
            Dim DelayFieldWords As Integer = -1
            Dim nbrTagsFound As Integer = 0
            Dim nbrKnownFields As Integer = 0
            Dim TR As IO.StreamReader
            Dim Delimiter As String = ","
            Try
                TR = New System.IO.StreamReader(FileNameToRead)
                ' An empty file gives Nothing here. The IndexOf below then throws, and the
                ' import ends in the outer Catch, which shows the error.
                line = TR.ReadLine
                linesplit = line
                ' The delimiter is the character right after "Destination Tag", which is 15
                ' characters long, so "Destination Tag;Source Tag" gives ";".
                Dim orderposn As Integer = linesplit.IndexOf("Destination Tag")
                If orderposn >= 0 AndAlso linesplit.Length > orderposn + 15 Then
                    Delimiter = linesplit.Substring(orderposn + 15, 1)
                End If
                Dim TagWords As String() = line.Split(Delimiter)
                ' Columns are matched by their trimmed header text, and unknown headers still
                ' advance the index. nbrKnownFields counts recognized headers and later decides
                ' whether a trailing empty field is kept.
                For Each fieldWord As String In TagWords
                    linesplit = fieldWord
                    Select Case linesplit.Trim
                        Case "Destination Tag"
                            DestinationFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                        Case "Use Source Tag"
                            SelectedFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                        Case "Source Tag"
                            SourceFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                        Case "Source Data Type", "Source Value Data Type"
                            DataTypeFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                        Case "Source Value"
                            ValueFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                        Case "Delay Time"
                            DelayFieldWords = nbrTagsFound
                            nbrKnownFields += 1
                    End Select
                    nbrTagsFound += 1
                Next
                If DestinationFieldWords < 0 Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("CSV Import missing Destination Tag Column", "No Destination Tag Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        TR.Close()
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If
                ' Blank lines are skipped, and every other line must give a destination.
                Do Until line Is Nothing
                    line = TR.ReadLine
                    If Not line Is Nothing Then
                        If line.Length > 0 Then
                            linesplit = line
                            Dim TagWord As String
                            Dim WordLength As Integer
                            Dim Words As New ArrayList
                            Dim lastdelim As Boolean
                            Words.Clear()
                            WordArray = linesplit
                            WordLength = WordArray.Length
                            TagWord = ""
                            If WordLength > 0 Then
                                lastdelim = False
                                ' Parsing errors are swallowed, and Words keeps the fields found
                                ' so far.
                                Try
                                    ' A delimiter stores the current word. A quote at position 0
                                    ' opens a quoted first field instead, and nothing is stored
                                    ' for it because no word comes before it.
                                    For z As Integer = 0 To WordLength - 1
                                        If WordArray(z) = Delimiter Or
                                           z = 0 And WordArray(z) = """"c Then
                                            'Add last token and reset
                                            If z > 0 And Not lastdelim Then
                                                Words.Add(TagWord.Trim)
                                            End If
                                            lastdelim = False
                                            TagWord = ""
                                            ' A quoted field starts either at position 0, where z
                                            ' moves past the quote, or after a delimiter followed
                                            ' by a quote, where z moves past both.
                                            If z + 2 < WordLength Then
                                                If (z > 0 And WordArray(z + 1) = """"c) Or
                                                   (z = 0) Then
                                                    If z = 0 Then
                                                        z += 1
                                                    Else
                                                        z += 2
                                                    End If
                                                    ' QuoteCount begins at 1 for the opening quote. The
                                                    ' field ends at a quote in the last position, or at
                                                    ' a quote followed by the delimiter when the count
                                                    ' is even.
                                                    Dim QuoteCount As Integer = 1
                                                    Dim skip As Boolean = False
                                                    Dim s As Integer
                                                    For s = z To WordLength - 1
                                                        If WordArray(s) = """"c Then
                                                            QuoteCount += 1
                                                            If s = WordLength - 1 Then
                                                                Words.Add(TagWord.Trim)
                                                                TagWord = ""
                                                                z = s
                                                                Exit For
                                                            Else
                                                                If WordArray(s + 1) = Delimiter And QuoteCount Mod 2 = 0 Then
                                                                    z = s
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                        If skip Then
                                                            skip = False 'skip character already added to TagWord because double quote
                                                        Else
                                                            TagWord &= WordArray(s)
                                                            Try
                                                                ' VB's And evaluates both sides, so at the last
                                                                ' character s + 1 is out of range even for a
                                                                ' non-quote. The Catch sets skip, and the loop ends
                                                                ' there in any case.
                                                                If (WordArray(s) = """"c And WordArray(s + 1) = """"c) Then
                                                                    skip = True
                                                                End If
                                                            Catch ex As Exception
                                                                skip = True
                                                            End Try
                                                        End If
                                                    Next
                                                    ' An unclosed quote runs to the end of the line. z
                                                    ' then moves there, and the gathered text is stored
                                                    ' after the loop.
                                                    If s >= WordLength - 1 Then
                                                        z = s
                                                    End If
                                                End If
                                            ElseIf z = WordLength - 1 AndAlso TagWord.Length = 0 AndAlso Words.Count = nbrKnownFields - 1 AndAlso WordArray(z) = Delimiter Then
                                                Words.Add(TagWord.Trim)
                                                TagWord = ""
                                            End If
                                        ElseIf z > 0 And z < WordLength - 1 Then
                                            ' Inside the line, quotes next to a delimiter are
                                            ' dropped and everything else is kept. At the first
                                            ' and last positions only quotes are dropped.
                                            If Not ((WordArray(z - 1) = Delimiter Or
                                                     WordArray(z + 1) = Delimiter) And
                                                    WordArray(z) = """"c) Then
                                                TagWord &= WordArray(z)
                                            End If
                                        ElseIf WordArray(z) <> """"c Then
                                            TagWord &= WordArray(z)
                                        End If
                                    Next
                                    ' The text after the last delimiter becomes the final field
                                    ' when it is not empty.
                                    linesplit = TagWord
                                    If linesplit.Length > 0 Then
                                        Words.Add(TagWord.Trim)
                                        TagWord = ""
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            ' A row with too few fields throws here. The outer Catch then reports
                            ' it and ends the import without adding any tags.
                            Destination = Words(DestinationFieldWords)
                            ' An empty destination stops the whole import, and tags read from
                            ' earlier rows are discarded.
                            If Destination = "" Then
                                Xceed.Wpf.Toolkit.MessageBox.Show("Must Enter Valid Destination Tag Name", "Destination Tag Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                                Try
                                    TR.Close()
                                Catch ex As Exception
                                End Try
                                Exit Sub
                            End If
                            If SelectedFieldWords > -1 Then
                                ' The Use Source Tag value counts as selected for "1", "-1" or
                                ' "true" in any case. Anything else, or no such column, gives
                                ' False.
                                If Words(SelectedFieldWords) = "1" Or Words(SelectedFieldWords) = "-1" Or
                                    Words(SelectedFieldWords).ToString.ToLower = "true" Then
                                    Selected = True
                                Else
                                    Selected = False
                                End If
                            Else
                                Selected = False
                            End If
                            If SourceFieldWords > -1 Then
                                Source = Words(SourceFieldWords)
                            End If
                            If DataTypeFieldWords > -1 Then
                                Datatype = Words(DataTypeFieldWords)
                            End If
                            If ValueFieldWords > -1 Then
                                Fixed = Words(ValueFieldWords)
                            End If
                            If DelayFieldWords > -1 Then
                                Try
                                    ' The Delay Time text is parsed with the current culture, and
                                    ' text that does not convert gives 0.
                                    ValueAsOLE = Convert.ToDouble(Words(DelayFieldWords))
                                Catch ex As Exception
                                    ValueAsOLE = 0
                                End Try
                            End If
                            Dim Tag As New DataRouteTag(Destination, Selected, Source, Datatype, Fixed, ValueAsOLE)
                            Tags.Add(Tag)
                        End If
                    End If
                Loop
                TR.Close()
                ' Tags are passed on only when at least one row was read, so a file with only a
                ' header changes nothing.
                If Tags.Count > 0 Then
                    ' The "DataRouteTags" entry must exist in m_controls. A missing key falls
                    ' into the Catch below, which shows the error.
                    m_controls("DataRouteTags").AddDataRouteTags(Tags.ToArray(GetType(DataRouteTag)))
                End If
            Catch ex As Exception
                Try
                    ' TR is Nothing if the file could not be opened, and the wrapped Close ignores
                    ' that.
                    TR.Close()
                Catch ex1 As Exception
                End Try
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Importing Data Route Tags" & vbCrLf & ex.Message, "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks for a target file and passes it, with the sender's property value, to
    ''' CSVExportDataRouteFields.
    ''' </summary>
    Private Sub CSVExportDataRouteTags(ByVal Sender As System.Object, _
                                     ByVal e As System.Windows.RoutedEventArgs)
        Dim OP As New FENREVEL_DriverLibrary.ClassProperty
        ' GetProp is called late bound, so the sender must expose it at run time. Its result
        ' replaces the object created on the line above.
        OP = Sender.GetProp
        Dim SaveFileDialog As New Microsoft.Win32.SaveFileDialog()
        ' FileName is cleared so the dialog opens with no suggested name.
        SaveFileDialog.FileName = ""
        SaveFileDialog.Filter = "CSV Files | *.csv"
        SaveFileDialog.FileName = ""
        Dim result? As Boolean
        result = SaveFileDialog.ShowDialog()
        If result = True Then
            ' A cancel gives False and ends the handler without a message. Only an accepted dialog
            ' with an empty name shows an error.
            If SaveFileDialog.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim ExportFileName As String = SaveFileDialog.FileName
            CSVExportDataRouteFields(ExportFileName, OP.PropValue)
        End If
    End Sub
End Class
