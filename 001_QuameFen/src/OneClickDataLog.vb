' Builds a WPF property-editing panel from a list of ClassProperty rows once the control's
' template is applied. OnApplyTemplate fetches the named template parts and calls SetUpUIProps.
' SetUpUIProps turns each row into a FENREVELProp field, groups the fields into tabs or horizontal
' rows, and records each field by PropName in m_controls. After every field exists, SetBindings
' passes each row's binding string to BindControl, which parses it into field names and
' properties, and SetBindingControl binds the field's Input properties one way to those fields.
' Value changes reach PropValueChanged, which can set ApplyChanges, and help requests reach
' DisplayHelp, which fills the template's flyout.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FENREVEL_DriverLibrary
Imports QRCoder
Imports System.IO
Imports BeldaTo
Imports ComboBox = System.Windows.Controls.ComboBox

Public Class OneClickDataLog
    Inherits Control
#Region "Constructors"
    Sub New()

    End Sub
#End Region

#Region "Variables and Properties"
    Dim m_NetworkNodesList As New System.Collections.ObjectModel.ObservableCollection(Of String)
    Dim m_Tools As New System.Collections.ObjectModel.ObservableCollection(Of Control)
    Private m_PromptForSaveChanges As Boolean
    Dim m_MyTab As TabControl
    Dim m_Props As New System.Collections.Generic.List(Of ClassProperty)
    ''' <summary>
    ''' Rows read by SetUpUIProps when the template is applied. Only OnApplyTemplate calls
    ''' SetUpUIProps here, so replacing the list afterwards does not rebuild the fields.
    ''' </summary>
    Public Property Props() As List(Of ClassProperty)
        Get
            Return m_Props
        End Get
        Set(value As List(Of ClassProperty))
            m_Props = value
        End Set
    End Property
    ''' <summary>
    ''' Set True at the start of SetUpUIProps; while it is True, PropValueChanged does not set
    ''' ApplyChanges.
    ''' </summary>
    Dim m_LoadingProperites As Boolean

    Friend m_LastSelectedWelreZoVersion As Integer

    Dim m_LastSelectedReferenceGroup As String = ""
    Dim m_LastSystemErrorAlertImage As Boolean

    ''' <summary>
    ''' Set True by PropValueChanged when a field changes outside loading while a tag is selected;
    ''' nothing here sets it back to False.
    ''' </summary>
    Friend ApplyChanges As Boolean = False

    ''' <summary>
    ''' Together with m_LoadingProperites, decides whether a value change marks ApplyChanges; it
    ''' starts False.
    ''' </summary>
    Dim m_TagSelected As Boolean = False
    Dim m_SelectedGroup As String = ""
    Dim m_LVItemSelected As Boolean = False
    Dim m_LoggingGroupSelected As Boolean
    Dim ServiceNodeSelected As String
    Friend m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer = 0
    Dim m_localInRuntime As Boolean
    Dim localLicenseString As String

    Friend m_OPCWCF As IOPCWCF
#End Region

    Dim m_NetworkNodeString, m_ServiceNodeSelected As String
    Dim ServiceNodeRetrieved As String

#Region "Template Items"
    Dim GridProps As New Grid
    Dim grdPropRow As New RowDefinition
    Dim HelpFlyout As New MahApps.Metro.Controls.Flyout
    Dim FlyoutHelp As New TextBox
    Dim ToolBar1 As New ToolBar
#End Region

#Region "Control Template Stuff"
    ''' <summary>
    ''' Maps each field's PropName to its FENREVELProp and is rebuilt by every SetUpUIProps call.
    ''' Because it is typed as Object, containsKey, Add and the indexer are resolved late, and the
    ''' dictionary indexer throws KeyNotFoundException for an unknown name.
    ''' </summary>
    Friend m_controls As Object = New Dictionary(Of String, FrameworkElement)
    Private m_DataLogs() As Object
#End Region

#Region "DataTypes"
    ''' <summary>
    ''' Each member has an explicit value, so reordering the members keeps each number unchanged.
    ''' </summary>
    Enum DataTypeTypes
        DoubleFloatData = 0
        BooleanData = 1
        IntegerData = 2
        StringData = 3
        DateTimeData = 4
        SingleFloatData = 5
        LongInteger = 6
        ShortInteger = 7
        SByteInteger = 8
    End Enum
#End Region
    Friend m_DBLastItemSeleted As Label
    Friend m_LastDBServiceSelected As String
    Friend m_GroupTagItemSelected As Label
#Region "Startup Code"
    ''' <summary>
    ''' Runs once for the type and makes WPF look up the theme style keyed by OneClickDataLog. That
    ''' style's template must supply the parts fetched in OnApplyTemplate.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(OneClickDataLog), New FrameworkPropertyMetadata(GetType(OneClickDataLog)))

    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' FindName returns Nothing when the template has no element of that name, so the template
        ' must define all four names before SetUpUIProps adds content to GridProps.
        GridProps = Template.FindName("GridProps", Me)
        grdPropRow = Template.FindName("grdPropRow", Me)
        HelpFlyout = Template.FindName("HelpFlyout", Me)
        FlyoutHelp = Template.FindName("FlyoutHelp", Me)
        ' Focus has no effect on an element that is not focusable, so Focusable must be set first.
        Focusable = True
        Focus()

        ' Runs after the template parts are fetched because it places its fields inside GridProps.
        SetUpUIProps()

    End Sub
#End Region

#Region "Setup Screen"
    ''' <summary>
    ''' Rows whose PropName contains &lt;TAB&gt; or &lt;/TAB&gt; open and close a tab. Every other
    ''' row becomes one FENREVELProp field in the open tab.
    ''' </summary>
    Private Sub SetUpUIProps()
        ' Stays True for the rest of setup, so changes raised while the fields are being filled do
        ' not mark ApplyChanges.
        m_LoadingProperites = True

        ' Each call starts a fresh dictionary and tab control, so fields from an earlier run are
        ' no longer found by name.
        m_controls = New Dictionary(Of String, FrameworkElement)
        ' Collects rows that carry a binding string. They are bound only after every field exists,
        ' so a binding can name a field that comes later in the list.
        Dim Bindings As New Hashtable
        Dim SP As New StackPanel
        ' True while fields are being collected into the horizontal panel SP.
        Dim ControlOnRow As Boolean = False
        m_MyTab = New TabControl
        Dim CurrentTab As StackPanel
        Dim TabItem As TabItem
        If m_Props IsNot Nothing Then
            ' The tag tests are case-insensitive because PropName is upper-cased first, and they
            ' match anywhere in the name; a name containing </TAB> does not contain <TAB>.
            For Each prop As ClassProperty In m_Props
                'Add a tab to the list of GridProps
                If prop.PropName.ToUpper.Contains("<TAB>") Then
                    CurrentTab = New StackPanel
                    TabItem = New TabItem
                    ' A tab row reuses its fields: PropDescription names the TabItem, PropBinding
                    ' is an image file under graphicsDark in the application's resources, and
                    ' PropHelp is the header text.
                    TabItem.Name = prop.PropDescription
                    Dim tabstckpnl As New StackPanel
                    tabstckpnl.Orientation = Orientation.Horizontal
                    Dim imgsource As New BitmapImage(New Uri("pack://application:,,/graphicsDark/" + prop.PropBinding))
                    Dim tabImage As New Image

                    tabImage.Height = 16
                    tabImage.Width = 16

                    tabImage.Source = imgsource
                    Dim lblHeader As New Label
                    tabstckpnl.Children.Add(tabImage)
                    tabstckpnl.Children.Add(lblHeader)
                    lblHeader.Content = prop.PropHelp
                    TabItem.Header = tabstckpnl

                    'If there is a tab, then moves to the next instance: Otherwise, adds the current 
                ElseIf prop.PropName.ToUpper.Contains("</TAB>") Then
                    'Initializes New scrollviewer
                    Dim MyScrollViewer As New ScrollViewer
                    ' NaN width and height give automatic sizing, so the viewer stretches to fill
                    ' its tab.
                    MyScrollViewer.Height = Double.NaN
                    MyScrollViewer.Width = Double.NaN
                    MyScrollViewer.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                    MyScrollViewer.VerticalAlignment = Windows.VerticalAlignment.Stretch
                    MyScrollViewer.CanContentScroll = True
                    MyScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
                    MyScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
                    ' A closing row wraps the panel of the most recently opened tab in the scroll
                    ' viewer and adds that tab to m_MyTab.
                    MyScrollViewer.Content = CurrentTab
                    CurrentTab.ScrollOwner = MyScrollViewer
                    TabItem.Content = MyScrollViewer
                    m_MyTab.Items.Add(TabItem)
                Else
                    ' Every row that is not a tab marker becomes one field named after its
                    ' PropName.
                    Dim NewProp As New FENREVELProp
                    'Sets the name of the new property
                    NewProp.Name = prop.PropName
                    'Adds to the dictionary

                    NewProp.Margin = New Thickness(0, 1, 0, 2)
                    ' For a repeated PropName an error box is shown and the dictionary keeps the
                    ' first field, but the new field is still placed on screen.
                    If Not m_controls.containsKey(prop.PropName) Then
                        m_controls.Add(prop.PropName, NewProp)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show("Controls dictionary already contains the key" + prop.PropName, "SetupUIProps", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    AddHandler NewProp.Help, AddressOf DisplayHelp
                    ' These five fields never reach PropValueChanged, so edits to them never set
                    ' ApplyChanges.
                    If NewProp.Name <> "TagName" And NewProp.Name <> "Value_ActualValue" And NewProp.Name <> "Value_DataQuality" And NewProp.Name <> "Value_Timestamp" And NewProp.Name <> "Value_ParameterSource" Then
                        'Sets the value changed event
                        AddHandler NewProp.PropValueChanged, AddressOf PropValueChanged
                    End If

                    ' A description containing --> adds the field to a horizontal row, and the
                    ' first later row without --> ends that row, after which the whole panel is
                    ' placed. Example: descriptions A-->, B-->, C give one panel holding A, B and
                    ' C, with --> removed from A and B.
                    If prop.PropDescription.Contains("-->") And Not ControlOnRow Then
                        prop.PropDescription = Replace(prop.PropDescription, "-->", "")
                        SP = New StackPanel
                        SP.Orientation = Orientation.Horizontal
                        NewProp.Prop = prop
                        SP.Children.Add(NewProp)

                        ControlOnRow = True
                    ElseIf prop.PropDescription.Contains("-->") And ControlOnRow Then
                        prop.PropDescription = Replace(prop.PropDescription, "-->", "")
                        NewProp.AddedToHorizonalStack = True
                        NewProp.Prop = prop
                        SP.Children.Add(NewProp)
                        ControlOnRow = True


                    ElseIf ControlOnRow Then
                        ' The closing field is marked as part of the horizontal panel, like every
                        ' field after the first.
                        NewProp.AddedToHorizonalStack = True
                        NewProp.Prop = prop
                        SP.Children.Add(NewProp)
                        ControlOnRow = False

                        ' Items go into the open tab's panel when there is one; otherwise they go
                        ' straight into GridProps at row 0.
                        If CurrentTab IsNot Nothing Then
                            CurrentTab.Children.Add(SP)
                        Else
                            SP.SetValue(Grid.RowProperty, 0)
                            GridProps.Children.Add(SP)
                        End If
                    Else
                        NewProp.Prop = prop
                        If CurrentTab IsNot Nothing Then
                            CurrentTab.Children.Add(NewProp)
                        Else
                            NewProp.SetValue(Grid.RowProperty, 0)
                            GridProps.Children.Add(NewProp)
                        End If
                    End If

                    ' Tab rows never reach this line, so their image name is not taken as a
                    ' binding. For a repeated PropName only the first binding found is kept.
                    If prop.PropBinding <> "" AndAlso Not Bindings.ContainsKey(prop.PropName) Then Bindings.Add(prop.PropName, prop)

                End If   'if the property name contains the string tab or not
            Next
            ' With at least one closed tab, the tab control fills column 1, row 2 of GridProps.
            If m_MyTab.Items.Count > 0 Then
                m_MyTab.SetValue(Grid.ColumnProperty, 1)
                m_MyTab.SetValue(Grid.RowProperty, 2)
                GridProps.Children.Add(m_MyTab)
            Else
                'Like above, just no tab control
                Dim MyScrollViewer As New ScrollViewer
                MyScrollViewer.Height = Double.NaN
                MyScrollViewer.Width = Double.NaN
                MyScrollViewer.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                MyScrollViewer.VerticalAlignment = Windows.VerticalAlignment.Stretch
                MyScrollViewer.CanContentScroll = True
                MyScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
                MyScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
                ' Without a closed tab, the viewer shows CurrentTab. That is Nothing when no tab
                ' was opened, or the panel of a tab that was opened but never closed.
                MyScrollViewer.Content = CurrentTab
                If CurrentTab IsNot Nothing Then CurrentTab.ScrollOwner = MyScrollViewer
                MyScrollViewer.SetValue(Grid.ColumnProperty, 1)
                MyScrollViewer.SetValue(Grid.RowProperty, 2)
                GridProps.Children.Add(MyScrollViewer)
            End If


            ToolBar1.Visibility = Visibility.Visible


            ' Runs last so that every field named in a binding string is already in m_controls.
            SetBindings(Bindings, CurrentTab)
        End If
    End Sub

    Private Sub SetBindings(BindingProps As Hashtable, SP As StackPanel)
        ' Hashtable enumeration order is not the order of m_Props, so bindings are set in no fixed
        ' order.
        For Each D As DictionaryEntry In BindingProps
            Dim p As New ClassProperty
            p = D.Value
            Dim NP As New FENREVELProp
            ' The field that owns the binding is looked up by its own PropName, which was stored
            ' while the fields were built.
            NP = m_controls(p.PropName)
            BindControl(p.PropBinding, NP, SP)
        Next
    End Sub

    Private Sub PropValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim prop As New ClassProperty

        ' Prop is resolved late on sender, so the sender must expose a Prop property holding a
        ' ClassProperty.
        prop = sender.Prop
        ' A change to DBBaseGroupName rewrites both that field and TableName with CleanDBFieldName
        ' of the new value and refreshes both. Both names must be present in m_controls.
        If prop.PropName = "DBBaseGroupName" Then
            Dim C As Object
            C = m_controls("DBBaseGroupName")
            C.Prop.PropValue = CleanDBFieldName(prop.PropValue, False)
            C.Refresh()
            C = m_controls("TableName")
            C.Prop.PropValue = CleanDBFieldName(prop.PropValue, False)
            C.Refresh()
        End If
        ' Only changes made after setup, while a tag is selected, mark ApplyChanges.
        If Not m_LoadingProperites And m_TagSelected Then
            ApplyChanges = True
        End If
    End Sub

    Private Sub BindControl(ControlBinding As String, ByRef Ctrl As FENREVELProp, ByRef Parent As Object)
        '' 'Sample usage XAML
        ' '' UC:OPCProperty.Binding="txtAddress.Text"
        '' The Control Binding will have three elements
        '' ControlBinding(0) = Name of Control
        '' ControlBinding(1) = Name of Property
        '' ControlBinding(2) = Type of Property
        Dim ControlName As String
        Dim ControlType, DestinationProperty As String
        Dim MultipleControls As Boolean = False
        ControlName = ""
        ControlType = ""
        DestinationProperty = ""
        'Check to see if the word contains and / or characters
        If ControlBinding.Contains("&") Or (ControlBinding.Contains("|")) _
                Or ControlBinding.Contains("!") Then MultipleControls = True
        ' Any &, | or ! marks the binding as a logic expression whose operator characters are
        ' stripped before names are read. Field references are read only from the second
        ' comma-separated part, while Ctrl.Logic keeps the whole string.
        Dim Str As String() = ControlBinding.Split(CType(",", Char))


        'If the array is not at least two elements long, then exit, as this is an illegal String
        If Str.Length < 2 Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Binding String is in an incorrect format. Binding: " + ControlBinding, "Control Binding", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        'Splits the string at the period
        Dim Str2 As String() = Str(1).Split(CType(".", Char))

        Ctrl.Logic = ControlBinding
        'If the second part of the string array has a length greater than two, then there is a boolean operator in the control binding. 
        If Str2.Length > 2 Then
            ' More than one period means several references. Example: x,chkA.IsChecked &
            ' chkB.IsChecked splits at periods into three pieces; stripping removes & and leaves
            ' chkA.IsChecked  chkB.IsChecked, which splits at spaces into chkA.IsChecked, an empty
            ' token and chkB.IsChecked.
            If MultipleControls Then
                Str(1) = RemoveSpecialCharacters(Str(1))
            End If
            ' Removed operators leave extra spaces, which become empty tokens and are skipped.
            Str2 = Str(1).Split(CType(" ", Char))
            'Sets the destination property text box to the destination property
            Dim ct As Integer = 0
            For Cnt = 0 To Str2.Length - 1
                If Str2(Cnt) <> "" Then
                    Dim Str3() As String = Str2(Cnt).Split(CType(".", Char))
                    ' Each reference binds to the next Input property in order, so chkA goes to
                    ' Input0 and chkB to Input1.
                    DestinationProperty = "Input" + CStr(ct)
                    ControlName = Str3(0)
                    ControlType = Str3(1)
                    SetBindingControl(Ctrl, ControlType, ControlName, DestinationProperty)
                    ct = ct + 1
                End If
            Next
        Else
            'If MutipleControls (false) then there is only the controls control name, and property. 
            If MultipleControls Then
                ' A single reference may still carry an operator. Example: x,!chkA.IsChecked gives
                ' !chkA and IsChecked, and stripping turns !chkA into chkA, which is bound to
                ' Input0.
                Str2(0) = RemoveSpecialCharacters(Str2(0))
            End If

            ' A part with no period has no property name to read, so the binding is rejected.
            If Str2.Length < 2 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Binding String is in an incorrect format. Binding: " + ControlBinding, "Control Binding", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            DestinationProperty = "Input0"
            ControlName = Str2(0)
            ControlType = Str2(1)
            SetBindingControl(Ctrl, ControlType, ControlName, DestinationProperty)

        End If


    End Sub

    Function RemoveSpecialCharacters(ByVal str As String) As String
        Dim sb As New Text.StringBuilder(str.Length)
        For i As Integer = 0 To str.Length - 1
            ' The range from A to z also covers the six characters between Z and a, such as ^ and
            ' the backtick, so those are kept too.
            If (str(i) >= "0"c AndAlso str(i) <= "9"c) OrElse (str(i) >= "A"c AndAlso str(i) <= "z"c) OrElse (str(i) = "_"c) OrElse (str(i) = " "c) OrElse (str(i) = "."c) Then
                sb.Append(str(i))
            End If
        Next
        Return sb.ToString()
    End Function
    Private Sub SetBindingControl(Ctrl As Control, SourceProperty As String, ControlName As String, DestinationProperty As String)
        Dim Binding1 As New Binding
        Binding1 = New Binding
        Binding1.Mode = BindingMode.OneWay
        ' The source is the FENREVELProp stored under ControlName, so the name must match the
        ' PropName of another row.
        Binding1.Source = m_controls(ControlName)
        'Check to see if the property that we are searching for is a checkbox, if so, bind to an actual property
        'If it is a property, bind to this property, other wise bind to the seleted item
        If SourceProperty = "IsChecked" Or SourceProperty = "IsEnabled" Then
            ' Only IsChecked and IsEnabled are used as written; any other property name binds to
            ' SelectedItem, so chkA.Text binds to SelectedItem of the chkA field.
            Binding1.Path = New PropertyPath(SourceProperty)
        Else
            Binding1.Path = New PropertyPath("SelectedItem")
        End If
        ' This is an exact type match, so a subclass of FENREVELProp gets no binding.
        If Ctrl.GetType = GetType(FENREVELProp) Then
            ' A name not listed, such as Input21 for a twenty-second reference, sets no binding
            ' and raises no error.
            Select Case DestinationProperty.ToUpper
                Case "ISENABLED"
                    Ctrl.SetBinding(IsEnabledProperty, Binding1)
                Case "VISIBLE"
                    Ctrl.SetBinding(FENREVELProp.Visibile_Property, Binding1)
                Case "INPUT0"
                    Ctrl.SetBinding(FENREVELProp.Input0_Property, Binding1)
                Case "INPUT1"
                    Ctrl.SetBinding(FENREVELProp.Input1_Property, Binding1)
                Case "INPUT2"
                    Ctrl.SetBinding(FENREVELProp.Input2_Property, Binding1)
                Case "INPUT3"
                    Ctrl.SetBinding(FENREVELProp.Input3_Property, Binding1)
                Case "INPUT4"
                    Ctrl.SetBinding(FENREVELProp.Input4_Property, Binding1)
                Case "INPUT5"
                    Ctrl.SetBinding(FENREVELProp.Input5_Property, Binding1)
                Case "INPUT6"
                    Ctrl.SetBinding(FENREVELProp.Input6_Property, Binding1)
                Case "INPUT7"
                    Ctrl.SetBinding(FENREVELProp.Input7_Property, Binding1)
                Case "INPUT8"
                    Ctrl.SetBinding(FENREVELProp.Input8_Property, Binding1)
                Case "INPUT9"
                    Ctrl.SetBinding(FENREVELProp.Input9_Property, Binding1)
                Case "INPUT10"
                    Ctrl.SetBinding(FENREVELProp.Input10_Property, Binding1)
                Case "INPUT11"
                    Ctrl.SetBinding(FENREVELProp.Input11_Property, Binding1)
                Case "INPUT12"
                    Ctrl.SetBinding(FENREVELProp.Input12_Property, Binding1)
                Case "INPUT13"
                    Ctrl.SetBinding(FENREVELProp.Input13_Property, Binding1)
                Case "INPUT14"
                    Ctrl.SetBinding(FENREVELProp.Input14_Property, Binding1)
                Case "INPUT15"
                    Ctrl.SetBinding(FENREVELProp.Input15_Property, Binding1)
                Case "INPUT16"
                    Ctrl.SetBinding(FENREVELProp.Input16_Property, Binding1)
                Case "INPUT17"
                    Ctrl.SetBinding(FENREVELProp.Input17_Property, Binding1)
                Case "INPUT18"
                    Ctrl.SetBinding(FENREVELProp.Input18_Property, Binding1)
                Case "INPUT19"
                    Ctrl.SetBinding(FENREVELProp.Input19_Property, Binding1)
                Case "INPUT20"
                    Ctrl.SetBinding(FENREVELProp.Input20_Property, Binding1)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Opens the flyout if it is closed and always replaces its text, so moving between fields
    ''' keeps it open with the new help. The sender must be a FENREVELProp.
    ''' </summary>
    Private Sub DisplayHelp(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not HelpFlyout.IsOpen Then
            HelpFlyout.IsOpen = True
        End If
        Dim P As New FENREVELProp
        P = sender
        FlyoutHelp.Text = P.HelpText
    End Sub

#End Region
End Class
