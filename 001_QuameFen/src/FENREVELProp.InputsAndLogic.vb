' Evaluates rule strings against numbered string inputs and forwards dependency-property changes
' to the FENREVELProp control and the child controls in its template. Shared change callbacks cast
' the source back to the control, cache the new value in a field such as m_Prop, m_Visible or
' m_Logic, and then call the instance method that reads that field, so the field must be set
' first. RunLogic splits m_Logic into rules, and CalculateResult evaluates each rule against the
' Input properties; the result drives the control's Visibility or IsEnabled. UpdateSelectedItem
' also writes Visibility, so whichever of the two runs last decides whether the control shows.
' Label text, label background and the enabled state are pushed down to the child controls.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.TextFormatting
Imports Xceed.Wpf.Toolkit.Core.Converters
Imports System.ComponentModel

Partial Public Class FENREVELProp
    Inherits Control

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '------- Creates the Custom Props ---
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    '------- Creates the Custom Props -- END -
    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

    Public Property Input8() As String
        Get
            ' Input8 through Input41 each wrap the dependency property with the same number and
            ' hold plain strings. CalculateResult reads them late-bound through CallByName, using
            ' "Input" plus an index, so renaming one breaks rule evaluation without a compile
            ' error.
            Return DirectCast(Me.GetValue(Input8_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input8_Property, value)
        End Set
    End Property

    Public Property Input9() As String
        Get
            Return DirectCast(Me.GetValue(Input9_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input9_Property, value)
        End Set
    End Property

    Public Property Input10() As String
        Get
            Return DirectCast(Me.GetValue(Input10_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input10_Property, value)
        End Set
    End Property

    Public Property Input11() As String
        Get
            Return DirectCast(Me.GetValue(Input11_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input11_Property, value)
        End Set
    End Property

    Public Property Input12() As String
        Get
            Return DirectCast(Me.GetValue(Input12_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input12_Property, value)
        End Set
    End Property

    Public Property Input13() As String
        Get
            Return DirectCast(Me.GetValue(Input13_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input13_Property, value)
        End Set
    End Property

    Public Property Input14() As String
        Get
            Return DirectCast(Me.GetValue(Input14_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input14_Property, value)
        End Set
    End Property

    Public Property Input15() As String
        Get
            Return DirectCast(Me.GetValue(Input15_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input15_Property, value)
        End Set
    End Property

    Public Property Input16() As String
        Get
            Return DirectCast(Me.GetValue(Input16_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input16_Property, value)
        End Set
    End Property

    Public Property Input17() As String
        Get
            Return DirectCast(Me.GetValue(Input17_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input17_Property, value)
        End Set
    End Property

    Public Property Input18() As String
        Get
            Return DirectCast(Me.GetValue(Input18_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input18_Property, value)
        End Set
    End Property

    Public Property Input19() As String
        Get
            Return DirectCast(Me.GetValue(Input19_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input19_Property, value)
        End Set
    End Property

    Public Property Input20() As String
        Get
            Return DirectCast(Me.GetValue(Input20_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input20_Property, value)
        End Set
    End Property

    Public Property Input21() As String
        Get
            Return DirectCast(Me.GetValue(Input21_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input21_Property, value)
        End Set
    End Property

    Public Property Input22() As String
        Get
            Return DirectCast(Me.GetValue(Input22_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input22_Property, value)
        End Set
    End Property

    Public Property Input23() As String
        Get
            Return DirectCast(Me.GetValue(Input23_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input23_Property, value)
        End Set
    End Property

    Public Property Input24() As String
        Get
            Return DirectCast(Me.GetValue(Input24_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input24_Property, value)
        End Set
    End Property

    Public Property Input25() As String
        Get
            Return DirectCast(Me.GetValue(Input25_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input25_Property, value)
        End Set
    End Property

    Public Property Input26() As String
        Get
            Return DirectCast(Me.GetValue(Input26_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input26_Property, value)
        End Set
    End Property

    Public Property Input27() As String
        Get
            Return DirectCast(Me.GetValue(Input27_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input27_Property, value)
        End Set
    End Property

    Public Property Input28() As String
        Get
            Return DirectCast(Me.GetValue(Input28_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input28_Property, value)
        End Set
    End Property

    Public Property Input29() As String
        Get
            Return DirectCast(Me.GetValue(Input29_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input29_Property, value)
        End Set
    End Property

    Public Property Input30() As String
        Get
            Return DirectCast(Me.GetValue(Input30_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input30_Property, value)
        End Set
    End Property

    Public Property Input31() As String
        Get
            Return DirectCast(Me.GetValue(Input31_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input31_Property, value)
        End Set
    End Property

    Public Property Input32() As String
        Get
            Return DirectCast(Me.GetValue(Input32_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input32_Property, value)
        End Set
    End Property

    Public Property Input33() As String
        Get
            Return DirectCast(Me.GetValue(Input33_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input33_Property, value)
        End Set
    End Property

    Public Property Input34() As String
        Get
            Return DirectCast(Me.GetValue(Input34_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input34_Property, value)
        End Set
    End Property

    Public Property Input35() As String
        Get
            Return DirectCast(Me.GetValue(Input35_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input35_Property, value)
        End Set
    End Property

    Public Property Input36() As String
        Get
            Return DirectCast(Me.GetValue(Input36_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input36_Property, value)
        End Set
    End Property

    Public Property Input37() As String
        Get
            Return DirectCast(Me.GetValue(Input37_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input37_Property, value)
        End Set
    End Property

    Public Property Input38() As String
        Get
            Return DirectCast(Me.GetValue(Input38_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input38_Property, value)
        End Set
    End Property

    Public Property Input39() As String
        Get
            Return DirectCast(Me.GetValue(Input39_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input39_Property, value)
        End Set
    End Property

    Public Property Input40() As String
        Get
            Return DirectCast(Me.GetValue(Input40_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input40_Property, value)
        End Set
    End Property

    Public Property Input41() As String
        Get
            Return DirectCast(Me.GetValue(Input41_Property), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Input41_Property, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the Input properties, this is a plain field-backed property, so it cannot be a
    ''' binding target and setting it runs no callback or Setup.
    ''' </summary>
    Public Property ConfigurationType() As PropertyForm.ConfigType
        Get
            Return Me.m_ConfigurationType
        End Get
        Set(ByVal value As PropertyForm.ConfigType)
            Me.m_ConfigurationType = value
        End Set
    End Property

    ''' <summary>
    ''' Every shared callback assumes source is a FENREVELProp. TryCast returning Nothing would throw
    ''' on the member access.
    ''' </summary>
    Private Shared Sub PropPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Caches the new ClassProperty in m_Prop before Setup runs, so Setup sees it, and clears
        ' m_EnableChangedEvent ahead of Setup, the same sequence Refresh uses.
        TryCast(source, FENREVELProp).m_Prop = DirectCast(TryCast(source, FENREVELProp).GetValue(FENREVELProp.Prop_Property), FENREVEL_DriverLibrary.ClassProperty)
        TryCast(source, FENREVELProp).m_EnableChangedEvent = False
        TryCast(source, FENREVELProp).Setup()
    End Sub

    Private Shared Sub IsCheckedPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub IsEnabledPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Copies the control's own IsEnabled onto each editor child, whichever one is currently in
        ' use.
        TryCast(source, FENREVELProp).cbPropValue.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).tbPropValue.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).tbPassword.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).dtPropValue.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).timePropValue.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).cmbEnum.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
        TryCast(source, FENREVELProp).cbPropValue.IsEnabled = DirectCast(TryCast(source, FENREVELProp).GetValue(UIElement.IsEnabledProperty), Boolean)
    End Sub

    Private Shared Sub VisibilePropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The value is cached in m_Visible because UpdateVisibility reads the field, not the
        ' dependency property.
        TryCast(source, FENREVELProp).m_Visible = DirectCast(TryCast(source, FENREVELProp).GetValue(FENREVELProp.Visibile_Property), Boolean)
        TryCast(source, FENREVELProp).UpdateVisibility()
    End Sub


    Private Sub UpdateVisibility()

        Dim value As Boolean = Me.m_Visible
        If (value) Then
            ' Only the inner Grid1 changes here, and Collapsed gives up its layout space; the
            ' control's own Visibility is left to UpdateSelectedItem and RunLogic.
            Me.Grid1.Visibility = Visibility.Visible
        Else
            Me.Grid1.Visibility = Visibility.Collapsed
        End If

    End Sub


    Private Shared Sub SelectedItemPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' All three selection callbacks call UpdateSelectedItem, so a change to any of those
        ' properties re-runs the same check.
        TryCast(source, FENREVELProp).UpdateSelectedItem()
    End Sub

    Private Shared Sub SelectedItemEnablePropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        TryCast(source, FENREVELProp).UpdateSelectedItem()
    End Sub


    Private Shared Sub SelectedItemVisiblePropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        TryCast(source, FENREVELProp).UpdateSelectedItem()
    End Sub


    Private Shared Sub LabelContentPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        TryCast(source, FENREVELProp).UpdateLabelContent()
    End Sub

    ''' <summary>
    ''' Switches tbPropValue between a normal mode (MaxLines 5, automatic scroll bar) and a large
    ''' mode (MaxLines 40, hidden scroll bar) when LabelContent crosses 50,000 characters. tbIsLarge
    ''' records the current mode so the layout settings change only on a crossing. For example, a
    ''' 60,000-character value after a 100-character value switches modes once, and a following
    ''' 70,000-character value only clears the box.
    ''' </summary>
    Private Sub UpdateLabelContent()
        Try
            If Me.LabelContent.Length > 50000 Then
                If Me.tbIsLarge = False Then
                    Me.tbPropValue.Text = ""
                    Me.tbPropValue.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
                    Me.tbPropValue.MaxLines = 40
                    Me.tbIsLarge = True
                End If
                ' In large mode the box is emptied on every update, before the final assignment
                ' below.
                Me.tbPropValue.Text = ""
            Else
                If Me.tbIsLarge Then
                    Me.tbPropValue.Text = ""
                    Me.tbPropValue.MaxLines = 5
                    Me.tbPropValue.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                    Me.tbIsLarge = False
                End If
            End If
        Catch ex As Exception
        End Try
        ' Runs after the Try, so the text is assigned even when the size check throws, as it does
        ' when LabelContent is Nothing and Length cannot be read.
        Me.tbPropValue.Text = Me.LabelContent

    End Sub
    Private Shared Sub LabelBackground_PropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        TryCast(source, FENREVELProp).UpdateLabelBackground()
    End Sub
    ''' <summary>
    ''' Returns the text box's current text rather than LabelContent, so it reflects whatever was
    ''' last written to tbPropValue.
    ''' </summary>
    Public Function GetTextBoxText() As String
        Return Me.tbPropValue.Text
    End Function
    Private Sub UpdateLabelBackground()
        Me.tbPropValue.Background = Me.LabelBackground
    End Sub
    Private Sub UpdateSelectedItem()

        ' Acts only when both SelectedItem and SelectedItemEnable are non-empty; otherwise
        ' Visibility stays as it was. VB's string = treats Nothing as equal to "", so unset values
        ' also skip the check, and And evaluates both sides.
        If Me.SelectedItem <> "" And Me.SelectedItemEnable <> "" Then
            ' SelectedItemEnable is a colon-separated list of items that show the control. For
            ' example, "A:B" shows it for SelectedItem "B" and collapses it for "C". Whole tokens
            ' are compared, so "A" does not match an item "AB".
            Dim e As String() = Me.SelectedItemEnable.Split(":")
            Dim found As Boolean = False
            For Each s As String In e
                If s = Me.SelectedItem Then
                    found = True
                End If
            Next
            If found Then
                Me.Visibility = Visibility.Visible
            Else
                Me.Visibility = Visibility.Collapsed
            End If
        End If


    End Sub

    Private Shared Sub LogicPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' m_Logic is cached before RunLogic because RunLogic reads the field. InputPropertyChanged
        ' re-runs the cached rules without touching m_Logic.
        TryCast(source, FENREVELProp).m_Logic = DirectCast(TryCast(source, FENREVELProp).GetValue(FENREVELProp.Logic_Property), String)
        TryCast(source, FENREVELProp).RunLogic()
    End Sub

    Private Shared Sub InputPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        TryCast(source, FENREVELProp).RunLogic()
    End Sub


    ''' <summary>
    ''' Rules are separated by "\", and each rule has the form "Target,expression". The trimmed
    ''' target picks Visible or Enabled, and the expression is split on single spaces into tokens
    ''' for CalculateResult. Other targets are evaluated but change nothing, and text after a second
    ''' comma is ignored.
    ''' </summary>
    Private Sub RunLogic()

        ' An empty logic string leaves Visibility and IsEnabled untouched.
        If Me.m_Logic = "" Then Exit Sub
        Dim LogicArray() As String = Me.m_Logic.Split("\")
        For Each L As String In LogicArray

            '   Each Logic String will be seperated be a "\"
            '   use a "!" to indicate a Not Statement

            Dim LogicArray2() As String = L.Split(",")

            ' A rule without a comma shows an error box and stops evaluation. Rules before it have
            ' already been applied, and rules after it are skipped.
            If LogicArray2.Length < 2 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Logic String is in an incorrect format " & Me.m_Logic, "Run Logic", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Dim Propgroup As String = LogicArray2(0)
            ' A space after the comma produces an empty first token, which CalculateResult treats
            ' as an operator token that clears both operators, so "Visible, a.True" still works. A
            ' doubled space between an operator and its operand would clear that operator too.
            Dim Comparison() As String = LogicArray2(1).Split(" ")

            Dim Result As Boolean = CalculateResult(Comparison)
            Propgroup = Propgroup.Trim(" ")

            If Propgroup = "Visible" Then
                ' Each rule writes Visibility directly, so a later Visible rule, or a later call
                ' to UpdateSelectedItem, overrides an earlier one.
                If Result = True Then Me.Visibility = Visibility.Visible Else Me.Visibility = Visibility.Collapsed
            End If

            If Propgroup = "Enabled" Then
                If Result = True Then Me.IsEnabled = True Else Me.IsEnabled = False
            End If
        Next


    End Sub


    ''' <summary>
    ''' Evaluates tokens left to right with no precedence. Tokens longer than one character compare
    ''' an input with a value. One-character tokens set the pending operator, &amp; or |, which
    ''' applies to every following operand until the next one-character token. BracketState carries
    ''' the running result between operands. The return value is Result from the last token, so an
    ''' expression ending in an operator returns False.
    ''' </summary>
    Private Function CalculateResult(Input() As String) As Boolean

        ' RC and FalseResult are constant True and False; they stand for a match and a miss when
        ' combined with BracketState.
        Dim RC As Boolean = True
        Dim FalseResult As Boolean = False
        Dim InputCount As Integer = 0
        Dim Result As Boolean = False
        ' ResultBracket, Temp2 and Temp3 save the running result and the pending operator at an
        ' opening bracket, and EndBracket marks the operand that closes the group.
        Dim ResultBracket As Boolean = False
        Dim BracketState As Boolean = False
        Dim Amp As Boolean = False
        Dim Pipe As Boolean = False
        Dim Temp2 As Boolean = False
        Dim Temp3 As Boolean = False
        Dim EndBracket As Boolean = False


        For Each LogicString As String In Input

            Result = False
            ' Tokens are split on spaces, so "_x_" writes a space and "_y_" writes "-" inside a
            ' compared value; for example, "a.On_x_Line" compares against "On Line".
            LogicString = LogicString.Replace("_x_", " ").Replace("_y_", "-")

            If LogicString.Length > 1 Then

                If LogicString.Contains("(") Then
                    ' Trim strips brackets only at the token's ends, so "(" must lead the token
                    ' and ")" must end it.
                    LogicString = LogicString.Trim("(")
                    ' Opening a group saves the result so far and the operator before the group.
                    ' The first operand inside is still combined with that result through the
                    ' current operator.
                    ResultBracket = BracketState
                    Temp2 = Amp
                    Temp3 = Pipe
                End If

                If LogicString.Contains(")") Then
                    LogicString = LogicString.Trim(")")
                    EndBracket = True
                End If

                Dim l() As String = LogicString.Split(".")
                ' Inputs are matched by position, not by the name before the dot: the first
                ' operand reads Input0, the second Input1, and so on. Every operand needs a "."
                ' followed by a value, or l(1) raises an exception that none of these methods
                ' catches.
                Dim InputVal As String = CallByName(Me, "Input" & CStr(InputCount), CallType.Get)
                InputCount = InputCount + 1


                Dim Reversed As Boolean = False

                ' A "!" anywhere in the name part turns the test into not-equal.
                If l(0).Contains("!") Then Reversed = True Else Reversed = False

                ' IsChecked is shorthand for comparing against the text "True".
                If l(1) = "IsChecked" Then l(1) = "True"

                ' With no pending operator, the comparison alone sets Result. BracketState changes
                ' only on a match, so a miss keeps the previous running value.
                If Not Amp And Not Pipe Then
                    If Reversed Then
                        If InputVal <> l(1) Then Result = True : BracketState = Result
                    Else
                        If InputVal = l(1) Then Result = True : BracketState = Result
                    End If
                End If

                ' Example: for "Visible, a.True & !b.x" with Input0 "True" and Input1 "y", a
                ' matches and BracketState becomes True. Then "&" sets Amp, and b is reversed with
                ' "y" <> "x", so Result = True And True = True and the control becomes visible.
                If Amp Then
                    If Reversed Then
                        If InputVal <> l(1) Then Result = (RC And BracketState) Else Result = (FalseResult And BracketState)
                        BracketState = Result
                    Else
                        If InputVal = l(1) Then Result = (RC And BracketState) Else Result = (FalseResult And BracketState)
                        BracketState = Result
                    End If

                End If

                ' Or-combines the comparison with the running value and stores it back, mirroring
                ' the And branch.
                If Pipe Then
                    If Reversed Then
                        If InputVal <> l(1) Then Result = (RC Or BracketState) : BracketState = Result Else Result = (FalseResult Or BracketState) : BracketState = Result
                    Else
                        If InputVal = l(1) Then Result = (RC Or BracketState) : BracketState = Result Else Result = (FalseResult Or BracketState) : BracketState = Result
                    End If
                End If

            Else
                ' Any token of one character or less, including empty tokens left by extra spaces,
                ' resets both flags; a single character other than & or | leaves no operator
                ' pending.
                If LogicString.Contains("&") Then
                    Amp = True
                Else
                    Amp = False
                End If

                If LogicString.Contains("|") Then
                    Pipe = True
                Else
                    Pipe = False
                End If

            End If

            ' Closing a group combines the group's result with the result saved at its opening,
            ' using the operator before the group. For "a.True & (b.True | c.True)" with inputs
            ' "True", "False", "True": a gives True, b gives False And True = False, c gives True
            ' Or False = True, and the close yields True And True = True. BracketState keeps the
            ' in-group value, not this combined one.
            If EndBracket Then
                If Temp3 Then Result = ResultBracket Or Result
                If Temp2 Then Result = ResultBracket And Result
                EndBracket = False
            End If


        Next

        Return Result


    End Function


    ''' <summary>
    ''' Runs Setup only once m_TemplateLoaded is set; before that, only m_RefreshMe is set. The
    ''' Setup path matches PropPropertyChanged, with m_EnableChangedEvent cleared first.
    ''' </summary>
    Public Sub Refresh()
        Me.m_RefreshMe = True
        If Me.m_TemplateLoaded = True Then
            Me.m_EnableChangedEvent = False
            Me.Setup()
        End If
    End Sub

#Region "Selection Dependency Properties"


#End Region

End Class
