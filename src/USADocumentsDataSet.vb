''' <summary>
''' The computed tax table of the USA-style documents.
''' </summary>
Public Class USADocumentsDataSet
    Inherits DataSet

    Public Class TaxDataTable
        Inherits DataTable
        Public Function NewTaxRow() As TaxRow
            Throw New NotImplementedException("Database: issue 3")
        End Function
        Public Sub AddTaxRow(ByVal row As TaxRow)
            Throw New NotImplementedException("Database: issue 3")
        End Sub
    End Class

    Public Class TaxRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Total As Decimal
        Public Property SubTotal As Decimal
        Public Property CurrencySymbol As String
    End Class

End Class
