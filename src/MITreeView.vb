''' <summary>
''' A tree view control that adds nothing to TreeView's own behavior.
''' </summary>
Public Class MITreeView
    Inherits TreeView
End Class
