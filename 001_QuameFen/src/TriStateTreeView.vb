Imports System.Windows.Forms

Namespace TelvoNex

    ''' <summary>
    ''' A Windows Forms tree whose nodes show three check states through their state image: 0 unchecked, 1 checked,
    ''' 2 partly checked (some children checked). Clicking a node's box, or Space on the selected node, checks or
    ''' unchecks it with all its children, and the parents above take their state from their children.
    ''' </summary>
    Friend Class TriStateTreeView
        Inherits TreeView

        Private Const Unchecked As Integer = 0
        Private Const CheckedState As Integer = 1
        Private Const Mixed As Integer = 2

        Friend Sub New()
            Dim images As New ImageList With {.ImageSize = New System.Drawing.Size(16, 16)}
            For Each state In {VisualStyles.CheckBoxState.UncheckedNormal, VisualStyles.CheckBoxState.CheckedNormal, VisualStyles.CheckBoxState.MixedNormal}
                Dim bmp As New System.Drawing.Bitmap(16, 16)
                Using g = System.Drawing.Graphics.FromImage(bmp)
                    CheckBoxRenderer.DrawCheckBox(g, New System.Drawing.Point(2, 2), state)
                End Using
                images.Images.Add(bmp)
            Next
            StateImageList = images
        End Sub

        ''' <summary>Sets a parent's state from its children: all checked, none checked, or partly.</summary>
        Friend Sub InitParentState(parent As TreeNode)
            If parent Is Nothing OrElse parent.Nodes.Count = 0 Then Return
            Dim allChecked As Boolean = True
            Dim noneChecked As Boolean = True
            For Each child As TreeNode In parent.Nodes
                If child.StateImageIndex <> CheckedState Then allChecked = False
                If child.StateImageIndex <> Unchecked Then noneChecked = False
            Next
            parent.Checked = allChecked
            parent.StateImageIndex = If(allChecked, CheckedState, If(noneChecked, Unchecked, Mixed))
        End Sub

        Protected Overrides Sub OnNodeMouseClick(e As TreeNodeMouseClickEventArgs)
            MyBase.OnNodeMouseClick(e)
            If HitTest(e.Location).Location = TreeViewHitTestLocations.StateImage Then Toggle(e.Node)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Space AndAlso SelectedNode IsNot Nothing Then
                Toggle(SelectedNode)
                e.Handled = True
            End If
        End Sub

        Private Sub Toggle(node As TreeNode)
            SetState(node, node.StateImageIndex <> CheckedState)
            Dim parent As TreeNode = node.Parent
            While parent IsNot Nothing
                InitParentState(parent)
                parent = parent.Parent
            End While
        End Sub

        Private Sub SetState(node As TreeNode, isChecked As Boolean)
            node.Checked = isChecked
            node.StateImageIndex = If(isChecked, CheckedState, Unchecked)
            For Each child As TreeNode In node.Nodes
                SetState(child, isChecked)
            Next
        End Sub

    End Class

End Namespace
