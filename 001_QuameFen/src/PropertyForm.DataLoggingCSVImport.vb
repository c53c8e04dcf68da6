' Imports data logging configuration from CSV files. ImportCSVDBConfiguration reads a master CSV,
' finds its "Logging Group Name" column and reads one companion CSV per group named there. It
' sends the result to the engine service through m_OPCWCF, and the version in
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA picks one of three request formats: a protobuf
' packet, an object-array call with fields, or an older call that carries only the master lines.
' CSVImportDBTags is an event handler that picks a file and routes it to CSVImportDBFields or
' CSVImportDataChangeTags. CSVImportDBFields turns tag rows into TagLoggingParameter objects for
' the "DBFields" control. Both parsers find the separator from the character that follows a known
' heading, and split rows by hand with quote handling.
Imports System.ServiceModel
Imports System.Windows
Imports QuameFen.ModuleNetworkConnect
Imports FENREVEL_DriverLibrary
Imports FENREVEL_DriverLibrary.ClassProperty
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Needs a connected service, read through m_OPCWCF. After the import it reselects the node or
    ''' remote host so the view shows the new groups, and it sets PromptForSaveChanges.
    ''' </summary>
    Private Sub ImportCSVDBConfiguration()
        ' Without a service connection, nothing can be sent, so the method stops before any file
        ' dialog opens.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First",
                            "Error",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If

        Dim cd As New Microsoft.Win32.OpenFileDialog()

        cd.Filter = "Text documents (.csv)|*.csv" ' Set filter for file extension and default file extension

        ' ShowDialog returns a nullable Boolean, so the comparison with True holds only when the
        ' user confirmed the dialog. Cancel or close returns False and skips the whole import.
        Dim result? As Boolean = cd.ShowDialog()
        If result = True Then
            If cd.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration",
                                "No File Selected",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Exit Sub
            Else
                ' Set as soon as a file is chosen, before parsing, so the user is asked to save
                ' even if the import later fails.
                PromptForSaveChanges = True
            End If
            Dim FileNameToRead As String = cd.FileName
            Dim srFile As System.IO.StreamReader
            Dim InputFileText As String
            Dim DBConfiguration As String()
            ' Ends up as the index of the last kept line. Element 0 is the header, so a value of 1
            ' or more means at least one data line follows it.
            Dim DBConfigurationIndex As Integer = 0
            Dim FileOpened As Boolean = False
            Try
                srFile = New System.IO.StreamReader(FileNameToRead)
                InputFileText = srFile.ReadLine() 'to eliminate error of no file text

                ' The header line is stored even when it is blank or Nothing. For an empty file,
                ' element 0 is Nothing, the loop below never adds a line, DBConfigurationIndex
                ' stays 0 and the import stops quietly.
                ReDim Preserve DBConfiguration(DBConfigurationIndex)
                DBConfiguration(DBConfigurationIndex) = InputFileText
                FileOpened = True
                Do Until InputFileText Is Nothing
                    InputFileText = srFile.ReadLine()
                    ' Blank lines are dropped. Only non-empty lines grow the array, one element at
                    ' a time, and earlier entries are kept.
                    If InputFileText IsNot Nothing AndAlso InputFileText.Length > 0 Then
                        DBConfigurationIndex += 1
                        ReDim Preserve DBConfiguration(DBConfigurationIndex)
                        DBConfiguration(DBConfigurationIndex) = InputFileText
                    End If
                Loop
                srFile.Close()
            Catch ex As Exception
                ' FileOpened is still False only when opening the file or reading its first line
                ' failed. A failure after that shows no message, and the lines read so far are
                ' still processed.
                If FileOpened = False Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbNewLine &
                                    "Exception: " & ex.Message,
                                    "Cannot open CSV file specified",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                End If
                ' srFile is Nothing when the constructor itself threw. The inner Catch absorbs the
                ' exception that Close then raises.
                Try
                    srFile.Close()
                Catch ex2 As Exception
                End Try
            End Try

            ' A header plus at least one data line is needed before anything is sent.
            If DBConfigurationIndex >= 1 Then
                Dim srDBCSV As System.IO.StreamReader
                Dim InputDBFileText As String
                Dim DBSeparator As String
                Dim DBImportResult As String()
                Try
                    Dim DBFileText As String
                    ' Below 128 no request is built, DBImportResult stays Nothing, and the user
                    ' sees the generic "Error Importing Data Logging Groups" message.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        ' These credentials go inside the request payload. uap2, fetched later, is
                        ' used for the secure transport call itself.
                        Dim uap As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        ' Old Version for versions less than 1.64 (Get Version Threshold For Versions Less than "1.64" became 164
                        ' would bassically be any version less than 1.64 so 1.62 or 1.40 would be less than 1.64
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                            ' The protobuf format is used only from version 300 up and only when
                            ' the connection reports protobuf support. Otherwise the object-array
                            ' format is used.
                            Dim UseProtobuf As Boolean = (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf And m_OPCWCF.UseProtobuf
                            Dim logging As New CSV_DB_With_Fields
                            Dim DBFieldList As New ArrayList
                            Dim DBFieldNames As New ArrayList
                            ' In protobuf mode, the master lines travel in logging.CSVDBStrings.
                            ' In the other mode, the whole master array becomes the first element
                            ' of DBFieldNames, and name and field-array pairs follow it.
                            If UseProtobuf Then
                                logging.CSVDBStrings = DBConfiguration
                            Else
                                DBFieldNames.Add(DBConfiguration)
                            End If

                            Dim DBNames As New ArrayList
                            Dim DBString As String
                            ' Stays -1 until the header loop finds the "Logging Group Name"
                            ' column.
                            Dim DBNameCSVHeaderIndex As Integer = -1
                            Dim FileLineHeaderNumberOfColumns As Integer
                            Dim NumberOfColumnsFound As Integer = -1
                            Dim NumberOfEndQuotes As Integer
                            Dim CSVSeparator As String = ","
                            Dim uap2 As ClassUserAndPassword

                            ' DBSeparator starts unassigned, and VB treats Nothing as equal to "".
                            ' That makes the first line the header, and each later line a data
                            ' row.
                            For Each DBFileText In DBConfiguration

                                If DBSeparator = "" Then
                                    DBSeparator = DBFileText
                                    ' The separator is the character that follows the 18-character
                                    ' heading "Logging Group Name". For "Name;Logging Group
                                    ' Name;Rate" the index is 5, and the character at 23 is ';'.
                                    ' When the heading ends the line, the comma default stays.
                                    Dim Index As Integer = DBSeparator.IndexOf("Logging Group Name")
                                    If Index >= 0 AndAlso (DBSeparator.Length > Index + 18) Then
                                        CSVSeparator = DBSeparator.Substring(Index + 18, 1)
                                    End If

                                    Dim FileLineArray As String() = DBFileText.Split(CSVSeparator)
                                    ' Data rows are used only when their parsed field count equals
                                    ' this header count.
                                    FileLineHeaderNumberOfColumns = FileLineArray.GetLength(0)
                                    NumberOfColumnsFound = -1
                                    ' Counts columns until the trimmed heading matches, so
                                    ' NumberOfColumnsFound ends at the group column's zero-based
                                    ' index.
                                    For Each FileString As String In FileLineArray
                                        NumberOfColumnsFound += 1
                                        If (FileString.Trim = "Logging Group Name") Then
                                            DBNameCSVHeaderIndex = NumberOfColumnsFound
                                            Exit For
                                        End If
                                    Next FileString
                                ElseIf NumberOfColumnsFound > -1 Then
                                    'Logging Group Name Column Found
                                    Dim FileStringArray As String() = New String() {}
                                    ' Splits one data row by hand so that quoted fields may hold
                                    ' the separator and doubled quotes. A quoted first field gets
                                    ' a separator put in front of it, and the empty field that
                                    ' adds is removed before the last field is added.
                                    Dim LeadingQuote As Boolean = (DBFileText(0) = """")
                                    ' Trace for `"A,B",x` with a comma separator: the line becomes
                                    ' `,"A,B",x`. The first comma adds an empty field, the quoted
                                    ' section yields "A,B", and the final "x" is added after the
                                    ' loop. The leading empty field is then skipped, which gives
                                    ' {"A,B", "x"}.
                                    If LeadingQuote Then
                                        DBFileText = CSVSeparator & DBFileText
                                    End If
                                    Dim CSVStringLength As Integer = DBFileText.Length
                                    Dim StringParsed As String = ""
                                    If (CSVStringLength > 0) Then
                                        Dim LastIndex As Integer = CSVStringLength - 1

                                        ' Each separator closes the field gathered so far. When a
                                        ' quote directly follows the separator, the inner loop
                                        ' reads a quoted field, and FileTextIndex is moved past
                                        ' it.
                                        For FileTextIndex As Integer = 0 To LastIndex
                                            If (CStr(DBFileText(FileTextIndex)) = CSVSeparator) Then
                                                ReDim Preserve FileStringArray(FileStringArray.GetLength(0))
                                                FileStringArray(FileStringArray.GetLength(0) - 1) = StringParsed.Trim()
                                                StringParsed = ""
                                                ' Quoted-field handling needs at least two
                                                ' characters after the separator. Otherwise the
                                                ' remaining characters go through the plain branches
                                                ' below.
                                                If FileTextIndex + 2 < CSVStringLength Then
                                                    If DBFileText(FileTextIndex + 1) = """" Then
                                                        FileTextIndex += 2
                                                        ' Counts the opening quote. A later quote closes the
                                                        ' field only when it is followed by the separator
                                                        ' and the total count is even, so doubled quotes
                                                        ' inside the field do not end it.
                                                        NumberOfEndQuotes = 1

                                                        Dim SkipNextQuoteCharacter As Boolean = False
                                                        Dim FileTextIndex2 As Integer
                                                        For FileTextIndex2 = FileTextIndex To LastIndex
                                                            Dim CharCheck As Char = DBFileText(FileTextIndex2)
                                                            If CharCheck = """" Then
                                                                NumberOfEndQuotes += 1
                                                                ' A quote on the final character closes the field
                                                                ' and ends the row.
                                                                If FileTextIndex2 = LastIndex Then
                                                                    ReDim Preserve FileStringArray(FileStringArray.GetLength(0))
                                                                    FileStringArray(FileStringArray.GetLength(0) - 1) = StringParsed.Trim()
                                                                    StringParsed = ""
                                                                    FileTextIndex = FileTextIndex2
                                                                    Exit For
                                                                ElseIf (DBFileText(FileTextIndex2 + 1) = CSVSeparator) And (NumberOfEndQuotes Mod 2 = 0) Then
                                                                    ReDim Preserve FileStringArray(FileStringArray.GetLength(0))
                                                                    FileStringArray(FileStringArray.GetLength(0) - 1) = StringParsed.Trim()
                                                                    StringParsed = ""
                                                                    FileTextIndex = FileTextIndex2 + 1
                                                                    Exit For
                                                                End If
                                                            End If
                                                            If SkipNextQuoteCharacter Then
                                                                SkipNextQuoteCharacter = False
                                                            Else
                                                                StringParsed &= DBFileText(FileTextIndex2)
                                                                ' The first quote of a doubled pair is appended, and
                                                                ' the flag then drops the second one, so `""` inside
                                                                ' a quoted field yields one quote.
                                                                If (DBFileText(FileTextIndex2) = """") AndAlso (DBFileText(FileTextIndex2 + 1) = """") Then
                                                                    SkipNextQuoteCharacter = True
                                                                End If
                                                            End If
                                                        Next FileTextIndex2
                                                        ' With no closing quote found, the loop variable
                                                        ' ends past LastIndex. The outer loop then stops,
                                                        ' and the gathered text becomes the last field
                                                        ' below.
                                                        If FileTextIndex2 >= LastIndex Then
                                                            FileTextIndex = FileTextIndex2
                                                        End If
                                                    End If
                                                End If
                                            ElseIf ((FileTextIndex > 0) And (FileTextIndex < CSVStringLength - 1)) Then
                                                ' In an unquoted position, a quote next to a
                                                ' separator is dropped, and every other character is
                                                ' kept.
                                                If Not (((CStr(DBFileText(FileTextIndex - 1)) = CSVSeparator) Or (CStr(DBFileText(FileTextIndex + 1)) = CSVSeparator)) And (DBFileText(FileTextIndex) = """")) Then
                                                    StringParsed &= DBFileText(FileTextIndex)
                                                End If
                                            ElseIf (DBFileText(FileTextIndex) <> """") Then
                                                StringParsed &= DBFileText(FileTextIndex)
                                            End If
                                        Next FileTextIndex
                                        If LeadingQuote Then
                                            FileStringArray = FileStringArray.Skip(1).ToArray()
                                        End If
                                        ' The last field has no trailing separator and is added
                                        ' here. A line ending in a separator adds an empty last
                                        ' field when that brings the count to the header's.
                                        If StringParsed.Length > 0 OrElse (CStr(DBFileText(LastIndex)) = CSVSeparator AndAlso FileStringArray.GetLength(0) = FileLineHeaderNumberOfColumns - 1) Then
                                            ReDim Preserve FileStringArray(FileStringArray.GetLength(0))
                                            FileStringArray(FileStringArray.GetLength(0) - 1) = StringParsed.Trim()
                                            StringParsed = ""

                                        End If
                                    End If

                                    ' Rows with a different field count are skipped without a
                                    ' message. With a 3-column header, a row that parses to 2
                                    ' fields adds no group name.
                                    If FileStringArray.GetLength(0) = FileLineHeaderNumberOfColumns Then
                                        DBString = FileStringArray(DBNameCSVHeaderIndex)
                                        DBNames.Add(DBString)
                                    End If
                                End If
                            Next DBFileText


                            ' Empty group names are skipped. For each of the others, a companion
                            ' file beside the master is read: for "C:\cfg\Master.csv" and group
                            ' "G1" it is "C:\cfg\Master_G1.csv".
                            If DBNames.Count > 0 Then
                                For Each DBString In DBNames
                                    If Not (DBString = "") Then
                                        Dim FileToOpen As String = FileNameToRead
                                        FileToOpen = FileToOpen.Replace(".csv", "")
                                        FileToOpen = FileToOpen.Replace(".CSV", "")
                                        FileToOpen &= "_" & DBString & ".csv"
                                        Try
                                            ' A missing or unreadable companion file is skipped
                                            ' without a message. That group then carries no field
                                            ' lines in the request.
                                            srDBCSV = New System.IO.StreamReader(FileToOpen)

                                            Dim DBFields = New ArrayList
                                            ' Unlike the master file, every line is kept here,
                                            ' blank ones included.
                                            InputDBFileText = srDBCSV.ReadLine()
                                            Do Until InputDBFileText Is Nothing
                                                DBFields.Add(InputDBFileText)
                                                InputDBFileText = srDBCSV.ReadLine()
                                            Loop
                                            If DBFields.Count > 0 Then
                                                If UseProtobuf Then
                                                    Dim cv As New CSV_DB_Fields
                                                    cv.DBName = DBString
                                                    cv.CSVStrings = DBFields.ToArray(GetType(String))
                                                    DBFieldList.Add(cv)
                                                Else
                                                    ' In this format the list alternates a group name
                                                    ' and that group's lines, after the master array
                                                    ' added earlier.
                                                    DBFieldNames.Add(DBString)
                                                    DBFieldNames.Add(DBFields.ToArray(GetType(String)))

                                                End If

                                            End If
                                            srDBCSV.Close()
                                        Catch
                                            Try
                                                srDBCSV.Close()
                                            Catch
                                            End Try
                                        End Try

                                    End If
                                Next DBString
                            End If
                            ' Network credentials used by the secure call that carries the
                            ' request.
                            uap2 = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

                            Try
                                If UseProtobuf Then
                                    Dim protostream As New System.IO.MemoryStream
                                    ' For version 311 and up with a remote host, the user name is
                                    ' blanked and the password field holds ComputeABAsString of
                                    ' the credentials. For 311 and up without a remote host,
                                    ' neither field is set here, because the packet is wrapped by
                                    ' ConfigPack below. Older versions send the stored user and
                                    ' encrypted password.
                                    logging.Version = 1
                                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                        If Not (m_RemoteSCADAHostNameSelected = "") Then
                                            logging.UserName = ""
                                            logging.EncryptedPassword = ABFunctions.ComputeABAsString(uap.User, uap.PasswordEncrypted)
                                        End If
                                    Else
                                        logging.UserName = uap.User
                                        logging.EncryptedPassword = uap.PasswordEncrypted

                                    End If
                                    logging.CSVDBFields = DBFieldList.ToArray(GetType(CSV_DB_Fields))
                                    ' Two layers: the logging message is serialized first, and its
                                    ' bytes become the payload of a FENREVELPacket that is
                                    ' serialized in turn.
                                    ProtoBuf.Serializer.Serialize(protostream, logging)
                                    Dim DataAsBytes As Byte() = protostream.ToArray()

                                    Dim protostream2 As New System.IO.MemoryStream
                                    Dim ppackt As New FENREVELPacket
                                    ' A selected remote host switches the packet to the V2 plugin
                                    ' version in remote-request mode, addressed to that host.
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        ppackt.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                        ppackt.LDCMode = LDC_Handling_Modes.Remote_Request
                                        ppackt.LDCHost = m_RemoteSCADAHostNameSelected
                                    Else
                                        ppackt.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                    End If
                                    ' Only version 311 and up without a remote host uses command
                                    ' 1177, with the payload wrapped by ConfigPack together with
                                    ' BaseInstanceID. Every other case uses 177 with the bare
                                    ' payload.
                                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                        If m_RemoteSCADAHostNameSelected = "" Then
                                            ppackt.CommandNumber = 1177
                                            DataAsBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(uap.User, uap.PasswordEncrypted), m_OPCWCF.BaseInstanceID, DataAsBytes)
                                        Else
                                            ppackt.CommandNumber = 177

                                        End If
                                    Else
                                        ppackt.CommandNumber = 177

                                    End If
                                    ppackt.DataAsBytes = DataAsBytes

                                    ProtoBuf.Serializer.Serialize(protostream2, ppackt)
                                    Dim pout2 As Byte() = protostream2.ToArray
                                    ' The last argument is True when a remote host is selected.
                                    ' The reply is deserialized as a string array, and its element
                                    ' 1 is shown as the status.
                                    Dim DatainBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(pout2, uap2.User, uap2.PasswordEncrypted, (Not (m_RemoteSCADAHostNameSelected = "")))

                                    DBImportResult = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(DatainBytes))
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then


                                        ' The remote-host envelope adds 2, 1, the host name and an
                                        ' empty string before the method name. The local form at
                                        ' the Else starts with 1. In both, the arguments are 1,
                                        ' user, encrypted password and the DBFieldNames array.
                                        DBImportResult = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportDBsWithFields", New Object() {1,
                                                         uap.User,
                                                         uap.PasswordEncrypted,
                                                         DBFieldNames.ToArray(GetType(Object))}}))), String())
                                    Else
                                        DBImportResult = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportDBsWithFields", New Object() {1,
                                                         uap.User,
                                                         uap.PasswordEncrypted,
                                                         DBFieldNames.ToArray(GetType(Object))}}))), String())


                                    End If
                                End If

                            Catch ex4 As Exception
                                ' Any failure in the exchange marks the connection offline and
                                ' leaves DBImportResult as Nothing, so the generic error message
                                ' follows.
                                SetAsOffline()
                            End Try


                        Else 'less than 164

                            ' Versions from 128 up to below 164 send only the master lines through
                            ' "SecureCSVImportDBs", and no companion files are read.
                            Try
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    DBImportResult = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportDBs", New Object() {1,
                                                     uap.User,
                                                     uap.PasswordEncrypted,
                                                     DBConfiguration}}))), String())
                                Else
                                    DBImportResult = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportDBs", New Object() {1,
                                                     uap.User,
                                                     uap.PasswordEncrypted,
                                                     DBConfiguration}}))), String())

                                End If

                            Catch ex4 As Exception
                                SetAsOffline()
                            End Try
                        End If
                    End If
                    Dim MSGBoxText As String
                    If DBImportResult Is Nothing Then
                        MSGBoxText = "Error Importing Data Logging Groups"
                    Else
                        ' Element 1 of the reply is the text shown to the user. A reply shorter
                        ' than two elements throws, and the outer Catch below shows its hint about
                        ' the Tags tab.
                        MSGBoxText = DBImportResult(1)
                    End If
                    MessageBox.Show(MSGBoxText,
                                           "Status of CSV Import",
                                           MessageBoxButton.OK,
                                           MessageBoxImage.Information)
                    ' Reloads from whichever source is selected, so the imported groups appear.
                    If LDCIsSelected Then
                        SelectRemoteSCADAHost()
                    Else
                        SelectNetworkNode(False, False, "", "")
                    End If
                    PromptForSaveChanges = True
                Catch ex3 As Exception
                    MessageBox.Show("If you are importing Field Tags instead of an overall master file select the Tags tab, right click on the field list, and select CSV Import instead." & vbNewLine & ex3.Message,
                                               "Error with CSV Import",
                                               MessageBoxButton.OK,
                                               MessageBoxImage.Information)

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles a property's CSV import. A CSVImportDBFields property imports tag logging fields;
    ''' any other passes the file to CSVImportDataChangeTags. Sender must be a FENREVELProp.
    ''' </summary>
    Private Sub CSVImportDBTags(Sender As Object, e As RoutedEventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First",
                            ModuleNetworkConnect.OEM_Engine_Service & " Not Selected",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If

        Dim PropValue As String

        Dim ValueProp = New FENREVELProp
        Dim SenderProp As FENREVELProp = CType(Sender, FENREVELProp)

        Dim cd As New Microsoft.Win32.OpenFileDialog()

        cd.Filter = "Text documents (.csv)|*.csv" ' Set filter for file extension and default file extension

        ' Field-list properties take this branch. It exits whether or not the dialog was
        ' confirmed, so the data-change import never runs for them.
        If SenderProp.Prop.PropInputType = ClassProperty.ePropInputType.CSVImportDBFields Then
            Dim result? As Boolean = cd.ShowDialog()
            If result = True Then
                If cd.FileName = "" Then
                    MessageBox.Show("File Name must be specified to Import Configuration",
                                    "No File Selected",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                    Exit Sub
                End If
                PropValue = cd.FileName
                CSVImportDBFields(PropValue)
            End If
            Exit Sub
        End If

        ' Every other property type gets its own dialog with the same filter, and the chosen file
        ' goes to CSVImportDataChangeTags.
        Dim result2? As Boolean = cd.ShowDialog()

        If result2 = True Then
            If cd.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration",
                                "No File Selected",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Exit Sub
            End If
            PropValue = cd.FileName
            CSVImportDataChangeTags(PropValue)
        End If


    End Sub

    ''' <summary>
    ''' Reads a tag CSV whose header must contain "Tag". The optional columns are "Field Name",
    ''' "Data Type", "Text Length" and "Insert Only". The rows are collected and handed to the
    ''' "DBFields" control in one call at the end, so an error on any row means no row is added.
    ''' </summary>
    Private Sub CSVImportDBFields(FileNameToRead As String)
        Dim srFile As System.IO.StreamReader
        ' An empty file name does nothing.
        If FileNameToRead <> "" Then
            Dim LogingParams As New ArrayList
            ' look for appropriate headings
            Dim srLineInput As String
            Dim FieldLine As String
            Dim strFieldLine As String
            ' A value of -1 means the heading was not found. Each index is a zero-based column
            ' position in the header.
            Dim CommandColumnIndex As Integer = -1
            Dim FieldNameColumnIndex As Integer = -1
            Dim DataTypeColumnIndex As Integer = -1
            Dim StringLengthIndex As Integer = -1
            Dim DBFieldMethodIndex As Integer = -1
            Dim ColumnCount As Integer = 0
            Dim HeadingsFound As Integer = 0
            Try
                srFile = New System.IO.StreamReader(FileNameToRead)
                ' Used when there is no "Text Length" column or its value does not convert. Each
                ' row with a Text Length column overwrites it.
                Dim DefaultStringLength As Integer = 100
                ' An empty file leaves FieldLine as Nothing. The IndexOf below then throws, and
                ' the outer Catch ends the import with an error message.
                srLineInput = srFile.ReadLine() 'get headings
                FieldLine = srLineInput
                Dim CSVSeparator As String = ","
                ' The separator is the character after the first "Tag" in the header line. For
                ' "Tag;Field Name;Data Type", Index is 0 and the character at 3 is ';'.
                Dim Index As Integer = FieldLine.IndexOf("Tag")
                If Index >= 0 AndAlso (FieldLine.Length > Index + 3) Then
                    CSVSeparator = FieldLine.Substring(Index + 3, 1)
                End If

                Dim FileLineArray As String() = FieldLine.Split(CSVSeparator)

                For Each FieldStr In FileLineArray
                    FieldLine = FieldStr
                    ' Headings must match exactly after trimming. HeadingsFound counts the
                    ' matches, and the trailing-separator rule below relies on it.
                    Select Case FieldLine.Trim()
                        Case "Tag"
                            CommandColumnIndex = ColumnCount
                            HeadingsFound += 1
                        Case "Field Name"
                            FieldNameColumnIndex = ColumnCount
                            HeadingsFound += 1
                        Case "Data Type"
                            DataTypeColumnIndex = ColumnCount
                            HeadingsFound += 1
                        Case "Text Length"
                            StringLengthIndex = ColumnCount
                            HeadingsFound += 1
                        Case "Insert Only"
                            DBFieldMethodIndex = ColumnCount
                            HeadingsFound += 1
                    End Select
                    ColumnCount += 1
                Next FieldStr

                ' Only the Tag column is required here. A file without a "Data Type" column still
                ' fails later, when fields is read at index -1, and the outer Catch ends the
                ' import with an error.
                If CommandColumnIndex < 0 Then
                    MessageBox.Show("CSV Import missing Tag Column",
                                                   "No Tag Column Found",
                                                   MessageBoxButton.OK,
                                                   MessageBoxImage.Error)
                    Try
                        srFile.Close()
                    Catch ex3 As Exception
                    End Try
                    Exit Sub
                End If

                Dim fields As New ArrayList

                ' The loop stops at end of file. Blank lines are skipped.
                Do Until srLineInput Is Nothing
                    srLineInput = srFile.ReadLine()
                    If srLineInput IsNot Nothing AndAlso srLineInput.Length > 0 Then
                        strFieldLine = srLineInput
                        fields.Clear()
                        Dim CSVStringLength As Integer = strFieldLine.Length
                        Dim StringParsed As String = ""
                        If (CSVStringLength > 0) Then
                            Dim k As Integer
                            Dim LastFieldCharacterIndex As Integer = CSVStringLength - 1
                            Dim IsFirstCharacterQuote As Boolean = False
                            Try
                                For k = 0 To LastFieldCharacterIndex
                                    ' A quote at position 0 is treated like a separator that opens
                                    ' a quoted field, so a quoted first field needs no added
                                    ' separator.
                                    If (CStr(strFieldLine(k)) = CSVSeparator) Or ((k = 0) And (strFieldLine(k) = """")) Then
                                        If k > 0 And IsFirstCharacterQuote = False Then
                                            fields.Add(StringParsed.Trim)
                                        End If
                                        IsFirstCharacterQuote = False
                                        StringParsed = ""
                                        ' At position 0 only the opening quote is skipped. After a
                                        ' separator, both the separator and the quote are skipped
                                        ' before the quoted text is read.
                                        If k + 2 < CSVStringLength Then
                                            If ((k > 0) And (strFieldLine(k + 1) = """")) Or (k = 0) Then
                                                If k = 0 Then
                                                    k += 1
                                                Else
                                                    k += 2

                                                End If
                                                Dim NumberOfEndQuotes As Integer = 1

                                                Dim SkipNextQuoteCharacter As Boolean = False
                                                Dim g As Integer
                                                ' Trace for `"A,B",x`: the quoted loop gathers "A,B"
                                                ' and stops on the closing quote, without adding it.
                                                ' The next comma adds "A,B", and "x" is added after
                                                ' the loop, which gives {"A,B", "x"}.
                                                For g = k To LastFieldCharacterIndex
                                                    Dim CharCheck As Char = strFieldLine(g)
                                                    If CharCheck = """" Then
                                                        NumberOfEndQuotes += 1
                                                        If g = LastFieldCharacterIndex Then
                                                            fields.Add(StringParsed.Trim)
                                                            StringParsed = ""
                                                            k = g
                                                            Exit For
                                                        ElseIf (CStr(strFieldLine(g + 1)) = CSVSeparator) And (NumberOfEndQuotes Mod 2 = 0) Then
                                                            k = g
                                                            Exit For
                                                        End If
                                                    End If
                                                    If SkipNextQuoteCharacter Then
                                                        SkipNextQuoteCharacter = False
                                                    Else
                                                        StringParsed &= strFieldLine(g)
                                                        Try
                                                            ' With And, both sides are evaluated, so a plain
                                                            ' character in the last position reads past the end.
                                                            ' The Catch absorbs that, and the loop ends there
                                                            ' anyway.
                                                            If (strFieldLine(g) = """") And (strFieldLine(g + 1) = """") Then
                                                                SkipNextQuoteCharacter = True
                                                            End If
                                                        Catch ex6 As Exception
                                                            SkipNextQuoteCharacter = True
                                                        End Try
                                                    End If


                                                Next g
                                                ' An unterminated quote moves k to the end, and the
                                                ' gathered text is added as the last field.
                                                If g >= LastFieldCharacterIndex Then
                                                    k = g
                                                End If
                                            End If
                                        ElseIf (k = CSVStringLength - 1) AndAlso (StringParsed.Length = 0) AndAlso (fields.Count = HeadingsFound - 1) AndAlso (CStr(strFieldLine(k)) = CSVSeparator) Then
                                            fields.Add(StringParsed.Trim)
                                            StringParsed = ""
                                        End If
                                    ElseIf (k > 0) And (k < CSVStringLength - 1) Then
                                        If Not (((CStr(strFieldLine(k - 1)) = CSVSeparator) Or (CStr(strFieldLine(k + 1)) = CSVSeparator)) And (strFieldLine(k) = """")) Then
                                            StringParsed &= strFieldLine(k)
                                        End If
                                    ElseIf (strFieldLine(k) <> """") Then
                                        StringParsed &= strFieldLine(k)
                                    End If
                                Next k


                                If StringParsed.Length > 0 Then
                                    fields.Add(StringParsed.Trim)
                                    StringParsed = ""

                                End If
                            Catch ex5 As Exception
                            End Try
                        End If

                        Dim lineTag As String
                        lineTag = CStr(fields(CommandColumnIndex))

                        ' An empty tag stops the whole import with a message, and rows already
                        ' parsed are not added.
                        If lineTag = "" Then
                            MessageBox.Show("Must Enter Valid Tag Name",
                                            "Tag Name and Parmeter Invalid",
                                            MessageBoxButton.OK,
                                            MessageBoxImage.Error)
                            Try
                                srFile.Close()
                            Catch ex4 As Exception

                            End Try
                            Exit Sub
                        End If
                        ' The tag is split on ";x;". "Tank1;x;Level" gives {"Tank1", "Level"}, and
                        ' the first part supplies the default field name when none is given.
                        Dim DefiningParams As Object() = lineTag.Split(New String() {";x;"}, StringSplitOptions.None)
                        Dim DBFieldName = ""

                        If FieldNameColumnIndex > -1 Then
                            DBFieldName = CStr(fields(FieldNameColumnIndex))
                        End If
                        If DBFieldName = "" Then
                            DBFieldName = ModuleNetworkConnect.CleanDBFieldName(CStr(DefiningParams(0)), False)
                        Else
                            DBFieldName = (DBFieldName)
                        End If
                        If StringLengthIndex > -1 Then
                            Try
                                ' A value that does not convert, such as "abc", falls back to 100
                                ' for this row.
                                DefaultStringLength = Convert.ToInt32(fields(StringLengthIndex))
                            Catch ex4 As Exception
                                DefaultStringLength = 100
                            End Try
                        End If
                        Dim DBFieldMethod As Boolean
                        If DBFieldMethodIndex > -1 Then
                            ' Only "1", "-1" or "true" in any letter case set the flag. Any other
                            ' value, including an empty one, leaves it False.
                            If ((fields(DBFieldMethodIndex) = "1") Or (fields(DBFieldMethodIndex) = "-1") Or (fields(DBFieldMethodIndex).ToString.ToLower = "true")) Then
                                DBFieldMethod = True
                            Else

                                DBFieldMethod = False
                            End If
                        Else

                            DBFieldMethod = False
                        End If
                        Dim CSVLogParam As New TagLoggingParameter(DBFieldName, CStr(fields(DataTypeColumnIndex)), DBFieldMethod, DefaultStringLength, DefiningParams)
                        LogingParams.Add(CSVLogParam)
                    End If
                Loop
                srFile.Close()
                ' The control is called only when at least one row was parsed, and it receives all
                ' rows in one array.
                If LogingParams.Count > 0 Then

                    m_controls("DBFields").AddDBLoggingTags(CType(LogingParams.ToArray(GetType(TagLoggingParameter)), TagLoggingParameter()))
                End If
            Catch ex As Exception
                ' Reached for any failure, including a missing file or a row too short for a
                ' required column. Nothing is added to the control in that case.
                MessageBox.Show("Error with CSV Import" & vbNewLine & ex.Message,
                                "Error with CSV Import",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Try
                    srFile.Close()
                Catch ex2 As Exception
                End Try
            End Try


        End If
    End Sub
End Class
