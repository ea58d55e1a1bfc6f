''' <summary>
''' The data of the price list and revaluation documents: the company block (MyCompany) and one
''' row a good with its new and old prices (ItemPrices). The rows' properties are only written:
''' the documents read the columns.
''' </summary>
Public Class ChangePricesDataSet
    Inherits DataSet

    ''' <summary>
    ''' Creates the two tables and adds them to Tables in this order, MyCompany first and ItemPrices
    ''' second, so each table is reachable both through its property and by its table name in the
    ''' data set.
    ''' </summary>
    Public Sub New()
        DataSetName = "ChangePricesDataSet"
        MyCompany = New MyCompanyDataTable
        ItemPrices = New ItemPricesDataTable
        Tables.Add(MyCompany)
        Tables.Add(ItemPrices)
    End Sub

    ''' <summary>
    ''' Both properties are assigned once, in the constructor, and refer to the same table objects
    ''' held in Tables, so rows added through either property are rows of this data set.
    ''' </summary>
    Public ReadOnly Property MyCompany As MyCompanyDataTable
    Public ReadOnly Property ItemPrices As ItemPricesDataTable

    ''' <summary>
    ''' The column of CompanyName is named Company, as in the registration table and in the other
    ''' documents' MyCompany, so that rows imported from registration fill it.
    ''' </summary>
    Public Class MyCompanyDataTable
        Inherits DataTable

        ''' <summary>
        ''' Every column is a String, and each name here must match the name a MyCompanyRow setter
        ''' writes; a DataRow indexed by a column name the table lacks throws ArgumentException.
        ''' </summary>
        Public Sub New()
            MyBase.New("MyCompany")
            For Each name As String In {"Company", "MOL", "Bulstat", "City", "Address", "Phone", "Fax", "Email", "VatID",
                                        "BankCode", "BankName", "BankAccount", "Note1", "Note2", "UserName"}
                Columns.Add(name, GetType(String))
            Next
        End Sub

        ''' <summary>
        ''' The cast holds because NewRow builds the row through the NewRowFromBuilder override
        ''' below; the returned row stays detached until it is passed to Rows.Add.
        ''' </summary>
        Public Function NewMyCompanyRow() As MyCompanyRow
            Return CType(NewRow(), MyCompanyRow)
        End Function

        ''' <summary>
        ''' DataTable creates each of its rows through this method, including rows added from value
        ''' arrays or imported, so every row of the table is a MyCompanyRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New MyCompanyRow(builder)
        End Function

        ''' <summary>
        ''' DataTable uses the returned type when it allocates row arrays, for example for Select
        ''' results, so those arrays hold MyCompanyRow elements.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(MyCompanyRow)
        End Function
    End Class

    Public Class ItemPricesDataTable
        Inherits DataTable

        ''' <summary>
        ''' Builds 27 columns: three String columns, three Double columns, ten pairs of Double price
        ''' columns, and Qtty last.
        ''' </summary>
        Public Sub New()
            MyBase.New("ItemPrices")
            For Each name As String In {"Code", "Name", "Measure"}
                Columns.Add(name, GetType(String))
            Next
            For Each name As String In {"VATPercent", "SelectedPrice", "OldSelectedPrice"}
                Columns.Add(name, GetType(Double))
            Next
            ' The pairs are interleaved, so the column order runs PriceOut1, OldPriceOut1,
            ' PriceOut2 and so on; for i = 3 the loop adds PriceOut3 and then OldPriceOut3, the
            ' columns that the matching setters of ItemPricesRow write.
            For i As Integer = 1 To 10
                Columns.Add("PriceOut" & i, GetType(Double))
                Columns.Add("OldPriceOut" & i, GetType(Double))
            Next
            ' Qtty is a Decimal column while every price column is a Double, and each setter's
            ' parameter type matches its column's type.
            Columns.Add("Qtty", GetType(Decimal))
        End Sub

        ''' <summary>
        ''' The cast holds for the same reason as in MyCompanyDataTable, because this table
        ''' overrides NewRowFromBuilder.
        ''' </summary>
        Public Function NewItemPricesRow() As ItemPricesRow
            Return CType(NewRow(), ItemPricesRow)
        End Function

        ''' <summary>
        ''' Ensures that every row this table creates or imports is an ItemPricesRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ItemPricesRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(ItemPricesRow)
        End Function
    End Class

    Public Class MyCompanyRow
        Inherits DataRow

        ''' <summary>
        ''' The constructor is Friend, so outside this assembly rows are created only by the table,
        ''' through NewMyCompanyRow or NewRow.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        ''' <summary>
        ''' Setters exist only to fill the row; a column whose setter is never called keeps DBNull,
        ''' which is what a document reading that column gets.
        ''' </summary>
        Public WriteOnly Property CompanyName As String
            Set(ByVal value As String)
                Me("Company") = value
            End Set
        End Property
        Public WriteOnly Property MOL As String
            Set(ByVal value As String)
                Me("MOL") = value
            End Set
        End Property
        Public WriteOnly Property Bulstat As String
            Set(ByVal value As String)
                Me("Bulstat") = value
            End Set
        End Property
        Public WriteOnly Property City As String
            Set(ByVal value As String)
                Me("City") = value
            End Set
        End Property
        Public WriteOnly Property Address As String
            Set(ByVal value As String)
                Me("Address") = value
            End Set
        End Property
        Public WriteOnly Property Phone As String
            Set(ByVal value As String)
                Me("Phone") = value
            End Set
        End Property
        Public WriteOnly Property Fax As String
            Set(ByVal value As String)
                Me("Fax") = value
            End Set
        End Property
        Public WriteOnly Property Email As String
            Set(ByVal value As String)
                Me("Email") = value
            End Set
        End Property
        Public WriteOnly Property VatID As String
            Set(ByVal value As String)
                Me("VatID") = value
            End Set
        End Property
        Public WriteOnly Property BankCode As String
            Set(ByVal value As String)
                Me("BankCode") = value
            End Set
        End Property
        Public WriteOnly Property BankName As String
            Set(ByVal value As String)
                Me("BankName") = value
            End Set
        End Property
        Public WriteOnly Property BankAccount As String
            Set(ByVal value As String)
                Me("BankAccount") = value
            End Set
        End Property
        Public WriteOnly Property Note1 As String
            Set(ByVal value As String)
                Me("Note1") = value
            End Set
        End Property
        Public WriteOnly Property Note2 As String
            Set(ByVal value As String)
                Me("Note2") = value
            End Set
        End Property
        Public WriteOnly Property UserName As String
            Set(ByVal value As String)
                Me("UserName") = value
            End Set
        End Property
    End Class

    Public Class ItemPricesRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        ''' <summary>
        ''' As in MyCompanyRow, every property only writes its column, and any price or text column
        ''' left unset stays DBNull.
        ''' </summary>
        Public WriteOnly Property Code As String
            Set(ByVal value As String)
                Me("Code") = value
            End Set
        End Property
        Public WriteOnly Property Name As String
            Set(ByVal value As String)
                Me("Name") = value
            End Set
        End Property
        Public WriteOnly Property Measure As String
            Set(ByVal value As String)
                Me("Measure") = value
            End Set
        End Property
        Public WriteOnly Property VATPercent As Double
            Set(ByVal value As Double)
                Me("VATPercent") = value
            End Set
        End Property
        ''' <summary>
        ''' PriceOut1 to PriceOut10 each write the column of the same number added by the loop in
        ''' the ItemPricesDataTable constructor; a setter for a number outside 1 to 10 would have no
        ''' column to write.
        ''' </summary>
        Public WriteOnly Property PriceOut1 As Double
            Set(ByVal value As Double)
                Me("PriceOut1") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut2 As Double
            Set(ByVal value As Double)
                Me("PriceOut2") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut3 As Double
            Set(ByVal value As Double)
                Me("PriceOut3") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut4 As Double
            Set(ByVal value As Double)
                Me("PriceOut4") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut5 As Double
            Set(ByVal value As Double)
                Me("PriceOut5") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut6 As Double
            Set(ByVal value As Double)
                Me("PriceOut6") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut7 As Double
            Set(ByVal value As Double)
                Me("PriceOut7") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut8 As Double
            Set(ByVal value As Double)
                Me("PriceOut8") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut9 As Double
            Set(ByVal value As Double)
                Me("PriceOut9") = value
            End Set
        End Property
        Public WriteOnly Property PriceOut10 As Double
            Set(ByVal value As Double)
                Me("PriceOut10") = value
            End Set
        End Property
        ''' <summary>
        ''' OldPriceOut1 to OldPriceOut10 write the old value of the price with the same number, so
        ''' a document can place each new price beside its old one.
        ''' </summary>
        Public WriteOnly Property OldPriceOut1 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut1") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut2 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut2") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut3 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut3") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut4 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut4") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut5 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut5") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut6 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut6") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut7 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut7") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut8 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut8") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut9 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut9") = value
            End Set
        End Property
        Public WriteOnly Property OldPriceOut10 As Double
            Set(ByVal value As Double)
                Me("OldPriceOut10") = value
            End Set
        End Property
        ''' <summary>
        ''' SelectedPrice and OldSelectedPrice are separate columns from the ten numbered prices,
        ''' and they hold the new and old value of the selected price.
        ''' </summary>
        Public WriteOnly Property SelectedPrice As Double
            Set(ByVal value As Double)
                Me("SelectedPrice") = value
            End Set
        End Property
        Public WriteOnly Property OldSelectedPrice As Double
            Set(ByVal value As Double)
                Me("OldSelectedPrice") = value
            End Set
        End Property
        ''' <summary>
        ''' The value is stored as a Decimal, matching the Decimal type of the Qtty column.
        ''' </summary>
        Public WriteOnly Property Qtty As Decimal
            Set(ByVal value As Decimal)
                Me("Qtty") = value
            End Set
        End Property
    End Class

End Class
