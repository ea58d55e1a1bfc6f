Namespace Controls

    Public Class MIDataGridView
        Inherits DataGridView

        Public Enum DataGridViewType
            NormalWindow
            InnersWindow
        End Enum

        ''' <summary>
        ''' Whether the grid stands alone in its window or inside another control.
        ''' </summary>
        Public Property Type As DataGridViewType

    End Class

End Namespace
