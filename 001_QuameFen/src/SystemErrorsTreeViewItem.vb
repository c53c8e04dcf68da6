' A TreeViewItem subclass adding no members, distinguished only by its type.
Imports System.Windows.Controls

Public Class SystemErrorsTreeViewItem
    Inherits TreeViewItem
End Class
