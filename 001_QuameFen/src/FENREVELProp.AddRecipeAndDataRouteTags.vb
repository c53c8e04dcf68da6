' Merges incoming tag definitions into two list views on this control. Rows whose key matches an
' existing row replace it, and the rest are appended. Columns are then widened to fit the new
' text, and the whole list is packed into a flat object array on Prop.PropValue. Recipe rows are
' keyed by field name, and data route rows by destination tag plus delay time. PropValueChanged is
' raised and HasChanged set only when at least one row was replaced or added.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class FENREVELProp
    Inherits Control

#Region "Public Methods"
    Public Sub AddRecipeTags(TagParameters() As TagLoggingParameter)
        Dim changed As Boolean = False
        Dim tp As TagLoggingParameter
        Dim ht As New Hashtable
        Dim al As New ArrayList
        Dim updateWidth As Boolean = False
        Dim fieldNameMaxString = ""
        Dim tagNameMaxString = ""
        Dim i As Integer
        ' Maps each field name to the index of its first row, so if the list already holds
        ' duplicates, only the first one is ever replaced.
        For i = 0 To RecipeListView.Items.Count - 1
            If Not ht.Contains(RecipeListView.Items(i).FieldName) Then
                ht.Add(RecipeListView.Items(i).FieldName, i)
            End If
        Next
        ' The index is not updated while scanning, so two new items sharing a field name are both
        ' appended rather than merged.
        For Each tp In TagParameters
            If ht.Contains(tp.FieldName) Then
                i = ht(tp.FieldName)
                RecipeListView.Items(i) = tp
                changed = True
            Else
                al.Add(tp)
            End If
        Next
        For Each tp In al
            RecipeListView.Items.Add(tp)
            changed = True
            ' Only appended items count toward the widest strings; replaced rows never cause a
            ' column to widen.
            If fieldNameMaxString.Length < tp.FieldName.Length Then fieldNameMaxString = tp.FieldName
            If tagNameMaxString.Length < tp.TagParameterName.Length Then tagNameMaxString = tp.TagParameterName
        Next

        ' A column only grows, never shrinks: text measuring 120 gives a width of 160, applied
        ' only if the column is currently narrower than that.
        If MeasureString(fieldNameMaxString).Width + 40 > LvRecipeColFieldName.Width Then
            LvRecipeColFieldName.Width = MeasureString(fieldNameMaxString).Width + 40
            updateWidth = True
        End If
        If MeasureString(tagNameMaxString).Width + 40 > LvRecipeColTagParmater.Width Then
            LvRecipeColTagParmater.Width = MeasureString(tagNameMaxString).Width + 40
            updateWidth = True
        End If
        If updateWidth Then RecipeListView.UpdateLayout()
        Dim arg As EventArgs
        If changed = True Then

            Dim vcnt = RecipeListView.Items.Count
            ' Layout is value(0)=3 and value(1)=count, then one block of count entries per
            ' property; with 2 rows, field names fill 2–3, tag parameters 4–5, data types 6–7 and
            ' string lengths 8–9.
            Dim value(vcnt * 5 + 1) As Object
            Dim o_idx = 2
            value(0) = 3
            value(1) = vcnt
            For i = 0 To vcnt - 1
                value(o_idx) = RecipeListView.Items(i).FieldName
                value(o_idx + vcnt) = RecipeListView.Items(i).TagParameter
                value(o_idx + vcnt * 2) = RecipeListView.Items(i).DataTypeString
                value(o_idx + vcnt * 3) = RecipeListView.Items(i).StringLen
                o_idx += 1
            Next
            Prop.PropValue = value

            RaiseEvent PropValueChanged(Me, CType(arg, System.Windows.RoutedEventArgs))
            HasChanged = True
        End If
    End Sub
    Public Sub AddDataRouteTags(TagParameters() As DataRouteTag)
        Dim changed As Boolean = False
        Dim tp As DataRouteTag
        Dim ht As New Hashtable
        Dim al As New ArrayList
        Dim updateWidth As Boolean = False
        Dim fieldNameMaxString = ""
        Dim tagNameMaxString = ""
        Dim i As Integer
        For i = 0 To PropListView.Items.Count - 1
            ' Delay time is part of the key, so the same destination tag with different delays
            ' forms separate rows.
            If Not ht.Contains(PropListView.Items(i).DestinationTag + "_|_" + PropListView.Items(i).DelayTime.ToString) Then
                ht.Add(PropListView.Items(i).DestinationTag + "_|_" + PropListView.Items(i).DelayTime.ToString, i)
            End If
        Next
        For Each tp In TagParameters
            If ht.Contains(tp.DestinationTag + "_|_" + tp.DelayTime.ToString) Then
                i = ht(tp.DestinationTag + "_|_" + tp.DelayTime.ToString)
                PropListView.Items(i) = tp
                changed = True
            Else
                al.Add(tp)
            End If
        Next
        For Each tp In al
            PropListView.Items.Add(tp)
            changed = True
            If fieldNameMaxString.Length < tp.DestinationTag.Length Then fieldNameMaxString = tp.DestinationTag
            If tagNameMaxString.Length < tp.SourceTag.Length Then tagNameMaxString = tp.SourceTag
        Next

        ' The destination and source tag columns are widened by the same rule as the recipe
        ' columns.
        If MeasureString(fieldNameMaxString).Width + 40 > LvDBColFieldName.Width Then
            LvDBColFieldName.Width = MeasureString(fieldNameMaxString).Width + 40
            updateWidth = True
        End If
        If MeasureString(tagNameMaxString).Width + 40 > LvDBColTagParmater.Width Then
            LvDBColTagParmater.Width = MeasureString(tagNameMaxString).Width + 40
            updateWidth = True
        End If
        If updateWidth Then PropListView.UpdateLayout()
        Dim arg As EventArgs
        If changed = True Then

            Dim vcnt = PropListView.Items.Count
            ' Six blocks of count entries follow the two header slots; with 2 rows, destinations
            ' fill 2–3, use-source flags 4–5, source tags 6–7, data types 8–9, source values 10–11
            ' and delays 12–13, exactly the 14 allocated elements.
            Dim value(vcnt * 6 + 1) As Object
            Dim o_idx = 2
            value(0) = 3
            value(1) = vcnt
            For i = 0 To vcnt - 1
                value(o_idx) = PropListView.Items(i).DestinationTag
                value(o_idx + vcnt) = PropListView.Items(i).UseSourceTag
                value(o_idx + vcnt * 2) = PropListView.Items(i).SourceTag
                value(o_idx + vcnt * 3) = PropListView.Items(i).SourceDataType

                value(o_idx + vcnt * 4) = PropListView.Items(i).SourceValue
                value(o_idx + vcnt * 5) = PropListView.Items(i).DelayTime
                o_idx += 1
            Next
            Prop.PropValue = value
            RaiseEvent PropValueChanged(Me, CType(arg, System.Windows.RoutedEventArgs))
            HasChanged = True
        End If
    End Sub
#End Region
End Class
