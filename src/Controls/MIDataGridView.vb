Imports System.ComponentModel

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
            If e.RowIndex > -1 AndAlso LookupEntry(e.ColumnIndex, StoredValue(e), True) Is Nothing Then
                Dim entry As DataRow = LookupEntry(e.ColumnIndex, StoredValue(e), False)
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
        ''' Mono keeps the placeholder row out of the list, so a value stored in it has nowhere to go
        ''' and the edit stays open. Here the list first gets a new item, which the grid is not told
        ''' of: the placeholder stands for that item when the value is stored, and Mono then keeps
        ''' the row and puts a new placeholder below it.
        ''' </summary>
        Protected Overrides Sub OnCellValidating(ByVal e As DataGridViewCellValidatingEventArgs)
            MyBase.OnCellValidating(e)
            Dim source As BindingSource = TryCast(DataSource, BindingSource)
            If Not e.Cancel AndAlso e.RowIndex = NewRowIndex AndAlso source IsNot Nothing AndAlso Convert.ToString(e.FormattedValue) <> String.Empty Then
                source.RaiseListChangedEvents = False
                CType(CType(source.List, IBindingList).AddNew(), IEditableObject).EndEdit()
                source.RaiseListChangedEvents = True
            End If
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
        ''' A cell's value; in the placeholder row, which shows none, the value of the item that the
        ''' row stands for while a value entered in it is stored (see OnCellValidating).
        ''' </summary>
        Private Function StoredValue(ByVal e As DataGridViewCellEventArgs) As Object
            Dim item As DataRowView = If(e.RowIndex = NewRowIndex, TryCast(Rows(e.RowIndex).DataBoundItem, DataRowView), Nothing)
            Return If(item Is Nothing, Me(e.ColumnIndex, e.RowIndex).Value, item(Columns(e.ColumnIndex).DataPropertyName))
        End Function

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
