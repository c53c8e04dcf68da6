' A modal WPF dialog for editing a calculation expression held in RichTextBoxCalc. Menu handlers
' insert operator and function templates at the caret, and the two tag-browse handlers insert a
' chosen tag wrapped in square brackets. ButtonOK_Click checks the text before closing: it renames
' each bracketed tag with CleanTagChar, registers the names as Bestcode MathParser variables set
' to 0, and evaluates the rewritten expression, so anything the parser rejects is reported and the
' dialog stays open. The function menu is built in code during Loaded from the WithEvents MenuItem
' fields. Tag browsers are cached in ColTagBrowseCalc under a key formed from
' FENREVELEngineNetworkNode and FENREVELEngineRemoteSCADAHost, and those two fields are read at
' the moment a browse starts.
Imports System.Windows
Imports System.Windows.Controls
Imports FENREVELDriverLibrary

''' <summary>
''' The edited expression stays in RichTextBoxCalc. The class itself reports only DialogResult: True
''' when the box is empty or passes the checks in ButtonOK_Click, False on Cancel.
''' </summary>
Public Class FormCalcEdit
    Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Every menu entry is created here in code, not in markup, and WithEvents lets the Handles
    ''' clauses below attach. Adding a function therefore needs four edits: a field, a Click
    ''' handler, an Add call in FormCalcEdit_Loaded and a Header assignment there.
    ''' </summary>
    Friend WithEvents MenuItemInsertTag As New MenuItem
    ''' <summary>
    ''' Not read by the window itself; it is only passed on to each TagBrowser this class creates.
    ''' </summary>
    Friend parentMainWindow As MainWindow
    ''' <summary>
    ''' Math, MenuItem1, Compare, Limit, Logical, Text, Stats, DateFunctions, TagAlias and Json are
    ''' submenu headers with no Click handler of their own. Because Math is a member here, the name
    ''' Math inside this class binds to this MenuItem ahead of System.Math.
    ''' </summary>
    Friend WithEvents Math As New MenuItem
    ''' <summary>
    ''' MenuItem55, MenuItem56, MenuItem61 and MenuItem2 get the header "-" in Loaded and act as
    ''' visual dividers. No Click handler in this class handles them.
    ''' </summary>
    Friend WithEvents MenuItem55 As New MenuItem
    Friend WithEvents MenuItem56 As New MenuItem
    Friend WithEvents MenuItem61 As New MenuItem
    Friend WithEvents MenuItem1 As New MenuItem
    Friend WithEvents Compare As New MenuItem
    Friend WithEvents MenuItemAdd As New MenuItem
    Friend WithEvents MenuItemSubtract As New MenuItem
    Friend WithEvents MenuItemMutiply As New MenuItem
    Friend WithEvents MenuItemDivide As New MenuItem
    Friend WithEvents MenuItemPower As New MenuItem
    Friend WithEvents MenuItemIntegralPower As New MenuItem
    Friend WithEvents MenuItemSqareRoot As New MenuItem
    Friend WithEvents MenuItemSquare As New MenuItem
    Friend WithEvents MenuItemEXP As New MenuItem
    Friend WithEvents MenuItemLN As New MenuItem
    Friend WithEvents MenuItemLOG As New MenuItem
    Friend WithEvents MenuItemSIN As New MenuItem
    Friend WithEvents MenuItemCOS As New MenuItem
    Friend WithEvents MenuItemTAN As New MenuItem
    Friend WithEvents MenuItemSINH As New MenuItem
    Friend WithEvents MenuItemCOSH As New MenuItem
    Friend WithEvents MenuItemATAN As New MenuItem
    Friend WithEvents MenuItemCOTAN As New MenuItem
    Friend WithEvents MenuItemGreater As New MenuItem
    Friend WithEvents MenuItemLess As New MenuItem
    Friend WithEvents MenuItemEqual As New MenuItem
    Friend WithEvents MenuItemNotEqual As New MenuItem
    Friend WithEvents MenuItemGreaterEqual As New MenuItem
    Friend WithEvents MenuItemLessEqual As New MenuItem
    Friend WithEvents Limit As New MenuItem
    Friend WithEvents MenuItemMinimum As New MenuItem
    Friend WithEvents MenuItemMaximum As New MenuItem
    Friend WithEvents MenuItemTruncate As New MenuItem
    Friend WithEvents MenuItemCeiling As New MenuItem
    Friend WithEvents MenuItemFloor As New MenuItem
    Friend WithEvents Logical As New MenuItem
    Friend WithEvents MenuItemIF As New MenuItem
    Friend WithEvents MenuItemAND As New MenuItem
    Friend WithEvents MenuItemOR As New MenuItem
    Friend WithEvents MenuItemNOT As New MenuItem
    Friend WithEvents Text As New MenuItem
    Friend WithEvents MenuItemString As New MenuItem
    Friend WithEvents MenuItemSubString As New MenuItem
    Friend WithEvents MenuItemStringLength As New MenuItem
    Friend WithEvents MenuItemConcatanate As New MenuItem
    Friend WithEvents MenuItemAbsolute As New MenuItem
    Friend WithEvents MenuItemSum As New MenuItem
    Friend WithEvents MenuItemSign As New MenuItem
    Friend WithEvents MenuItemModulo As New MenuItem
    Friend WithEvents MenuItemIntDivide As New MenuItem
    Friend WithEvents MenuItemNegate As New MenuItem
    Friend WithEvents MenuItemLOGN As New MenuItem
    Friend WithEvents MenuItem2 As New MenuItem
    Friend WithEvents MenuItemBCDtoInteger As New MenuItem
    Friend WithEvents MenuItemASCIIToInt As New MenuItem
    Friend WithEvents MenuItemIntToASCII As New MenuItem
    Friend WithEvents MenuItemASIN As New MenuItem
    Friend WithEvents MenuItemFormatNumber As New MenuItem
    Friend WithEvents MenuItemBitwiseAnd As New MenuItem
    Friend WithEvents MenuItemBitShiftLeft As New MenuItem
    Friend WithEvents MenuItemBitShiftRight As New MenuItem
    Friend WithEvents Stats As New MenuItem
    Friend WithEvents MenuItemMovingAverage As New MenuItem
    Friend WithEvents MenuItemMovingSum As New MenuItem
    Friend WithEvents MenuItemHighByte As New MenuItem
    Friend WithEvents MenuItemLowByte As New MenuItem
    Friend WithEvents MenuItemHighWord As New MenuItem
    Friend WithEvents MenuItemLowWord As New MenuItem
    Friend WithEvents MenuItemMovingMin As New MenuItem
    Friend WithEvents MenuItemMovingMax As New MenuItem
    Friend WithEvents MenuItemIntegerToBCD As New MenuItem
    Friend WithEvents MenuItemHEXtoInteger As New MenuItem
    Friend WithEvents MenuItemIntegertoHEX As New MenuItem
    Friend WithEvents DateFunctions As New MenuItem
    Friend WithEvents MenuItemUNIXToDate As New MenuItem
    Friend WithEvents MenuItemDTLToString As New MenuItem
    Friend WithEvents MenuItemStringToTicks As New MenuItem
    Friend WithEvents MenuItemContains As New MenuItem
    Friend WithEvents MenuItemStartWith As New MenuItem
    Friend WithEvents MenuItemEndsWith As New MenuItem
    Friend WithEvents MenuItemIndexOf As New MenuItem
    Friend WithEvents MenuItem5 As New MenuItem
    Friend WithEvents MenuItemReplace As New MenuItem
    Friend WithEvents MenuItemBitCompare As New MenuItem
    Friend WithEvents TagAlias As New MenuItem
    Friend WithEvents MenuItemParentGroup As New MenuItem
    Friend WithEvents MenuItemParentGroups As New MenuItem
    Friend WithEvents Json As New MenuItem
    Friend WithEvents MenuItemJsonValidate As New MenuItem
    Friend WithEvents MenuItemJsonQuery As New MenuItem
    Friend WithEvents MenuItemJsonLenght As New MenuItem
    Friend WithEvents MenuItemJsonReplace As New MenuItem
    Friend WithEvents MenuItemJsonAppend As New MenuItem
    Friend WithEvents MenuItemJsonSet As New MenuItem
    Friend WithEvents MenuItemJsonRemove As New MenuItem

    ''' <summary>
    ''' Validates the expression before accepting it. It copies the text while replacing each
    ''' bracketed tag with a cleaned name, collects the distinct tags, and lets the parser evaluate
    ''' the result with every tag variable set to 0. On a missing tag or a parse error it shows a
    ''' message and returns without setting DialogResult, so the user can keep editing.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        ' A new parser per click, so no variables from an earlier attempt can make an expression
        ' pass.
        Dim parser As New Bestcode.MathParser.MathParser
        parser.DeleteAllVars()

        ' strVar holds the raw tag texts used to spot duplicates. ColTags holds the matching
        ' cleaned, upper-cased variable names at the same index. Both start with zero elements and
        ' grow by one slot per new tag.
        Dim strVar(-1) As String
        Dim ColTags(-1) As String

        If parser Is Nothing Then parser = New Bestcode.MathParser.MathParser

        ' TextRange.Text joins paragraphs with CR LF, so an expression typed over several lines
        ' keeps those line breaks in SourceString and in the expression handed to the parser.
        Dim SourceString As String = New Windows.Documents.TextRange(RichTextBoxCalc.Document.ContentStart, RichTextBoxCalc.Document.ContentEnd).Text
        ' Only an empty box (no text before the closing line break the document always ends with)
        ' is accepted without the tag and parse checks. Setting DialogResult closes the dialog.
        If SourceString.TrimEnd(ControlChars.Cr, ControlChars.Lf) = "" Then DialogResult = True : Return

        Dim iCount As Integer
        Dim StringSet As String
        Dim StringSetScaled As String
        Dim Added As Boolean

        Dim ArrayStringSet() As String = SourceString.Split("[")
        Dim ResultString As String
        Dim TagString As New System.Text.StringBuilder
        Dim VarString As New System.Text.StringBuilder
        Dim ScaledString As New System.Text.StringBuilder

        ' CharLevel is the current bracket depth: 0 outside any tag, 1 or more inside one. A tag
        ' ends only when a ']' brings the depth back to 0.
        Dim CharLevel As Integer = 0
        Dim ArrayStringChar() As Char
        Dim iSC As Integer
        Dim FoundTag As Boolean = False

        ' Worked example: for "[Tank 1.Level] * 2", ResultString becomes "Tank_1_Level * 2",
        ' strVar gets "Tank 1.Level" and ColTags gets "TANK_1_LEVEL". The variable names are
        ' upper-cased, while the expression keeps the case as typed.
        ArrayStringChar = SourceString.ToCharArray
        For iSC = 0 To ArrayStringChar.GetLength(0) - 1
            ' At depth 0, every character except '[' is copied unchanged, including quotes,
            ' operators, line breaks and a stray ']'. The opening '[' itself is dropped from the
            ' rewritten expression.
            If CharLevel = 0 Then
                If ArrayStringChar(iSC) = "[" Then
                    CharLevel = CharLevel + 1
                Else
                    TagString.Append(ArrayStringChar(iSC))
                End If
            Else
                ' A '[' inside a tag only raises the depth. Because it is not ']', it then falls
                ' to the Else branch below and is stored as '_' in the cleaned strings and as '['
                ' in the raw text.
                If ArrayStringChar(iSC) = "[" Then
                    CharLevel = CharLevel + 1
                End If
                ' For a nested tag such as "[A[1]]", the inner ']' lowers the depth from 2 to 1
                ' and is kept as '_'. The outer ']' closes the tag, giving the raw text "A[1]" and
                ' the cleaned name "A_1_".
                If ArrayStringChar(iSC) = "]" Then
                    CharLevel = CharLevel - 1
                    ' On close, the raw and cleaned texts of this tag are taken out and both
                    ' builders are emptied, ready for the next tag.
                    If CharLevel = 0 Then
                        FoundTag = True
                        Added = False
                        StringSet = VarString.ToString
                        VarString.Remove(0, VarString.Length)
                        StringSetScaled = ScaledString.ToString
                        ScaledString.Remove(0, ScaledString.Length)

                        ' Duplicates are matched on the raw tag text, ignoring case. "[a.b]+[A.B]"
                        ' therefore records one tag, "a.b" with name "A_B", although both
                        ' occurrences stay in the expression as "a_b" and "A_B".
                        If strVar.GetLength(0) > 0 Then
                            For iCount = 0 To strVar.GetLength(0) - 1 'See if already added
                                If StringSet.ToUpper = (strVar(iCount)).ToUpper Then
                                    Added = True 'Already added
                                End If
                            Next
                        End If

                        If Added = False Then
                            ' ReDim Preserve with the old length n as upper bound gives n+1
                            ' elements. The next line fills the new last index n.
                            ReDim Preserve strVar(strVar.GetLength(0))
                            strVar(strVar.GetLength(0) - 1) = StringSet

                            ReDim Preserve ColTags(ColTags.GetLength(0))
                            ' ColTags stays index-aligned with strVar because both are grown only
                            ' together, in this block.
                            ColTags(ColTags.GetLength(0) - 1) = StringSetScaled.ToUpper
                        End If
                    Else
                        ' The closing ']' of a nested pair is still part of the tag, so it is
                        ' appended like any other tag character.
                        TagString.Append(CleanTagChar(ArrayStringChar(iSC)))
                        ScaledString.Append(CleanTagChar(ArrayStringChar(iSC)))
                        VarString.Append(ArrayStringChar(iSC))
                    End If
                Else
                    ' Ordinary tag characters: the cleaned form goes into the expression and the
                    ' variable name, and the raw form goes into the text used for duplicate
                    ' checks.
                    TagString.Append(CleanTagChar(ArrayStringChar(iSC)))
                    ScaledString.Append(CleanTagChar(ArrayStringChar(iSC)))
                    VarString.Append(ArrayStringChar(iSC))
                End If
            End If
        Next

        ' ResultString is the expression with every completed tag replaced by its cleaned name and
        ' the brackets removed.
        ResultString = TagString.ToString
        ' FoundTag is set only when a ']' brings the depth back to 0. Text holding only an
        ' unclosed "[Tank.Level", or no brackets at all, is rejected here.
        If Not FoundTag Then
            ResultString = SourceString
            Xceed.Wpf.Toolkit.MessageBox.Show("Calculation must contain at least one Tag", "No Tag Found", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If


        ' Clears the variable list again before registering this expression's tag names.
        parser.DeleteAllVars()

        ' Each distinct tag becomes a parser variable with value 0. Evaluation here only tests
        ' that the expression parses and computes with placeholder values; its result is not kept.
        For Each StringSetScaled In ColTags
            parser.CreateVar(StringSetScaled, 0, Nothing)
        Next
        parser.Expression = ResultString

        Try
            ' Any exception from Evaluate is shown together with the rewritten expression, so the
            ' message shows cleaned tag names rather than the bracketed text the user typed.
            parser.Evaluate()
        Catch EX As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show("Expression: " & ResultString & vbNewLine & "Error: " & EX.Message, "Invalid Calculation", MessageBoxButton.OK)
            Return
        End Try

        ' Setting DialogResult is valid only while the window was opened with ShowDialog.
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Opens a tag browser and, on OK, inserts the chosen tag at the caret. It does the same steps
    ''' as ButtonBrowseTag_Click and is reached from the "Insert Tag" menu entry.
    ''' </summary>
    Private Sub MenuItemAddTag_Click(sender As Object, e As EventArgs) Handles MenuItemInsertTag.Click
        Dim TagBrowserCalcElement As TagBrowser
        ' The cache key joins node and host with "_+_". For example, node "N1" with no host gives
        ' "N1_+_", so each node and host pair gets its own browser.
        Dim ColKey As String = FENREVELEngineNetworkNode & "_+_" & FENREVELEngineRemoteSCADAHost
        ' A cached browser is reused with whatever state it kept from its last use, including its
        ' current selections.
        If ColTagBrowseCalc.Contains(ColKey) Then
            TagBrowserCalcElement = DirectCast(ColTagBrowseCalc(ColKey), TagBrowser)
        Else
            TagBrowserCalcElement = New TagBrowser
            TagBrowserCalcElement.Init()
            TagBrowserCalcElement.parentMainWindow = Me.parentMainWindow
            TagBrowserCalcElement.EnableAddMultipleTags(False, False)
            TagBrowserCalcElement.FENREVELEngineNetworkNode = FENREVELEngineNetworkNode
            TagBrowserCalcElement.FENREVELEngineRemoteSCADAHost = FENREVELEngineRemoteSCADAHost
            ' Only when the freshly initialised browser shows no node is the node preselected, and
            ' the remote host after it only when one is set. The host is selected after the node.
            If TagBrowserCalcElement.ComboBoxNetworkNodes.Text = "" Then
                TagBrowserCalcElement.ComboBoxNetworkNodes.Text = FENREVELEngineNetworkNode
                TagBrowserCalcElement.SelectNetworkNode()
                If FENREVELEngineRemoteSCADAHost <> "" Then
                    TagBrowserCalcElement.ComboBoxRemoteSCADANodes.Text = FENREVELEngineRemoteSCADAHost
                    TagBrowserCalcElement.SelectRemoteSCADANode()
                End If
            End If
            ' Stored only after setup, so every cached browser has already been initialised and
            ' given its node and host.
            ColTagBrowseCalc.Add(ColKey, TagBrowserCalcElement)
        End If

        ' Done and OKSelected are reset before every showing, so a result from a previous browse
        ' cannot be mistaken for this one.
        TagBrowserCalcElement.Done = False
        TagBrowserCalcElement.OKSelected = False
        TagBrowserCalcElement.ShowDialog()

        ' Continues only once the browser has set Done. The check repeats every 100 ms on the
        ' calling thread.
        Do Until TagBrowserCalcElement.Done
            System.Threading.Thread.Sleep(100)
        Loop
        If TagBrowserCalcElement.OKSelected Then
            ' The tag text is wrapped in square brackets because ButtonOK_Click treats only
            ' bracketed text as a tag.
            RichTextBoxCalc.CaretPosition.InsertTextInRun("[" & TagBrowserCalcElement.TextBoxTag.Text & "]")
        End If
    End Sub

    ''' <summary>
    ''' Operator entries insert a bare symbol at the caret, with no spaces, leaving the operands to
    ''' the user.
    ''' </summary>
    Private Sub MenuItemAdd_Click(sender As Object, e As EventArgs) Handles MenuItemAdd.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("+")
    End Sub

    Private Sub MenuItemSubtract_Click(sender As Object, e As EventArgs) Handles MenuItemSubtract.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("-")
    End Sub
    Private Sub MenuItemMutiply_Click(sender As Object, e As EventArgs) Handles MenuItemMutiply.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("*")
    End Sub

    Private Sub MenuItemDivide_Click(sender As Object, e As EventArgs) Handles MenuItemDivide.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("/")
    End Sub

    Private Sub MenuItemAbsolute_Click(sender As Object, e As EventArgs) Handles MenuItemAbsolute.Click
        ' Function entries insert the function name with empty argument slots. The number of
        ' commas gives the number of arguments expected, one more than the commas.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("ABS()")
    End Sub
    Private Sub MenuItemSum_Click(sender As Object, e As EventArgs) Handles MenuItemSum.Click
        ' Five commas leave six empty argument slots. The user fills them or deletes the unused
        ' ones.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SUM(,,,,,)")
    End Sub
    Private Sub MenuItemSign_Click(sender As Object, e As EventArgs) Handles MenuItemSign.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SIGN()")
    End Sub

    Private Sub MenuItemPower_Click(sender As Object, e As EventArgs) Handles MenuItemPower.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("^")
    End Sub

    Private Sub MenuItemIntegralPower_Click(sender As Object, e As EventArgs) Handles MenuItemIntegralPower.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("INTPOW(,)")
    End Sub

    Private Sub MenuItemSqareRoot_Click(sender As Object, e As EventArgs) Handles MenuItemSqareRoot.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SQRT()")
    End Sub

    Private Sub MenuItemSquare_Click(sender As Object, e As EventArgs) Handles MenuItemSquare.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SQR()")
    End Sub

    Private Sub MenuItemEXP_Click(sender As Object, e As EventArgs) Handles MenuItemEXP.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("EXP()")
    End Sub

    Private Sub MenuItemLN_Click(sender As Object, e As EventArgs) Handles MenuItemLN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("LN()")
    End Sub

    Private Sub MenuItemLOG_Click(sender As Object, e As EventArgs) Handles MenuItemLOG.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("LOG()")
    End Sub
    Private Sub MenuItemLOGN_Click(sender As Object, e As EventArgs) Handles MenuItemLOGN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("LOGN(,)")
    End Sub

    Private Sub MenuItemSIN_Click(sender As Object, e As EventArgs) Handles MenuItemSIN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SIN()")
    End Sub

    Private Sub MenuItemCOS_Click(sender As Object, e As EventArgs) Handles MenuItemCOS.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("COS()")
    End Sub

    Private Sub MenuItemTAN_Click(sender As Object, e As EventArgs) Handles MenuItemTAN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("TAN()")
    End Sub

    Private Sub MenuItemSINH_Click(sender As Object, e As EventArgs) Handles MenuItemSINH.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SINH()")
    End Sub

    Private Sub MenuItemCOSH_Click(sender As Object, e As EventArgs) Handles MenuItemCOSH.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("COSH()")
    End Sub

    Private Sub MenuItemATAN_Click(sender As Object, e As EventArgs) Handles MenuItemATAN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("ATAN()")
    End Sub
    Private Sub MenuItemCOTAN_Click(sender As Object, e As EventArgs) Handles MenuItemCOTAN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("COTAN()")
    End Sub
    Private Sub MenuItemGreater_Click(sender As Object, e As EventArgs) Handles MenuItemGreater.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun(">")
    End Sub

    Private Sub MenuItemLess_Click(sender As Object, e As EventArgs) Handles MenuItemLess.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("<")
    End Sub

    Private Sub MenuItemEqual_Click(sender As Object, e As EventArgs) Handles MenuItemEqual.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("=")
    End Sub

    Private Sub MenuItemNotEqual_Click(sender As Object, e As EventArgs) Handles MenuItemNotEqual.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("<>")
    End Sub
    Private Sub MenuItemGreaterEqual_Click(sender As Object, e As EventArgs) Handles MenuItemGreaterEqual.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun(">=")
    End Sub
    Private Sub MenuItemLessEqual_Click(sender As Object, e As EventArgs) Handles MenuItemLessEqual.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("<=")
    End Sub

    Private Sub MenuItemMinimum_Click(sender As Object, e As EventArgs) Handles MenuItemMinimum.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MIN(,)")
    End Sub
    Private Sub MenuItemMaximum_Click(sender As Object, e As EventArgs) Handles MenuItemMaximum.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MAX(,)")
    End Sub
    Private Sub MenuItemTruncate_Click(sender As Object, e As EventArgs) Handles MenuItemTruncate.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("TRUNC()")
    End Sub
    Private Sub MenuItemCeiling_Click(sender As Object, e As EventArgs) Handles MenuItemCeiling.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("CEIL()")
    End Sub
    Private Sub MenuItemFloor_Click(sender As Object, e As EventArgs) Handles MenuItemFloor.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("FLOOR()")
    End Sub

    Private Sub MenuItemIF_Click(sender As Object, e As EventArgs) Handles MenuItemIF.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("IF(,,)")
    End Sub
    Private Sub MenuItemAND_Click(sender As Object, e As EventArgs) Handles MenuItemAND.Click
        ' The same "&" text is also inserted by the Concatenate entry under Text.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("&")
    End Sub

    Private Sub MenuItemOR_Click(sender As Object, e As EventArgs) Handles MenuItemOR.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("|")
    End Sub

    Private Sub MenuItemNOT_Click(sender As Object, e As EventArgs) Handles MenuItemNOT.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("!")
    End Sub

    Private Sub MenuItemString_Click(sender As Object, e As EventArgs) Handles MenuItemString.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("STR()")
    End Sub
    Private Sub MenuItemSubString_Click(sender As Object, e As EventArgs) Handles MenuItemSubString.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("SUBSTR(,,)")
    End Sub
    Private Sub MenuItemStringLength_Click(sender As Object, e As EventArgs) Handles MenuItemStringLength.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("STRLEN()")
    End Sub
    Private Sub MenuItemConcatanate_Click(sender As Object, e As EventArgs) Handles MenuItemConcatanate.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("&")
    End Sub
    Private Sub MenuItemModulo_Click(sender As Object, e As EventArgs) Handles MenuItemModulo.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MOD(,)")
    End Sub

    Private Sub MenuItemIntDivide_Click(sender As Object, e As EventArgs) Handles MenuItemIntDivide.Click
        ' "%" is the text inserted for the entry headed "Integer Divide", and MOD(,) is the one
        ' for "Modulo".
        RichTextBoxCalc.CaretPosition.InsertTextInRun("%")
    End Sub

    Private Sub MenuItemNegate_Click(sender As Object, e As EventArgs) Handles MenuItemNegate.Click
        ' Negate inserts the same "-" as Subtract; only the menu header differs.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("-")
    End Sub

    Private Sub MenuItemBitCompare_Click(sender As Object, e As EventArgs) Handles MenuItemBitCompare.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("BITC(,)")
    End Sub

    Private Sub MenuItemBCDtoInteger_Click(sender As Object, e As EventArgs) Handles MenuItemBCDtoInteger.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("BCDINT()")
    End Sub

    Private Sub MenuItemHEXtoInteger_Click(sender As Object, e As EventArgs) Handles MenuItemHEXtoInteger.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("HEXINT()")
    End Sub

    Private Sub MenuItemIntegertoHEX_Click(sender As Object, e As EventArgs) Handles MenuItemIntegertoHEX.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("INTHEX()")
    End Sub

    Private Sub MenuItemASCIIToInt_Click(sender As Object, e As EventArgs) Handles MenuItemASCIIToInt.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("ASCTOINT()")
    End Sub

    Private Sub MenuItemIntToASCII_Click(sender As Object, e As EventArgs) Handles MenuItemIntToASCII.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("INTTOASC()")
    End Sub

    Private Sub MenuItemASIN_Click(sender As Object, e As EventArgs) Handles MenuItemASIN.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("ASIN()")
    End Sub

    Private Sub MenuItemFormatNumber_Click(sender As Object, e As EventArgs) Handles MenuItemFormatNumber.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("STRFORMAT(,)")
    End Sub

    Private Sub MenuItemBitwiseAnd_Click(sender As Object, e As EventArgs) Handles MenuItemBitwiseAnd.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("BITWISEAND(,)")
    End Sub

    Private Sub MenuItemBitShiftLeft_Click(sender As Object, e As EventArgs) Handles MenuItemBitShiftLeft.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("BITSHIFTLEFT(,)")
    End Sub

    Private Sub MenuItemBitShiftRight_Click(sender As Object, e As EventArgs) Handles MenuItemBitShiftRight.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("BITSHIFTRIGHT(,)")
    End Sub

    Private Sub MenuItemMovingAverage_Click(sender As Object, e As EventArgs) Handles MenuItemMovingAverage.Click
        ' The placeholder [Tag.Value] is bracketed. If it is left unedited, ButtonOK_Click treats
        ' it as a tag named "Tag.Value", registers the variable TAG_VALUE and evaluates with it.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("AVG([Tag.Value],60)")
        ' LabelInfo shows a usage hint for the last such entry chosen. Nothing in this class hides
        ' it again once it is shown.
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Moving Average (AVG) first argument is Tag only, second is time in seconds as number only."
    End Sub
    Private Sub MenuItemMovingSum_Click(sender As Object, e As EventArgs) Handles MenuItemMovingSum.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MOVSUM([Tag.Value],60)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Moving Sum (MOVSUM) first argument is Tag only, second is time in seconds as number only."
    End Sub

    Private Sub MenuItemHighByte_Click(sender As Object, e As EventArgs) Handles MenuItemHighByte.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("HIGHBYTE([Tag.Value])")
    End Sub
    Private Sub MenuItemLowByte_Click(sender As Object, e As EventArgs) Handles MenuItemLowByte.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("LOWBYTE([Tag.Value])")
    End Sub
    Private Sub MenuItemHighWord_Click(sender As Object, e As EventArgs) Handles MenuItemHighWord.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("HIGHWORD([Tag.Value])")
    End Sub
    Private Sub MenuItemLowWord_Click(sender As Object, e As EventArgs) Handles MenuItemLowWord.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("LOWWORD([Tag.Value])")
    End Sub

    Private Sub MenuItemMovingMin_Click(sender As Object, e As EventArgs) Handles MenuItemMovingMin.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MOVMIN([Tag.Value],60)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Moving Min (MOVMIN) first argument is Tag only, second is time in seconds as number only."
    End Sub
    Private Sub MenuItemMovingMax_Click(sender As Object, e As EventArgs) Handles MenuItemMovingMax.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MOVMAX([Tag.Value],60)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Moving Max (MOVMAX) first argument is Tag only, second is time in seconds as number only."
    End Sub
    Private Sub MenuItemIntegerToBCD_Click(sender As Object, e As EventArgs) Handles MenuItemIntegerToBCD.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("INTBCD()")
    End Sub

    Private Sub MenuItemUNIXToDate_Click(sender As Object, e As EventArgs) Handles MenuItemUNIXToDate.Click
        ' In a VB string literal, "" yields one quote character, so the inserted text carries a
        ' quoted format string as the second argument. Quotes outside brackets are copied
        ' unchanged during validation.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("UNIXTODATETIME([Tag.Value],""MM/dd/yyyy HH:mm:ss"")")
    End Sub

    Private Sub MenuItemDTLToString_Click(sender As Object, e As RoutedEventArgs) Handles MenuItemDTLToString.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("DTLTOSTRING([Tag.Value],""yyyy-MM-dd HH:mm:ss.fff"")")
    End Sub

    Private Sub MenuItemContains_Click(sender As Object, e As EventArgs) Handles MenuItemContains.Click
        ' Inside a tag, a quote character is turned into '_' by CleanTagChar. The quoted example
        ' here sits outside the brackets, so it keeps its quotes.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("CONTAINS([Tag.Value],""String To Check For can also be a Tag"")")
    End Sub
    Private Sub MenuItemStartWith_Click(sender As Object, e As EventArgs) Handles MenuItemStartWith.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("STARTSWITH([Tag.Value],""String To Check For can also be a Tag"")")
    End Sub
    Private Sub MenuItemEndsWith_Click(sender As Object, e As EventArgs) Handles MenuItemEndsWith.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("ENDSWITH([Tag.Value],""String To Check For can also be a Tag"")")
    End Sub
    Private Sub MenuItemIndexOf_Click(sender As Object, e As EventArgs) Handles MenuItemIndexOf.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("INDEXOF([Tag.Value],""String To Check For can also be a Tag"")")
    End Sub

    ''' <summary>
    ''' MenuItem5 is the "Median" entry under Insert Math.
    ''' </summary>
    Private Sub MenuItem5_Click(sender As Object, e As EventArgs) Handles MenuItem5.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("MEDIAN(,,,,,)")
    End Sub

    Private Sub MenuItemReplace_Click(sender As Object, e As EventArgs) Handles MenuItemReplace.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("REPLACE([Tag.Value],""Old String"",""New String"")")
    End Sub
    Private Sub MenuItemStringToTicks_Click(sender As Object, e As RoutedEventArgs) Handles MenuItemStringToTicks.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("STRINGTOTICKS([Tag.Value], ""MM/dd/yyyy HH:mm:ss"")")
    End Sub
    Private Sub MenuItemParentGroup_Click(sender As Object, e As EventArgs) Handles MenuItemParentGroup.Click
        ' The alias tokens are inserted without brackets. Validation copies them into the
        ' expression as they are and registers no variable for them.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("_parentgroup_")
    End Sub

    Private Sub MenuItemParentGroups_Click(sender As Object, e As EventArgs) Handles MenuItemParentGroups.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("_parentgroups_")
    End Sub
    Private Sub MenuItemJsonValidate_Click(sender As Object, e As EventArgs) Handles MenuItemJsonValidate.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONVALIDATE([Tag.Value])")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Validates a JSON structure and returns a boolean if it can be successfully parsed."
    End Sub
    Private Sub MenuItemJsonQuery_Click(sender As Object, e As EventArgs) Handles MenuItemJsonQuery.Click
        ' The words query, replacement, key and value in the JSON templates are unbracketed
        ' placeholders that the user replaces. Validation registers no variable for them.
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONQUERY([Tag.Value], query)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Locate and return one or more elements within a JSON structure using JPath syntax for the query."
    End Sub
    Private Sub MenuItemJsonLength_Click(sender As Object, e As EventArgs) Handles MenuItemJsonLenght.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONLENGTH([Tag.Value], query)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Given a JSON structure and a JPath query that locates an array node, returns the length of the JSON array."
    End Sub
    Private Sub MenuItemJsonReplace_Click(sender As Object, e As EventArgs) Handles MenuItemJsonReplace.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONREPLACE([Tag.Value], query, replacement)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Locate a node within a given JSON structure using a JPath query, and replace the value with a new JSON structure."
    End Sub
    Private Sub MenuItemJsonAppend_Click(sender As Object, e As EventArgs) Handles MenuItemJsonAppend.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONAPPEND([Tag.Value], query, value)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Locate an array node within a JSON structure using a JPath query, and append a new value to the array."
    End Sub
    Private Sub MenuItemJsonSet_Click(sender As Object, e As EventArgs) Handles MenuItemJsonSet.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONSET([Tag.Value], query, key, value)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Add a new node to a JSON structure optionally using a JPath query to select the base, then a key and value to be added to the base node."
    End Sub
    Private Sub MenuItemJsonRemove_Click(sender As Object, e As EventArgs) Handles MenuItemJsonRemove.Click
        RichTextBoxCalc.CaretPosition.InsertTextInRun("JSONREMOVE([Tag.Value], query)")
        LabelInfo.Visibility = Visibility.Visible
        LabelInfo.Content = "Locate and remove a node from a JSON structure using a JPath query to locate the node."
    End Sub
    ''' <summary>
    ''' Identify the node and remote host whose tags the browser lists. They are copied into each
    ''' new TagBrowser and form its cache key; the empty default gives the key "_+_".
    ''' </summary>
    Friend FENREVELEngineNetworkNode As String = ""
    Friend FENREVELEngineRemoteSCADAHost As String = ""
    ''' <summary>
    ''' Maps characters the parser would read as operators, spaces or punctuation to '_', so a tag
    ''' such as "Tank 1.Level" becomes the single name "Tank_1_Level". The same mapping is applied
    ''' to the expression text and to the variable name, which keeps the two in step apart from
    ''' letter case.
    ''' </summary>
    Private Function CleanTagChar(ByVal SourceTagChar As Char) As Char
        If SourceTagChar = "+" Or
            SourceTagChar = "-" Or
            SourceTagChar = " " Or
            SourceTagChar = "." Or
            SourceTagChar = "/" Or
            SourceTagChar = "\" Or
            SourceTagChar = "!" Or
            SourceTagChar = "#" Or
            SourceTagChar = "$" Or
            SourceTagChar = "*" Or
            SourceTagChar = "(" Or
            SourceTagChar = ")" Or
            SourceTagChar = "[" Or
            SourceTagChar = "]" Or
            SourceTagChar = "|" Or
            SourceTagChar = "%" Or
            SourceTagChar = "^" Or
            SourceTagChar = "!" Or
            SourceTagChar = Chr(34) Or
            SourceTagChar = "&" Then
            ' Any listed character gives '_', so tags differing only in those characters, such as
            ' "A.B" and "A B", end up with the same name "A_B".
            CleanTagChar = "_"
        Else
            CleanTagChar = SourceTagChar
        End If
    End Function

    ''' <summary>
    ''' The button form of the tag browse, with the same caching, reset, wait and bracketed insert
    ''' as MenuItemAddTag_Click. A change to one of these two methods belongs in both.
    ''' </summary>
    Private Sub ButtonBrowseTag_Click(sender As Object, e As RoutedEventArgs) Handles ButtonBrowseTag.Click
        Dim TagBrowserCalcElement As TagBrowser
        Dim ColKey As String = FENREVELEngineNetworkNode & "_+_" & FENREVELEngineRemoteSCADAHost
        If ColTagBrowseCalc.Contains(ColKey) Then
            TagBrowserCalcElement = DirectCast(ColTagBrowseCalc(ColKey), TagBrowser)
        Else
            TagBrowserCalcElement = New TagBrowser
            TagBrowserCalcElement.Init()
            TagBrowserCalcElement.parentMainWindow = Me.parentMainWindow
            TagBrowserCalcElement.EnableAddMultipleTags(False, False)
            TagBrowserCalcElement.FENREVELEngineNetworkNode = FENREVELEngineNetworkNode
            TagBrowserCalcElement.FENREVELEngineRemoteSCADAHost = FENREVELEngineRemoteSCADAHost
            If TagBrowserCalcElement.ComboBoxNetworkNodes.Text = "" Then
                TagBrowserCalcElement.ComboBoxNetworkNodes.Text = FENREVELEngineNetworkNode
                TagBrowserCalcElement.SelectNetworkNode()
                If FENREVELEngineRemoteSCADAHost <> "" Then
                    TagBrowserCalcElement.ComboBoxRemoteSCADANodes.Text = FENREVELEngineRemoteSCADAHost
                    TagBrowserCalcElement.SelectRemoteSCADANode()
                End If
            End If
            ColTagBrowseCalc.Add(ColKey, TagBrowserCalcElement)
        End If

        TagBrowserCalcElement.Done = False
        TagBrowserCalcElement.OKSelected = False
        TagBrowserCalcElement.ShowDialog()

        Do Until TagBrowserCalcElement.Done
            System.Threading.Thread.Sleep(100)
        Loop
        If TagBrowserCalcElement.OKSelected Then
            RichTextBoxCalc.CaretPosition.InsertTextInRun("[" & TagBrowserCalcElement.TextBoxTag.Text & "]")
        End If
    End Sub

    ''' <summary>
    ''' Opens the function menu beside the text box, to its left, without a right-click. The menu
    ''' content was built once in FormCalcEdit_Loaded.
    ''' </summary>
    Private Sub ButtonInsertFunction_Click(sender As Object, e As RoutedEventArgs) Handles ButtonInsertFunction.Click
        ContextMenuFunctions.PlacementTarget = RichTextBoxCalc
        ContextMenuFunctions.Placement = Primitives.PlacementMode.Left
        ContextMenuFunctions.HorizontalOffset = 0
        ContextMenuFunctions.VerticalOffset = 0
        ContextMenuFunctions.IsOpen = True
    End Sub

    ''' <summary>
    ''' Reports False to the caller and closes without validating, leaving the text in the box as it
    ''' was.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Builds the whole function menu tree from the WithEvents fields. The order of the Add calls
    ''' is the order shown to the user. The headers are assigned here too, so an entry added without
    ''' a Header appears blank.
    ''' </summary>
    Private Sub FormCalcEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        RichTextBoxCalc.TabIndex = 0
        ' Eleven top-level entries: Insert Tag first, then the submenus in the order listed.
        With ContextMenuFunctions.Items
            .Add(MenuItemInsertTag)
            .Add(Math)
            .Add(MenuItem1)
            .Add(Compare)
            .Add(Limit)
            .Add(Logical)
            .Add(Text)
            .Add(Stats)
            .Add(DateFunctions)
            .Add(TagAlias)
            .Add(Json)
        End With
        ' Insert Tag is a leaf entry and is handled by MenuItemAddTag_Click.
        MenuItemInsertTag.Header = "Insert Tag"
        With Math.Items
            .Add(MenuItemAdd)
            .Add(MenuItemSubtract)
            .Add(MenuItemMutiply)
            .Add(MenuItemDivide)
            .Add(MenuItemIntDivide)
            .Add(MenuItemModulo)
            .Add(MenuItemNegate)
            ' The divider entries sit between groups of related functions inside Insert Math.
            .Add(MenuItem55)
            .Add(MenuItemAbsolute)
            .Add(MenuItemSum)
            .Add(MenuItemSign)
            .Add(MenuItem5)
            .Add(MenuItem61)
            .Add(MenuItemPower)
            .Add(MenuItemIntegralPower)
            .Add(MenuItemSqareRoot)
            .Add(MenuItemSquare)
            .Add(MenuItem56)
            .Add(MenuItemEXP)
            .Add(MenuItemLN)
            .Add(MenuItemLOG)
            .Add(MenuItemLOGN)
            .Add(MenuItem2)
            .Add(MenuItemBCDtoInteger)
            .Add(MenuItemIntegerToBCD)
            .Add(MenuItemHEXtoInteger)
            .Add(MenuItemIntegertoHEX)
        End With
        Math.Header = "Insert Math"
        MenuItemAdd.Header = "Add"
        MenuItemSubtract.Header = "Subtract"
        MenuItemMutiply.Header = "Multiply"
        MenuItemDivide.Header = "Divide"
        MenuItemIntDivide.Header = "Integer Divide"
        MenuItemModulo.Header = "Modulo"
        MenuItemNegate.Header = "Negate"
        ' A header of "-" makes an ordinary MenuItem display a dash as a divider. It is still
        ' clickable but has no handler.
        MenuItem55.Header = "-"
        MenuItemAbsolute.Header = "Absolute"
        MenuItemSum.Header = "Sum"
        MenuItemSign.Header = "Sign"
        MenuItem5.Header = "Median"
        MenuItem61.Header = "-"
        MenuItemPower.Header = "Power"
        MenuItemIntegralPower.Header = "Integral Power"
        MenuItemSqareRoot.Header = "Square Root"
        MenuItemSquare.Header = "Square"
        MenuItem56.Header = "-"
        MenuItemEXP.Header = "EXP"
        MenuItemLN.Header = "LN"
        MenuItemLOG.Header = "LOG"
        MenuItemLOGN.Header = "LOGN"
        MenuItem2.Header = "-"
        MenuItemBCDtoInteger.Header = "BCD to Integer"
        MenuItemIntegerToBCD.Header = "Integer to BCD"
        MenuItemHEXtoInteger.Header = "HEX to Integer"
        MenuItemIntegertoHEX.Header = "Integer to HEX"

        ' MenuItem1 is the "Insert Trig" submenu.
        With MenuItem1.Items
            .Add(MenuItemSIN)
            .Add(MenuItemCOS)
            .Add(MenuItemTAN)
            .Add(MenuItemSINH)
            .Add(MenuItemCOSH)
            .Add(MenuItemATAN)
            .Add(MenuItemASIN)
            .Add(MenuItemCOTAN)
        End With
        MenuItem1.Header = "Insert Trig"
        MenuItemSIN.Header = "SIN"
        MenuItemCOS.Header = "COS"
        MenuItemTAN.Header = "TAN"
        MenuItemSINH.Header = "SINH"
        MenuItemCOSH.Header = "COSH"
        MenuItemATAN.Header = "ATAN"
        MenuItemASIN.Header = "ASIN"
        MenuItemCOTAN.Header = "COTAN"

        ' Insert Compare holds the relational operators and also the bit and byte/word functions.
        With Compare.Items
            .Add(MenuItemGreater)
            .Add(MenuItemLess)
            .Add(MenuItemEqual)
            .Add(MenuItemNotEqual)
            .Add(MenuItemGreaterEqual)
            .Add(MenuItemLessEqual)
            .Add(MenuItemBitCompare)
            .Add(MenuItemBitwiseAnd)
            .Add(MenuItemBitShiftLeft)
            .Add(MenuItemBitShiftRight)
            .Add(MenuItemHighByte)
            .Add(MenuItemLowByte)
            .Add(MenuItemHighWord)
            .Add(MenuItemLowWord)
        End With
        Compare.Header = "Insert Compare"
        MenuItemGreater.Header = ">"
        MenuItemLess.Header = "<"
        MenuItemEqual.Header = "="
        MenuItemNotEqual.Header = "<>"
        MenuItemGreaterEqual.Header = ">="
        MenuItemLessEqual.Header = "<="
        MenuItemBitCompare.Header = "Bit Compare"
        MenuItemBitwiseAnd.Header = "Bitwise And"
        MenuItemBitShiftLeft.Header = "Bit Shift Left"
        MenuItemBitShiftRight.Header = "Bit Shift Right"
        MenuItemHighByte.Header = "High Byte"
        MenuItemLowByte.Header = "Low Byte"
        MenuItemHighWord.Header = "High Word"
        MenuItemLowWord.Header = "Low Word"

        With Limit.Items
            .Add(MenuItemMinimum)
            .Add(MenuItemMaximum)
            .Add(MenuItemTruncate)
            .Add(MenuItemCeiling)
            .Add(MenuItemFloor)
        End With
        Limit.Header = "Insert Limit"
        MenuItemMinimum.Header = "Minimum"
        MenuItemMaximum.Header = "Maximum"
        MenuItemTruncate.Header = "Truncate"
        MenuItemCeiling.Header = "Ceiling"
        MenuItemFloor.Header = "Floor"

        With Logical.Items
            .Add(MenuItemIF)
            .Add(MenuItemAND)
            .Add(MenuItemOR)
            .Add(MenuItemNOT)
        End With
        Logical.Header = "Insert Logical"
        MenuItemIF.Header = "IF"
        MenuItemAND.Header = "AND"
        MenuItemOR.Header = "OR"
        MenuItemNOT.Header = "NOT"

        With Text.Items
            .Add(MenuItemString)
            .Add(MenuItemFormatNumber)
            .Add(MenuItemSubString)
            .Add(MenuItemStringLength)
            .Add(MenuItemConcatanate)
            .Add(MenuItemASCIIToInt)
            .Add(MenuItemIntToASCII)
            .Add(MenuItemContains)
            .Add(MenuItemStartWith)
            .Add(MenuItemEndsWith)
            .Add(MenuItemIndexOf)
            .Add(MenuItemReplace)
        End With
        Text.Header = "Insert Text"
        MenuItemString.Header = "String"
        MenuItemFormatNumber.Header = "Format Number"
        MenuItemSubString.Header = "Sub String"
        MenuItemStringLength.Header = "String Length"
        MenuItemConcatanate.Header = "Concatenate"
        MenuItemASCIIToInt.Header = "ASCII to Int"
        MenuItemIntToASCII.Header = "Int to ASCII"
        MenuItemContains.Header = "Contains"
        MenuItemStartWith.Header = "Starts With"
        MenuItemEndsWith.Header = "Ends With"
        MenuItemIndexOf.Header = "Index Of"
        MenuItemReplace.Header = "Replace"

        With Stats.Items
            .Add(MenuItemMovingAverage)
            .Add(MenuItemMovingSum)
            .Add(MenuItemMovingMin)
            .Add(MenuItemMovingMax)
        End With
        Stats.Header = "Insert Statistics"
        MenuItemMovingAverage.Header = "Moving Average"
        MenuItemMovingSum.Header = "Moving Sum"
        MenuItemMovingMin.Header = "Moving Min"
        MenuItemMovingMax.Header = "Moving Max"
        With DateFunctions.Items
            .Add(MenuItemUNIXToDate)
            .Add(MenuItemDTLToString)
            .Add(MenuItemStringToTicks)
        End With
        DateFunctions.Header = "Insert Date"
        MenuItemUNIXToDate.Header = "UNIX Time to DateTime"
        MenuItemDTLToString.Header = "Siemens DTL to String"
        MenuItemStringToTicks.Header = "String to Ticks"
        ' Refreshes the top-level items after most submenus are filled. It is done again after the
        ' last two submenus below.
        ContextMenuFunctions.Items.Refresh()

        ' The Tag Alias entries insert the alias tokens handled above, not bracketed tags.
        With TagAlias.Items
            .Add(MenuItemParentGroup)
            .Add(MenuItemParentGroups)
        End With
        TagAlias.Header = "Tag Alias"
        MenuItemParentGroup.Header = "Parent Group"
        MenuItemParentGroups.Header = "Parent Groups"

        ' The JSON entries each also set a LabelInfo hint when clicked.
        With Json.Items
            .Add(MenuItemJsonValidate)
            .Add(MenuItemJsonQuery)
            .Add(MenuItemJsonLenght)
            .Add(MenuItemJsonReplace)
            .Add(MenuItemJsonAppend)
            .Add(MenuItemJsonSet)
            .Add(MenuItemJsonRemove)
        End With
        Json.Header = "Json"
        MenuItemJsonValidate.Header = "Json Validate"
        MenuItemJsonQuery.Header = "Json Query"
        MenuItemJsonLenght.Header = "Json Length"
        MenuItemJsonReplace.Header = "Json Replace"
        MenuItemJsonAppend.Header = "Json Append"
        MenuItemJsonSet.Header = "Json Set"
        MenuItemJsonRemove.Header = "Json Remove"

        ' Final refresh so that the top-level menu reflects the Tag Alias and Json submenus as
        ' well.
        ContextMenuFunctions.Items.Refresh()
    End Sub

End Class
