' Builds a checkable tree of CSV columns so the user can pick which columns to export, then
' returns the chosen column headers. SetAvailableFields must run first: it splits the header line,
' turns each column's dotted folder name into a branch of the tri-state tree, and checks the
' leaves that were selected last time. It then hosts the tree in WFH. DesiredFields later walks
' the same tree through CallRecursive and PrintRecursive. It collects the header stored on each
' checked leaf into m_ListOfDesireColumns, framed by "Tag" and "Last Column".
Imports System.Windows.Forms
Imports QuameFen.TelvoNex
Public Class WindowCSVColumnsSelection
    Dim triStateTreeView1 As New TriStateTreeView

    ''' <summary>
    ''' Rebuilt on every DesiredFields call; holds the headers of checked leaf nodes in tree order.
    ''' </summary>
    Private m_ListOfDesireColumns As New ArrayList()
    ''' <summary>
    ''' Returns "Success" or an error text. FolderNames must be indexed in step with the split
    ''' headers, with at least as many entries. A shorter array raises an exception inside the Try,
    ''' which is reported together with the current Stage value.
    ''' </summary>
    Friend Function SetAvailableFields(ByVal CSVHeaderString As String, ByVal FolderNames() As String, ByVal ColumnsLastSelected() As String) As String
        Dim ChildNode As TreeNode
        triStateTreeView1.Dock = DockStyle.Fill
        triStateTreeView1.BackColor = System.Drawing.Color.FromArgb(71, 71, 71)
        triStateTreeView1.ForeColor = System.Drawing.Color.White

        ' True when there is no previous selection (Nothing or an empty array), in which case
        ' every leaf starts checked.
        Dim ColumnsAlreadySelected As Boolean = False
        If ColumnsLastSelected Is Nothing Then
            ColumnsAlreadySelected = True
        Else
            If ColumnsLastSelected.GetLength(0) < 1 Then
                ColumnsAlreadySelected = True
            End If
        End If

        Dim Stage As Integer = 0
        Try
            Stage = 1
            If CSVHeaderString = "" Then Return "CSV Header String was blank"

            Dim Splitter As String = ","
            ' The character right after "Tag" is taken as the delimiter, so "Tag;A;B" splits on
            ' ";". Without "Tag" the delimiter stays ",".
            Dim index As Integer = CSVHeaderString.IndexOf("Tag")
            If index >= 0 Then Splitter = CSVHeaderString.Substring(index + 3, 1)
            Stage = 2
            Dim csvHeaders() As String = CSVHeaderString.Split(Splitter)
            Stage = 3
            If ColumnsLastSelected Is Nothing Then
                Stage = 4
                ReDim ColumnsLastSelected(csvHeaders.GetLength(0) - 1)
                csvHeaders.CopyTo(ColumnsLastSelected, 0)
            End If
            Stage = 5
            ' Used only as a set for fast lookup of previously chosen headers; the stored values
            ' are unused.
            Dim lastColumnsHash As New Hashtable()
            For i = 0 To ColumnsLastSelected.GetLength(0) - 1
                If lastColumnsHash.Contains(ColumnsLastSelected(i)) = False Then
                    lastColumnsHash.Add(ColumnsLastSelected(i), False)
                End If
            Next
            Stage = 6
            'ColumnsLastSelected contains all of the columns that were previously exported (or all the columns)
            'lastColumnsHash contains no duplicates

            Dim strSplitters() As String
            Dim strSplitter As String
            Stage = 8
            ' "Tag" and "Last Column" are never shown in the tree; DesiredFields adds them back
            ' itself.
            For istr = 0 To csvHeaders.GetLength(0) - 1
                strSplitter = FolderNames(istr)
                If strSplitter <> "Tag" And strSplitter <> "Last Column" Then
                    ' A folder name such as "Area.Pump.Speed" becomes the branch Area > Pump >
                    ' Speed, reusing nodes that already exist at each level by key.
                    strSplitters = strSplitter.Split(".")
                    Dim str As String
                    Dim depth As Integer = 0
                    For Each str In strSplitters
                        If depth = 0 Then
                            If triStateTreeView1.Nodes.ContainsKey(str) = True Then
                                ChildNode = triStateTreeView1.Nodes(str)
                            Else
                                triStateTreeView1.Nodes.Add(str, str)
                                ChildNode = triStateTreeView1.Nodes.Item(str)
                                ' A new node stores the header of the column that first created
                                ' it, so an intermediate node carries that column's header as
                                ' well.
                                ChildNode.Tag = csvHeaders(istr)
                                ChildNode.Checked = True
                                ChildNode.SelectedImageIndex = 1
                            End If
                        Else
                            If ChildNode.Nodes.ContainsKey(str) = True Then
                                ChildNode = ChildNode.Nodes(str)
                            Else
                                ChildNode.Nodes.Add(str, str)
                                ChildNode = ChildNode.Nodes(str)
                                ChildNode.Tag = csvHeaders(istr)
                                ChildNode.Checked = True
                                ChildNode.SelectedImageIndex = 1
                            End If
                        End If
                        depth = depth + 1
                    Next
                    Stage = 9

                    Stage = 12
                    Stage = 13
                    ' After the loop, ChildNode is the deepest node of this column's path; only
                    ' its check state is set from the previous selection.
                    If ColumnsAlreadySelected = True Or lastColumnsHash.Contains(csvHeaders(istr)) = True Then
                        Stage = 14
                        ChildNode.Checked = True
                        ChildNode.StateImageIndex = 1
                    Else
                        ChildNode.Checked = False
                        ChildNode.StateImageIndex = 0

                    End If

                    'additional code to provide Parent's state by child nodes state
                    If ChildNode.Parent IsNot Nothing Then
                        Dim SpecificChildNode As TreeNode = ChildNode.Parent
                        Dim Parent As TreeNode = SpecificChildNode.Parent
                        While SpecificChildNode IsNot Nothing
                            triStateTreeView1.InitParentState(SpecificChildNode)
                            SpecificChildNode = Parent

                            If SpecificChildNode IsNot Nothing Then
                                Parent = SpecificChildNode.Parent
                            End If

                        End While
                    End If

                End If
                Stage = 17
            Next

            WFH.Child = triStateTreeView1
        Catch ex As Exception
            Return "SetAvailableFields Error: " & Stage.ToString & " Exception: " & ex.Message
        End Try

        Return "Success"
    End Function

    Friend Function DesiredFields() As String()
        m_ListOfDesireColumns.Clear()
        ' Only checked nodes with no children contribute, so a checked branch adds nothing by
        ' itself and a node that later gained children is no longer collected.
        CallRecursive(triStateTreeView1)

        ' With nothing checked, the result is just "Tag" and "Last Column"; otherwise "Tag" is put
        ' first and "Last Column" last, unless they are already there.
        If m_ListOfDesireColumns.Count < 1 Then
            m_ListOfDesireColumns.Add("Tag")
        ElseIf m_ListOfDesireColumns(0) <> "Tag" Then
            m_ListOfDesireColumns.Insert(0, "Tag")
        End If

        If m_ListOfDesireColumns(m_ListOfDesireColumns.Count - 1) <> "Last Column" Then
            m_ListOfDesireColumns.Add("Last Column")
        End If

        DesiredFields = m_ListOfDesireColumns.ToArray(GetType(String))
    End Function

    Private Sub PrintRecursive(ByVal n As TreeNode)
        If n.Checked = True AndAlso n.Nodes.Count < 1 Then
            m_ListOfDesireColumns.Add(n.Tag)
        End If

        Dim childNode As TreeNode
        For Each childNode In n.Nodes
            PrintRecursive(childNode)
        Next childNode
    End Sub

    Private Sub CallRecursive(ByVal aTreeView As TriStateTreeView)
        Dim n As TreeNode
        For Each n In aTreeView.Nodes
            PrintRecursive(n)
        Next
    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnContinue.Click
        ' Setting DialogResult tells the caller to read DesiredFields; Cancel closes without
        ' setting it.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
