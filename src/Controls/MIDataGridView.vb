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

        ''' <summary>
        ''' Mono gives the cells the default font when the grid is made and keeps it; here they
        ''' follow the grid's font, which comes from its window, as they do under .NET. Mono also
        ''' draws a cell's text only in a row at least 6 pixels taller than the font (the first row
        ''' draws a border more), so lower rows are raised to that.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            DefaultCellStyle.Font = Font
            RowTemplate.Height = Math.Max(RowTemplate.Height, Font.Height + 6)
        End Sub

        ''' <summary>
        ''' Mono's combo cells over a lookup table show the stored value, open on the first entry and
        ''' store the text chosen; here they show the text of the stored value, open on it and store
        ''' the value of the chosen text, as they do under .NET.
        ''' </summary>
        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            Dim entry As DataRow = LookupEntry(e.ColumnIndex, e.Value, True)
            If entry IsNot Nothing Then
                e.Value = entry(CType(Columns(e.ColumnIndex), DataGridViewComboBoxColumn).DisplayMember)
                e.FormattingApplied = True
            End If
            MyBase.OnCellFormatting(e)
        End Sub

        Protected Overrides Sub OnEditingControlShowing(ByVal e As DataGridViewEditingControlShowingEventArgs)
            If TypeOf e.Control Is ComboBox AndAlso LookupEntry(CurrentCell.ColumnIndex, CurrentCell.Value, True) IsNot Nothing Then
                CType(e.Control, ComboBox).SelectedValue = CurrentCell.Value
            End If
            MyBase.OnEditingControlShowing(e)
        End Sub

        Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex > -1 AndAlso LookupEntry(e.ColumnIndex, Me(e.ColumnIndex, e.RowIndex).Value, True) Is Nothing Then
                Dim entry As DataRow = LookupEntry(e.ColumnIndex, Me(e.ColumnIndex, e.RowIndex).Value, False)
                If entry IsNot Nothing Then
                    Me(e.ColumnIndex, e.RowIndex).Value = entry(CType(Columns(e.ColumnIndex), DataGridViewComboBoxColumn).ValueMember)
                    Return
                End If
            End If
            MyBase.OnCellValueChanged(e)
        End Sub

        ''' <summary>
        ''' Mono starts a new item of the list as soon as the placeholder row is entered, commits it or
        ''' starts a second one on the next move, and the empty items stay in the data. Here the
        ''' placeholder stays a placeholder.
        ''' </summary>
        Protected Overrides Sub OnUserAddedRow(ByVal e As DataGridViewRowEventArgs)
        End Sub

        ''' <summary>
        ''' Under .NET a bound grid that loses the focus (to the Save button, say) hands its edited
        ''' row to the list; Mono keeps the row in edit, and a save then misses the edit.
        ''' </summary>
        Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
            MyBase.OnValidating(e)
            If Not e.Cancel AndAlso DataSource IsNot Nothing Then BindingContext(DataSource, DataMember).EndCurrentEdit()
        End Sub

        ''' <summary>
        ''' The row of a combo column's lookup table whose value (or shown text) equals the given one.
        ''' </summary>
        Private Function LookupEntry(ByVal columnIndex As Integer, ByVal value As Object, ByVal byValue As Boolean) As DataRow
            Dim column As DataGridViewComboBoxColumn = If(columnIndex > -1, TryCast(Columns(columnIndex), DataGridViewComboBoxColumn), Nothing)
            If column Is Nothing OrElse Not TypeOf column.DataSource Is DataTable OrElse value Is Nothing Then Return Nothing
            Dim member As String = If(byValue, column.ValueMember, column.DisplayMember)
            Return CType(column.DataSource, DataTable).Rows.Cast(Of DataRow).FirstOrDefault(Function(entry) entry(member).ToString() = value.ToString())
        End Function

    End Class

End Namespace
