Imports Telbebex.Common
Imports Telbebex.Common.CommonModule
Imports Telbebex.Data

''' <summary>
''' DocumentsSource against the test database (loaded from Schema.sql) with the rows each test
''' inserts. Sale 1 sells 2 x G1 at 10.00 + 2.00 VAT (20%) and 3 x G2 at 5.00 + 0.45 VAT (9%).
''' </summary>
Public Class DocumentsSourceTests

    ''' <summary>
    ''' The rows every document needs (company, user, store, partners, goods, lots, currency,
    ''' payment type, the system row) and sale 1; then the given statements.
    ''' </summary>
    Friend Shared Function SampleDatabase(ParamArray statements() As String) As Database
        ' Each test builds its own database. The base rows go in first and the caller's statements
        ' follow in order, so a caller may update or alter what the base rows set up.
        Dim db = NewDatabase()
        ' Later tests rely on these values: the store holds 4 + 6 = 10 of G1 and 7 of G2;
        ' PriceOut2 is 12 for G1 and 6 for G2; G2's GroupID is -2; group 0101 sits under 01;
        ' partner 2's Note2 'OSS=DE' marks the OSS customer; sale 1 has Acct 1.
        For Each sql As String In {
            "INSERT INTO `system` (ID) VALUES (1)",
            "INSERT INTO registration (ID, Company, Bulstat, TaxNo, BankAcct, IsDefault) VALUES (1, 'Telbebex Ltd', '200000001', 'BG200000001', 'BG80BNBG96611020345678', -1)",
            "INSERT INTO users (ID, Code, Name, Name2) VALUES (1, 'U1', 'Ivan', 'Ivan Petrov')",
            "INSERT INTO objects (ID, Code, Name, Name2) VALUES (1, 'S1', 'Store', 'Main store')",
            "INSERT INTO partners (ID, Code, Company, Bulstat) VALUES (1, 'P1', 'Client Ltd', '100000001')",
            "INSERT INTO partners (ID, Code, Company, Note2) VALUES (2, 'P2', 'Kunde GmbH', 'OSS=DE')",
            "INSERT INTO vatgroups (ID, Code, Name, VATValue) VALUES (1, 'A', '20%', 20), (2, 'B', '9%', 9)",
            "INSERT INTO goodsgroups (ID, Code) VALUES (1, '01'), (2, '0101')",
            "INSERT INTO goods (ID, Code, Name, Measure1, TaxGroup, GroupID, PriceIn, PriceOut1, PriceOut2) VALUES (1, 'G1', 'Apples', 'kg', 1, 1, 6, 10, 12), (2, 'G2', 'Bread', 'pcs', 2, -2, 3, 5, 6)",
            "INSERT INTO store (GoodID, Qtty) VALUES (1, 4), (1, 6), (2, 7)",
            "INSERT INTO lots (ID, SerialNo) VALUES (1, '')",
            "INSERT INTO currencies (ID, Currency) VALUES (1, 'BGN')",
            "INSERT INTO paymenttypes (ID, Name, PaymentMethod) VALUES (1, 'Cash', 1), (2, 'Bank', 2)",
            "INSERT INTO operationtype (ID, en) VALUES (2, 'Sale')",
            "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VatOut, CurrencyID, LotID, Date, UserRealTime) VALUES " &
            "(2, 1, 1, 1, 1, 1, 2, 6, 10, 2, 1, 1, '2024-03-15', '2024-03-15 10:20:00'), (2, 1, 2, 1, 1, 1, 3, 3, 5, 0.45, 1, 1, '2024-03-15', '2024-03-15 10:20:00')"}.Concat(statements)
            ' Each statement runs in turn, and its scalar result is ignored.
            db.ExecuteScalar(sql)
        Next
        Return db
    End Function

    ''' <summary>
    ''' The country, Bulgaria unless given, is set before DocumentsSource is built from the
    ''' configuration.
    ''' </summary>
    Private Shared Function NewSource(ByVal db As Database, Optional ByVal country As TCountry = TCountry.Bulgaria) As DocumentsSource
        Dim config = NewConfiguration(db)
        config.Country = country
        Return New DocumentsSource(db, config)
    End Function

    <Fact>
    Public Sub GetReceiptDataBuildsTheSale()
        Dim data As DataSet = NewSource(SampleDatabase()).GetReceiptData(TOperType.Sale, 1)

        Assert.Equal("Telbebex Ltd", data.Tables("MyCompany").Rows(0)("Company"))
        Assert.Equal("Client Ltd", data.Tables("Partner").Rows(0)("Company"))
        Dim header As DataRow = data.Tables("OperationHeader").Rows.Cast(Of DataRow).Single()
        Assert.Equal(1, CInt(header("ReceiptNo")))
        ' Dates in the Bulgarian header come back as day.month.year strings.
        Assert.Equal("15.03.2024", header("ReceiptDate"))
        Assert.Equal("Main store", header("ObjectName"))
        ' OperatorName here is the user's Name2, while the advance-payment and price-change tests
        ' expect Name.
        Assert.Equal("Ivan Petrov", header("OperatorName"))
        ' 40.35 = 2 × (10 + 2) + 3 × (5 + 0.45) = 24 + 16.35.
        Assert.Equal(40.35, CDbl(header("Total")), 2)
        Dim lines = data.Tables("OperationDetails").Rows.Cast(Of DataRow).ToList()
        Assert.Equal({"G1", "G2"}, lines.Select(Function(r) CStr(r("GoodsCode"))))
        ' Each line's gross amount is recomputed from its own columns as Qtty × (PriceOut +
        ' VatOut), rounded to 2 places.
        Assert.Equal({24.0, 16.35}, lines.Select(Function(r) Math.Round(CDbl(r("Qtty")) * (CDbl(r("PriceOut")) + CDbl(r("VatOut"))), 2)))
        Assert.Equal({20.0, 9.0}, lines.Select(Function(r) CDbl(r("VATPercent"))))
        ' Sorting by VATPercent descending fixes the order at 20% before 9%, whatever row order
        ' the source produces.
        Dim groups = data.Tables("VatGroups").Rows.Cast(Of DataRow).OrderByDescending(Function(r) r("VATPercent")).ToList()
        Assert.Equal({"20%", "9%"}, groups.Select(Function(r) CStr(r("Name"))))
        ' SubTotal is the net amount per group: 2 × 10 = 20 and 3 × 5 = 15.
        Assert.Equal({20.0, 15.0}, groups.Select(Function(r) CDbl(r("SubTotal"))))
        ' VATSubTotal is 2 × 2 = 4 and 3 × 0.45 = 1.35, rounded because 1.35 is not exact in
        ' Double.
        Assert.Equal({4.0, 1.35}, groups.Select(Function(r) Math.Round(CDbl(r("VATSubTotal")), 2)))
        Assert.Equal(1, data.Tables("Configuration").Rows.Count)
    End Sub

    ''' <summary>
    ''' A database that allows NULL in partners.Note2 may hold it; the partner is not an OSS one.
    ''' </summary>
    <Fact>
    Public Sub GetReceiptDataTakesAPartnerWhoseNote2IsNull()
        ' The ALTER lets Note2 hold NULL, and then partner 1 is given one.
        Dim db = SampleDatabase("ALTER TABLE partners MODIFY Note2 VARCHAR(255) NULL", "UPDATE partners SET Note2 = NULL WHERE ID = 1")
        Try
            Dim data As DataSet = NewSource(db).GetReceiptData(TOperType.Sale, 1)
            Assert.Equal("Client Ltd", data.Tables("Partner").Rows(0)("Company"))
            ' Both VAT groups are still built; the names are sorted so the check does not depend
            ' on row order.
            Assert.Equal({"20%", "9%"}, data.Tables("VatGroups").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).OrderBy(Function(n) n))
        Finally
            ' The UPDATE must come first so that no NULL remains when the column becomes NOT NULL
            ' again. The Finally restores the column even when an assertion fails.
            db.ExecuteScalar("UPDATE partners SET Note2 = '' WHERE Note2 IS NULL")
            db.ExecuteScalar("ALTER TABLE partners MODIFY Note2 VARCHAR(255) NOT NULL DEFAULT ''")
        End Try
    End Sub

    ''' <summary>
    ''' A MOL transfer's rows are stored as a transfer between stores (OperType 6).
    ''' </summary>
    <Fact>
    Public Sub GetReceiptDataReadsAMOLTransferFromTheStoreTransferRows()
        ' One OperType 6 row with Acct 5: 2 of G1 with PriceIn 6, PriceOut 10 and VatOut 2.
        Dim db = SampleDatabase("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VatOut, CurrencyID, LotID, Date) VALUES " &
                                "(6, 5, 1, 1, 1, 1, 2, 6, 10, 2, 1, 1, '2024-03-17')")

        Dim data As DataSet = NewSource(db).GetReceiptData(TOperType.TransferBetweenMOL, 5)
        Dim header As DataRow = data.Tables("OperationHeader").Rows.Cast(Of DataRow).Single()
        ' Place comes from the store's Name2, and ReceiptsInfo joins the Acct and the operation
        ' date as "Acct / date".
        Assert.Equal({"Main store", "5 / 17.03.2024"}, {header("Place"), header("ReceiptsInfo")})
        ' 12 matches 2 × PriceIn 6; PriceOut plus VAT over both pieces would give 24.
        Assert.Equal(12.0, CDbl(header("Total")), 2)
        Assert.Equal("Client Ltd", data.Tables("Partner").Rows(0)("Company"))
    End Sub

    <Fact>
    Public Sub GetReceiptDataBuildsTheUSAStyleSetForGreece()
        ' A payment row for sale 1 fills the payments table, whose CurrentDate is expected as
        ' month/day/year while DocDate stays day.month.year.
        Dim db = SampleDatabase("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type, Date) VALUES (1, 2, 1, 40.35, 1, 1, 1, '2024-03-15')")
        Dim data As DataSet = NewSource(db, TCountry.Greece).GetReceiptData(TOperType.Sale, 1)

        Assert.Equal("Telbebex Ltd", data.Tables("MyCompany").Rows(0)("Company"))
        ' In the Greek set the sale's partner sits in Vendor, and DocumentDetails Total is the net
        ' line amount, 20 and 15.
        Assert.Equal("Client Ltd", data.Tables("Vendor").Rows(0)("Company"))
        Assert.Equal("15.03.2024", data.Tables("DocumentHeader").Rows(0)("DocDate"))
        Assert.Equal({20.0, 15.0}, data.Tables("DocumentDetails").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Total"))))
        Assert.Equal(2, data.Tables("TaxRates").Rows.Count)
        Assert.Equal("03/15/2024", data.Tables("payments").Rows(0)("CurrentDate"))
        Assert.Equal("Sale", data.Tables("payments").Rows(0)("OperationType"))
        Dim tax As DataRow = data.Tables("Tax").Rows(0)
        ' Tax Total 40.35 is the gross amount and SubTotal 35 = 20 + 15 is the net amount, both
        ' read as Decimal.
        Assert.Equal({40.35D, 35D}, {CDec(tax("Total")), CDec(tax("SubTotal"))})
    End Sub

    <Fact>
    Public Sub GetInvoiceDataLooksUpTheSaleTogetherWithTheReturnFromClient()
        ' Sale 1 and return Acct 2 (one G1 back, Qtty -1) share invoice number 0000000007 in
        ' documents, with DocumentType 0 and 1. The payment's EndDate supplies the due date.
        Dim db = SampleDatabase(
            "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VatOut, CurrencyID, LotID, Date) VALUES (14, 2, 1, 1, 1, 1, -1, 6, 10, 2, 1, 1, '2024-03-16')",
            "INSERT INTO documents (Acct, OperType, InvoiceNumber, DocumentType, InvoiceDate, PaymentType) VALUES (1, 2, '0000000007', 0, '2024-03-16', 2), (2, 14, '0000000007', 1, '2024-03-16', 2)",
            "INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type, EndDate) VALUES (1, 2, 1, 40.35, 1, 1, 1, '2024-03-30')")
        Dim documents = NewSource(db)

        ' Looked up as a return, the number still gathers both operations: ReceiptsInfo lists Acct
        ' 1 and 2, the details hold 2 + 1 = 3 lines, and the total is 40.35 - 12 = 28.35.
        Dim data As DataSet = documents.GetInvoiceData(TOperType.ReturnFromClient, "0000000007", False, 0, False)
        Dim header As DataRow = data.Tables("OperationHeader").Rows(0)
        Assert.Equal("0000000007", header("InvoiceNo"))
        Assert.Equal("16.03.2024", header("InvoiceDate"))
        Assert.Equal("1 / 15.03.2024, 2 / 16.03.2024", header("ReceiptsInfo"))
        Assert.Equal(28.35, CDbl(header("Total")), 2)
        Assert.Equal(3, data.Tables("OperationDetails").Rows.Count)
        ' PaymentType comes from documents.PaymentType 2, which is Bank, and DueDate from
        ' payments.EndDate.
        Assert.Equal("Bank", data.Tables("Payment").Rows(0)("PaymentType"))
        Assert.Equal("30.03.2024", data.Tables("Payment").Rows(0)("DueDate"))

        ' Grouped, the returned apple is netted against the sold ones.
        Dim grouped As DataSet = documents.GetInvoiceData(TOperType.Sale, "0000000007", True, 0, False)
        ' Grouping sums per good: G1 gives 2 + (-1) = 1 and G2 gives 3.
        Assert.Equal({1.0, 3.0}, grouped.Tables("OperationDetails").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Qtty"))))
    End Sub

    <Fact>
    Public Sub GetInvoiceDataForOSSAcceptsOnlySaleAndAdvanceInvCreditNote()
        ' Partner 2 is the OSS customer. Sale Acct 3 carries VatOut 1.9 on 10 and 0.95 on 5, both
        ' 19%, and credit note Acct 4 (OperType 24) takes back one G1.
        Dim db = SampleDatabase(
            "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceOut, VatOut, CurrencyID, LotID, Date) VALUES " &
            "(2, 3, 1, 2, 1, 1, 1, 10, 1.9, 1, 1, '2024-03-17'), (2, 3, 2, 2, 1, 1, 2, 5, 0.95, 1, 1, '2024-03-17'), (24, 4, 1, 2, 1, 1, -1, 10, 1.9, 1, 1, '2024-03-18')",
            "INSERT INTO documents (Acct, OperType, InvoiceNumber, DocumentType, InvoiceDate) VALUES (3, 2, '0000000008', 3, '2024-03-17'), (4, 24, '0000000009', 4, '2024-03-18')")
        Dim documents = NewSource(db)

        ' The last argument is True in every call of this test and False in the other
        ' GetInvoiceData calls of this class.
        Dim data As DataSet = documents.GetInvoiceData(TOperType.Sale, "0000000008", False, 0, True)
        Assert.Equal("0000000008", data.Tables("OperationHeader").Rows(0)("InvoiceNo"))
        ' Both lines carry 19% (German VAT) in their prices, whatever their goods' tax groups say.
        Assert.Equal("19.00%", data.Tables("VatGroups").Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal({19.0, 19.0}, data.Tables("OperationDetails").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("VATPercent"))))

        Dim note As DataSet = documents.GetInvoiceData(TOperType.AdvanceInvCreditNote, "0000000009", False, 0, True)
        ' -1 × (10 + 1.9) = -11.9.
        Assert.Equal(-11.9, CDbl(note.Tables("OperationHeader").Rows(0)("Total")), 2)

        ' A return from client is refused with NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Sub() documents.GetInvoiceData(TOperType.ReturnFromClient, "0000000008", False, 0, True))
    End Sub

    <Fact>
    Public Sub GetReceivedInvoiceDataTakesOnlyThePartnersDocuments()
        ' Two purchases share supplier number 4711: Acct 5 from partner 1 and Acct 6 from partner
        ' 2.
        Dim db = SampleDatabase(
            "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, VatIn, CurrencyID, LotID, Date) VALUES " &
            "(1, 5, 1, 1, 1, 1, 10, 6, 1.2, 1, 1, '2024-03-10'), (1, 5, 2, 1, 1, 1, 20, 3, 0.27, 1, 1, '2024-03-10'), (1, 6, 1, 2, 1, 1, 1, 6, 1.2, 1, 1, '2024-03-11')",
            "INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate) VALUES (5, 1, '4711', '2024-03-09'), (6, 1, '4711', '2024-03-11')")

        ' The third argument 1 selects the partner, so only Acct 5's document is read.
        Dim data As DataSet = NewSource(db).GetReceivedInvoiceData(TOperType.ReceiptSupplier, "4711", 1, False)
        Assert.Equal("Client Ltd", data.Tables("Partner").Rows(0)("Company"))
        ' InvoiceDate is taken from documents, one day before the operations' own date.
        Assert.Equal("09.03.2024", data.Tables("OperationHeader").Rows(0)("InvoiceDate"))
        ' Price holds PriceIn, 6 and 3; partner 2's line does not appear.
        Assert.Equal({6.0, 3.0}, data.Tables("OperationDetails").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Price"))))
    End Sub

    <Fact>
    Public Sub GetPaymentDataReadsThePaidSumWhenNoAmountIsGiven()
        ' Two payments on sale 1 add up to 30 + 10.35 = 40.35.
        Dim db = SampleDatabase("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type, EndDate) VALUES " &
                                "(1, 2, 1, 30, 1, 1, 1, '2024-03-30'), (1, 2, 1, 10.35, 1, 1, 1, '2024-03-30')")
        Dim documents = NewSource(db)

        ' An amount of -1 makes GetPaymentData sum the recorded payments; a real amount such as
        ' 12.5 is used as given.
        Assert.Equal(40.35, CDbl(documents.GetPaymentData(TOperType.Sale, 1, -1).Tables("Payment").Rows(0)("PaidAmount")), 2)
        Dim data As DataSet = documents.GetPaymentData(TOperType.Sale, 1, 12.5)
        Assert.Equal(12.5, CDbl(data.Tables("Payment").Rows(0)("PaidAmount")), 2)
        ' Both payments have Type 1, and paymenttypes row 1 is Cash.
        Assert.Equal("Cash", data.Tables("Payment").Rows(0)("PaymentType"))
    End Sub

    <Fact>
    Public Sub GetAdvancePaymentDataTakesThePartnerFromPayments()
        ' Two advance-payment rows on Acct 8 (OperType 21), 100 each, one with Mode 1 and one with
        ' Mode -1.
        Dim db = SampleDatabase("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Type, Date, EndDate, UserID, ObjectID) VALUES " &
                                "(8, 21, 1, 100, 1, 1, 1, '2024-03-20', '2024-03-20', 1, 1), (8, 21, 1, 100, -1, 1, 1, '2024-03-20', '2024-03-20', 1, 1)")

        Dim data As DataSet = NewSource(db).GetAdvancePaymentData(8)
        Assert.Equal("Client Ltd", data.Tables("Partner").Rows(0)("Company"))
        Dim header As DataRow = data.Tables("OperationHeader").Rows(0)
        Assert.Equal(8, CInt(header("ReceiptNo")))
        Assert.Equal("20.03.2024", header("ReceiptDate"))
        ' OperatorName here is the user's Name, not Name2 as on the sale receipt.
        Assert.Equal("Ivan", header("OperatorName"))
        Dim payment As DataRow = data.Tables("Payment").Rows(0)
        ' PaidAmount and AdvancePayment are each 100: neither the sum 200 nor the difference 0 of
        ' the two rows.
        Assert.Equal(100.0, CDbl(payment("PaidAmount")), 2)
        Assert.Equal(100.0, CDbl(payment("AdvancePayment")), 2)
    End Sub

    <Fact>
    Public Sub GetChangePricesDataListsTheEditedGoods()
        Dim db = SampleDatabase()
        Dim goods As New DataSet
        ' Ordering by ID makes Rows(0) G1.
        db.FillDataset("SELECT * FROM goods ORDER BY ID", goods, {"goods"})
        ' Only the DataSet changes; the database still holds 12.
        goods.Tables(0).Rows(0)("PriceOut2") = 13.2

        Dim data As DataSet = NewSource(db).GetChangePricesData(goods)
        Assert.Equal("Telbebex Ltd", data.Tables("MyCompany").Rows(0)("Company"))
        Assert.Equal("Ivan", data.Tables("MyCompany").Rows(0)("UserName"))
        Dim apples As DataRow = data.Tables("ItemPrices").Rows(0)
        ' SelectedPrice is the edited 13.2 and OldSelectedPrice is the stored 12. VATPercent 20
        ' comes from group A, and Qtty 10 is the store's 4 + 6.
        Assert.Equal({13.2, 12.0, 20.0, 10.0}, {CDbl(apples("SelectedPrice")), CDbl(apples("OldSelectedPrice")), CDbl(apples("VATPercent")), CDbl(apples("Qtty"))})
        ' Both rows of the passed table are listed, though only G1's price changed.
        Assert.Equal(2, data.Tables("ItemPrices").Rows.Count)
    End Sub

    <Fact>
    Public Sub GetRevaluationPrintDataSetTakesTheGroupWithOrWithoutItsSubgroups()
        Dim documents = NewSource(SampleDatabase())
        ' Group 1 has code 01, and group 2's code 0101 starts with it.
        Dim group As New TGroupResult With {.ID = 1, .Code = "01"}

        Dim withSubgroups As DataSet = documents.GetRevaluationPrintDataSet("PriceOut2", "PriceOut2", TRevaluation.BySetPercent, 25, group, True, 0)
        Assert.Equal("Telbebex Ltd", withSubgroups.Tables("MyCompany").Rows(0)("Company"))
        Dim rows = withSubgroups.Tables("ItemPrices").Rows.Cast(Of DataRow).OrderBy(Function(r) r("Code")).ToList()
        Assert.Equal({"G1", "G2"}, rows.Select(Function(r) CStr(r("Code"))))
        ' OldSelectedPrice is PriceOut2 raised by 25%: 12 × 1.25 = 15 and 6 × 1.25 = 7.5.
        Assert.Equal({15.0, 7.5}, rows.Select(Function(r) CDbl(r("OldSelectedPrice"))))
        ' Qtty sums the store rows per good, 4 + 6 = 10 and 7, and comes back as Decimal.
        Assert.Equal({10D, 7D}, rows.Select(Function(r) CDec(r("Qtty"))))

        Dim withoutSubgroups As DataSet = documents.GetRevaluationPrintDataSet("PriceOut2", "PriceOut2", TRevaluation.BySetPercent, 25, group, False, 0)
        ' Without subgroups only G1, whose GroupID is 1, is taken; G2 carries -2.
        Assert.Equal("G1", withoutSubgroups.Tables("ItemPrices").Rows.Cast(Of DataRow).Single()("Code"))
    End Sub

End Class
