''' <summary>
''' The computed tax table of the USA-style documents.
''' </summary>
Public Class USADocumentsDataSet
    Inherits DataSet

    ''' <summary>
    ''' The table Tax: the document's Total, its SubTotal without tax and the currency symbol.
    ''' </summary>
    Public Class TaxDataTable
        Inherits DataTable

        ''' <summary>
        ''' Names the table Tax and adds its three columns; a new row starts with DBNull in each
        ''' until a value is set.
        ''' </summary>
        Public Sub New()
            MyBase.New("Tax")
            Columns.Add("Total", GetType(Decimal))
            Columns.Add("SubTotal", GetType(Decimal))
            Columns.Add("CurrencySymbol", GetType(String))
        End Sub

        ''' <summary>
        ''' NewRow builds its row through NewRowFromBuilder below, so the cast to TaxRow holds for
        ''' each row of this table.
        ''' </summary>
        Public Function NewTaxRow() As TaxRow
            Return CType(NewRow(), TaxRow)
        End Function

        Public Sub AddTaxRow(ByVal row As TaxRow)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Makes this table create TaxRow objects, which gives the typed properties below.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TaxRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(TaxRow)
        End Function
    End Class

    Public Class TaxRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property Total As Decimal
            Get
                ' Set Total before reading it: a new row's Total is DBNull, which CDec cannot
                ' convert.
                Return CDec(Me("Total"))
            End Get
            Set(ByVal value As Decimal)
                Me("Total") = value
            End Set
        End Property
        ''' <summary>
        ''' Write-only; SubTotal and CurrencySymbol are read back through the row's column indexer.
        ''' </summary>
        Public WriteOnly Property SubTotal As Decimal
            Set(ByVal value As Decimal)
                Me("SubTotal") = value
            End Set
        End Property
        Public WriteOnly Property CurrencySymbol As String
            Set(ByVal value As String)
                Me("CurrencySymbol") = value
            End Set
        End Property
    End Class

End Class
