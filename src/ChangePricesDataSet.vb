''' <summary>
''' The data of the price list and revaluation documents.
''' </summary>
Public Class ChangePricesDataSet
    Inherits DataSet

    Public Sub New()
        Throw New NotImplementedException("Database: issue 3")
    End Sub

    Public ReadOnly Property MyCompany As MyCompanyDataTable
    Public ReadOnly Property ItemPrices As ItemPricesDataTable

    Public Class MyCompanyDataTable
        Inherits DataTable
        Public Function NewMyCompanyRow() As MyCompanyRow
            Throw New NotImplementedException("Database: issue 3")
        End Function
    End Class

    Public Class ItemPricesDataTable
        Inherits DataTable
        Public Function NewItemPricesRow() As ItemPricesRow
            Throw New NotImplementedException("Database: issue 3")
        End Function
    End Class

    Public Class MyCompanyRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property CompanyName As String
        Public Property MOL As String
        Public Property Bulstat As String
        Public Property City As String
        Public Property Address As String
        Public Property Phone As String
        Public Property Fax As String
        Public Property Email As String
        Public Property VatID As String
        Public Property BankCode As String
        Public Property BankName As String
        Public Property BankAccount As String
        Public Property Note1 As String
        Public Property Note2 As String
        Public Property UserName As String
    End Class

    Public Class ItemPricesRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Code As String
        Public Property Name As String
        Public Property Measure As String
        Public Property VATPercent As Double
        Public Property PriceOut1 As Double
        Public Property PriceOut2 As Double
        Public Property PriceOut3 As Double
        Public Property PriceOut4 As Double
        Public Property PriceOut5 As Double
        Public Property PriceOut6 As Double
        Public Property PriceOut7 As Double
        Public Property PriceOut8 As Double
        Public Property PriceOut9 As Double
        Public Property PriceOut10 As Double
        Public Property OldPriceOut1 As Double
        Public Property OldPriceOut2 As Double
        Public Property OldPriceOut3 As Double
        Public Property OldPriceOut4 As Double
        Public Property OldPriceOut5 As Double
        Public Property OldPriceOut6 As Double
        Public Property OldPriceOut7 As Double
        Public Property OldPriceOut8 As Double
        Public Property OldPriceOut9 As Double
        Public Property OldPriceOut10 As Double
        Public Property SelectedPrice As Double
        Public Property OldSelectedPrice As Double
        Public Property Qtty As Decimal
    End Class

End Class
