' Imports and writes the CSV files behind the property editor's tag lists and database field
' tables. On import, the header row gives the positions of the Tag column and of an Alias, Key or
' Topic column. Each later row is split by a character scanner that handles quotes, and the rows
' become TagLoggingParameter objects whose shape depends on ConfigurationType. They are handed to
' one of four controls in a single batch. On export, a click handler asks for a file name and
' picks a writer from the property's input type. The pair writer's headers use the same column
' names that the import looks for. Every method shows a failure in a message box and closes its
' stream instead of throwing.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Reflection
Imports QuameFen.PropertyForm
Imports System.Windows.Markup
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Input
Imports System.Configuration
Imports protobuf
Imports System.ServiceModel
Imports System.Web
Imports System.Web.Services
Imports System.ServiceModel.Description
Imports System.Security.Cryptography
Imports Newtonsoft
Imports QRCoder
Imports FENREVEL_DriverLibrary
Imports System.IO.Compression

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Does nothing for an empty file name. Rows are only collected in newtags while reading, so
    ''' any abort (missing column, empty tag, exception) leaves the target control unchanged.
    ''' </summary>
    Private Sub CSVImportDataChangeTags(FileNameToRead As String)
        If FileNameToRead <> "" Then
            Dim sr As StreamReader
            Dim line As String
            Dim tl As New ArrayList
            Dim newtags As New ArrayList
            Dim tempfield As String
            Dim tempOPCAddr As String
            ' TagColumn and AliasColumn stay at -1 when no header matches. numfields counts only
            ' the recognised headers, not every column, and is used only by the trailing-comma
            ' rule further down.
            Dim TagColumn As Integer = -1
            Dim AliasColumn As Integer = -1
            Dim numfields As Integer = 0
            Dim rowcnt As Integer = 0
            Dim CsvRow As String
            Dim inquote As Boolean
            Dim OpcAddrLength As Integer
            Dim numberofquotes As Integer
            Dim iBC As Integer
            Dim jBC As Integer

            ' Set when the character just kept was the first of a doubled quote, so the next quote
            ' is skipped.
            Dim DoubleQuoteFlag As Boolean

            Try
                sr = New StreamReader(FileNameToRead)
                ' An empty file leaves line as Nothing, so the Split below throws and the outer
                ' Catch ends the import with a message.
                line = sr.ReadLine

                'look for Tag named column
                Dim myFields = line.Split(New Char() {","c})
                ' The header is split on bare commas with no quote handling, and names must match
                ' exactly, including case. Alias, Key and Topic all fill AliasColumn, so if
                ' several appear the last one wins. For example, "Key,Tag" gives AliasColumn 0 and
                ' TagColumn 1.
                For Each singlefield In myFields
                    If singlefield = "Tag" Then
                        TagColumn = rowcnt
                        numfields = numfields + 1
                    ElseIf singlefield = "Alias" OrElse singlefield = "Key" OrElse singlefield = "Topic" Then
                        AliasColumn = rowcnt
                        numfields = numfields + 1
                    End If
                    rowcnt += 1
                Next
                ' A Tag column is required in every configuration. A Key or Topic column is
                ' required only for Tags and Options; other configurations fall back to the tag as
                ' the alias.
                If TagColumn < 0 Then
                    System.Windows.MessageBox.Show("CSV Import missing Tag Column", "No Tag Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        sr.Close()
                    Catch
                    End Try
                    Return
                End If
                If ConfigurationType = ConfigType.Tags AndAlso AliasColumn < 0 Then
                    System.Windows.MessageBox.Show("CSV Import missing Key Column", "No Key Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        sr.Close()
                    Catch
                    End Try
                    Return
                End If

                If ConfigurationType = ConfigType.Options AndAlso AliasColumn < 0 Then
                    System.Windows.MessageBox.Show("CSV Import missing Topic Column", "No Topic Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        sr.Close()
                    Catch
                    End Try
                    Return
                End If

                ' The next line is read at the top of the loop. When it returns Nothing the body
                ' is skipped and the loop test ends the loop, and blank lines are passed over.
                Do While (Not line Is Nothing)
                    line = sr.ReadLine
                    If Not line Is Nothing AndAlso line.Length > 0 Then
                        CsvRow = line
                        tl.Clear()
                        OpcAddrLength = CsvRow.Length
                        tempfield = ""
                        If OpcAddrLength > 0 Then 'Typical
                            inquote = False
                            Try
                                ' Worked example: for abc,"x,y",z the scanner copies abc and
                                ' stores it at the comma. It then jumps past the quote, scans x,y
                                ' up to the closing quote, stores that field at the following
                                ' comma and copies z, which the tail step stores, giving [abc,
                                ' x,y, z].
                                For iBC = 0 To OpcAddrLength - 1

                                    ' A comma, or a quote in the first position, ends the previous
                                    ' field. At index 0 there is no previous field, so nothing is
                                    ' added.
                                    If CsvRow(iBC) = "," Or (iBC = 0 And CsvRow(iBC) = """"c) Then

                                        If (iBC > 0 And inquote = False) Then
                                            tl.Add(tempfield.Trim())
                                        End If
                                        inquote = False
                                        tempfield = ""

                                        ' A quoted field is only recognised when at least two
                                        ' characters follow. And binds tighter than Or, so index 0
                                        ' starts a quoted scan even when its character is a comma.
                                        If iBC + 2 < OpcAddrLength Then

                                            If iBC > 0 And CsvRow(iBC + 1) = """"c Or iBC = 0 Then
                                                If iBC = 0 Then
                                                    iBC = iBC + 1
                                                Else
                                                    iBC = iBC + 2
                                                End If

                                                ' The count includes the opening quote, so an even
                                                ' count means the quote just seen closes the field.
                                                numberofquotes = 1
                                                DoubleQuoteFlag = False

                                                For jBC = iBC To OpcAddrLength - 1
                                                    If CsvRow(jBC) = """"c Then 'first quote, scan to end
                                                        numberofquotes = numberofquotes + 1

                                                        If jBC = OpcAddrLength - 1 Then
                                                            'last character in line
                                                            tl.Add(tempfield.Trim())
                                                            tempfield = ""
                                                            iBC = jBC
                                                            Exit For
                                                        End If
                                                        ' The closing quote is not appended, because the
                                                        ' exit comes before the append. iBC stops on the
                                                        ' quote, so the outer Next lands on the comma, which
                                                        ' stores the field.
                                                        If CsvRow(jBC + 1) = "," And
                                                                        (numberofquotes Mod 2) = 0 Then
                                                            iBC = jBC
                                                            Exit For
                                                        End If
                                                    End If

                                                    ' For a doubled quote the first is kept and the
                                                    ' second skipped, and the count rises by two so the
                                                    ' parity is unchanged. For example, "a""b", yields
                                                    ' a"b.
                                                    If DoubleQuoteFlag = True Then
                                                        DoubleQuoteFlag = False
                                                    Else
                                                        tempfield += CsvRow(jBC)
                                                        ' And does not short-circuit, so on the last
                                                        ' character CsvRow(jBC + 1) is read out of range
                                                        ' even when that character is not a quote. The Catch
                                                        ' only sets the flag, which has no effect because
                                                        ' the scan ends there.
                                                        Try
                                                            If CsvRow(jBC) = """"c And
                                                                        CsvRow(jBC + 1) = """"c Then
                                                                DoubleQuoteFlag = True
                                                            End If
                                                        Catch

                                                            DoubleQuoteFlag = True
                                                        End Try
                                                    End If

                                                Next
                                                ' jBC equals OpcAddrLength - 1 after the exit on a
                                                ' final quote. If the loop runs to the end, jBC is
                                                ' left one past it, and the outer loop ends too.
                                                If jBC >= OpcAddrLength - 1 Then
                                                    iBC = jBC
                                                End If
                                            End If

                                        ElseIf iBC = OpcAddrLength - 1 AndAlso tempfield.Length = 0 _
                                            AndAlso tl.Count = numfields - 1 Then
                                            ' A comma that is the last character adds an empty
                                            ' final field only when exactly one recognised field
                                            ' is still missing. For example, "a," with numfields 2
                                            ' gives [a, ""].
                                            If (CsvRow(iBC) = ",") Then
                                                tl.Add(tempfield.Trim())
                                                tempfield = ""
                                            End If
                                        End If
                                    ElseIf iBC > 0 And iBC < OpcAddrLength - 1 Then
                                        'copy internal
                                        If Not ((CsvRow(iBC - 1) = "," Or
                                                 CsvRow(iBC + 1) = ",") And
                                                CsvRow(iBC) = """"c) Then
                                            ' Interior characters of unquoted fields are copied,
                                            ' except a quote that touches a comma on either side.
                                            tempfield += CsvRow(iBC)
                                        End If
                                    Else
                                        ' This is the first character (not a quote or comma) or
                                        ' the last character of the line. It is copied unless it
                                        ' is a quote.
                                        If Not CsvRow(iBC) = """"c Then
                                            tempfield += CsvRow(iBC)
                                        End If
                                    End If
                                Next
                                ' Stores the field still open at the end of the line: an unquoted
                                ' last field or an unterminated quoted one.
                                If tempfield.Length > 0 Then
                                    tl.Add(tempfield.Trim())
                                    tempfield = ""
                                End If
                            Catch
                            End Try
                        End If
                        ' A row with fewer fields than TagColumn or AliasColumn throws here, and
                        ' the outer Catch then drops the whole file with a message.
                        tempfield = tl(TagColumn)
                        ' Without an alias column the tag also serves as the alias.
                        If AliasColumn > -1 Then
                            tempOPCAddr = tl(AliasColumn)
                        Else
                            tempOPCAddr = tempfield
                        End If

                        ' One empty tag aborts the whole import, and rows parsed before it are
                        ' discarded because newtags is never handed over.
                        If tempfield = "" Then
                            System.Windows.MessageBox.Show("Must Enter Valid Tag Name", "Tag Name and Parmeter Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                            Try
                                sr.Close()
                            Catch
                            End Try
                            Return
                        End If
                        If ConfigurationType = ConfigType.Options AndAlso tempOPCAddr = "" Then
                            System.Windows.MessageBox.Show("Must Enter Valid Topic Name", "Topic Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                            Try
                                sr.Close()
                            Catch
                            End Try
                            Return
                        End If

                        ' The argument order depends on the configuration. Tags passes the key
                        ' first with the tag in the array, Options passes tag then topic, and the
                        ' others pass the tag first with the alias in the array.
                        Dim tagas(0) As String
                        If ConfigurationType = ConfigType.Tags Then
                            tagas(0) = tempfield
                            Dim NewTagLogItem As New TagLoggingParameter(tempOPCAddr, "", 0, tagas)
                            newtags.Add(NewTagLogItem)
                        ElseIf ConfigurationType = ConfigType.Options Then
                            Dim NewTagLogItem As New TagLoggingParameter(tempfield, tempOPCAddr)
                            newtags.Add(NewTagLogItem)
                        Else
                            tagas(0) = tempOPCAddr
                            Dim NewTagLogItem As New TagLoggingParameter(tempfield, "", 0, tagas)
                            newtags.Add(NewTagLogItem)
                        End If
                    End If
                Loop

                sr.Close()
                ' All rows go to one control in one call. Drivers uses Tags_To_Publish, and any
                ' configuration not listed falls through to DataChangeTagsWithAlias.
                If newtags.Count > 0 Then
                    If ConfigurationType = ConfigType.Tags Then
                        m_controls("Value_KeysAndTags").AddDBLoggingTags(newtags.ToArray(GetType(TagLoggingParameter)))
                    ElseIf ConfigurationType = ConfigType.Drivers Then
                        m_controls("Tags_To_Publish").AddDBLoggingTags(newtags.ToArray(GetType(TagLoggingParameter)))
                    ElseIf ConfigurationType = ConfigType.Options Then
                        m_controls("MQTTBrokerTopicAliases").AddDBLoggingTags(newtags.ToArray(GetType(TagLoggingParameter)))
                    Else
                        m_controls("DataChangeTagsWithAlias").AddDBLoggingTags(newtags.ToArray(GetType(TagLoggingParameter)))
                    End If

                End If


            Catch ex As Exception
                ' sr is Nothing when opening the file failed, so Close throws; the empty inner
                ' Catch absorbs that, and the message still appears.
                Try
                    sr.Close()
                Catch
                End Try
                System.Windows.MessageBox.Show("One or more of the Tags did Not import properly", "CSV Import Aborted", MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Sender is late-bound: GetProp supplies the value to write, while Sender.Prop supplies the
    ''' input type that picks the writer.
    ''' </summary>
    Private Sub CSVExportDBTags(Sender As Object, e As RoutedEventArgs)
        Dim p As ClassProperty
        Dim fileexportname As String

        p = Sender.GetProp()

        Dim SaveFile As New Microsoft.Win32.SaveFileDialog()

        SaveFile.FileName = ""
        SaveFile.Filter = "CSV Files | *.csv"
        SaveFile.FileName = ""
        ' ShowDialog returns a nullable Boolean whose Value is True only when the user confirmed
        ' the dialog.
        If SaveFile.ShowDialog().Value Then
            If SaveFile.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            Else
                fileexportname = SaveFile.FileName



                ' Only these two input types export anything; for any other type the dialog closes
                ' and no file is written.
                If Sender.Prop.PropInputType = ClassProperty.ePropInputType.CSVImportDBFields Then
                    CSVExportDBFields(fileexportname, CType(p.PropValue, Object()))
                End If
                If Sender.Prop.PropInputType = ClassProperty.ePropInputType.DataChangeTags Then

                    CSVExportDataChangeTags(fileexportname, p.PropValue)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' PropValue(1) holds the field count n, followed by blocks of n entries: field names from
    ''' index 2, tag arrays from 2+n, data types from 2+2n, text lengths from 2+3n and insert-only
    ''' flags from 2+4n. For example, with n 3 the first field reads indices 2, 5, 8, 11 and 14.
    ''' </summary>
    Private Sub CSVExportDBFields(FileNameToSave As String, PropValue() As Object)
        If FileNameToSave <> "" Then
            Dim sw As StreamWriter
            Dim defaultheader As String = "Tag,Field Name,Data Type,Text Length,Insert Only"
            Dim newline As String

            Try
                sw = New StreamWriter(FileNameToSave)
                sw.WriteLine(defaultheader)
                Dim numtags As Short = PropValue(1)
                For loop1 = 2 To PropValue(1) + 1
                    newline = ""
                    ' A field's tags are joined with ";x;" into the Tag column without passing
                    ' through FullConvertForExcelForceString, and an empty array leaves that
                    ' column blank.
                    If PropValue(loop1 + numtags).length > 0 Then
                        newline = CType(PropValue(loop1 + numtags)(0), String)
                        For Loop2 = 1 To PropValue(loop1 + numtags).Length - 1
                            newline += ";x;" + PropValue(loop1 + numtags)(Loop2)
                        Next
                    End If
                    newline &= "," & FullConvertForExcelForceString(CType(PropValue(loop1), String))
                    Dim tempdt As String = CType(PropValue(loop1 + (numtags * 2)), String)
                    newline &= "," & FullConvertForExcelForceString(tempdt)
                    newline &= "," & PropValue(loop1 + (numtags * 3)).ToString()
                    ' Insert Only is written as 1 or 0.
                    If CBool(PropValue(loop1 + (numtags * 4))) Then
                        newline &= ",1"
                    Else
                        newline &= ",0"
                    End If
                    sw.WriteLine(newline)

                Next

                sw.Close()

            Catch ex As Exception
                ' As in the import, Close on a writer that was never created throws, and the empty
                ' Catch absorbs it.
                Try
                    sw.Close()
                Catch
                End Try
                Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Fields did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a header whose names the import recognises, then one row per pair. For Tags, each
    ''' entry is a single "key _:_ tag" string; otherwise, entries are flat tag/alias or tag/topic
    ''' pairs.
    ''' </summary>
    Private Sub CSVExportDataChangeTags(FileNameToSave As String, PropValue As Object)
        If FileNameToSave <> "" Then
            Dim sw As StreamWriter
            Dim newline As String

            Try
                Dim defaultheader As String
                Dim doubleentry As Boolean = False
                If ConfigurationType = ConfigType.Tags Then
                    defaultheader = "Key,Tag"
                    doubleentry = True
                ElseIf ConfigurationType = ConfigType.Options Then
                    defaultheader = "Tag,Topic"
                Else
                    defaultheader = "Tag,Alias"
                End If

                sw = New StreamWriter(FileNameToSave)
                sw.WriteLine(defaultheader)
                Dim StringLoop As Integer
                If doubleentry Then
                    For StringLoop = 0 To PropValue.Length - 1
                        ' An entry that does not split into exactly two parts is skipped without a
                        ' message.
                        Dim splitstring() As String = CType(PropValue(StringLoop), String).Split(New String() {" _:_ "}, StringSplitOptions.None)

                        If splitstring.Length = 2 Then
                            newline = FullConvertForExcelForceString(splitstring(0)) & "," & FullConvertForExcelForceString(splitstring(1))
                            sw.WriteLine(newline)
                        End If
                    Next
                Else
                    ' An odd-length array makes the last StringLoop + 1 out of range. The Catch
                    ' then shows the message, and rows already written stay in the file, because
                    ' Close flushes them.
                    For StringLoop = 0 To PropValue.Length - 1 Step 2
                        newline = FullConvertForExcelForceString(CType(PropValue(StringLoop), String)) &
                            "," & FullConvertForExcelForceString(CType(PropValue(StringLoop + 1), String))
                        sw.WriteLine(newline)
                    Next
                End If
                sw.Close()
            Catch ex As Exception
                Try
                    sw.Close()
                Catch
                End Try
                Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Tags did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub


End Class
