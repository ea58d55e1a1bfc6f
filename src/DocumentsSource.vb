' Turns stored operations into the DataSets behind printed documents: receipts, payments, advance
' payments, invoices, received invoices and price-change lists. Each public entry point first
' resolves the accounts, dates, partners and operator of a document, and most then hand these to
' GetDocumentData. GetDocumentData fills the MyCompany, Partner, OperationHeader, Payment,
' VatGroups, Configuration and OperationDetails tables and finishes with AddLogoColumn, which adds
' the logo and, in two countries, a QR image. Receipts and payments for Greece, Macedonia and
' Canada go through GetUSADocumentData instead. The paidAmount, paymentDocNo and objectPriceGroup
' fields outlive a single call and shape queries built later on the same instance.
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports Telbebex.Common
Imports Telbebex.Data
Imports Telbebex.Setup
Imports Telbebex.Resources
Imports System.IO
Imports Telbebex.QRCode

Public Class DocumentsSource

    ''' <summary>
    ''' Runs every query here. Its Execute and Fill methods bind each '?' placeholder to the
    ''' parameter array by position, so each array built below must list its values in the same
    ''' order as the placeholders in its SQL.
    ''' </summary>
    Private dbConnection As Telbebex.Data.Database
    ''' <summary>
    ''' Supplies the country, VAT and price settings, active user, database type and logo path.
    ''' These decide which SQL variant is generated and which price each total is taken at.
    ''' </summary>
    Private config As Telbebex.Setup.Configuration
    ''' <summary>
    ''' Amount to print as paid. -1 means none was given, and GetPaymentStatement then sums the
    ''' payments table instead. Only GetPaymentData and GetAdvancePaymentData assign it and nothing
    ''' resets it, so later documents printed through the same instance see the last value set.
    ''' </summary>
    Private paidAmount As Double = -1
    ''' <summary>
    ''' Payment document number for the header's SrcDocID column. It replaces MIN(o.SrcDocID) only
    ''' when the country is Ukraine and the value is above -1, and only GetPaymentData assigns it.
    ''' </summary>
    Private paymentDocNo As Long = -1
    ''' <summary>
    ''' Suffix of the goods price column, such as "3" for PriceOut3, used when a MOL transfer is
    ''' priced by group sale price. It is Nothing until GetObjectPriceGroup first queries it; after
    ''' that the cached value is reused for every later document on this instance.
    ''' </summary>
    Private objectPriceGroup As String
    ''' <summary>
    ''' Holds documents type
    ''' </summary>
    Private docType As CommonModule.TDocumentType

    ''' <summary>
    ''' Keeps the connection and configuration for all later queries; no database work happens until
    ''' a Get method is called.
    ''' </summary>
    Public Sub New(ByVal dbConn As Telbebex.Data.Database, ByVal cfg As Telbebex.Setup.Configuration)
        dbConnection = dbConn
        config = cfg
    End Sub

    ''' <summary>
    ''' Collects every operation account printed under one invoice number and passes them to
    ''' GetDocumentData as an invoice. Sales and client returns are searched together, as are
    ''' supplier receipts and supplier returns; the OSS path searches one operation type with the
    ''' OSS document type. The lists gathered here become parallel arrays, where entry i of the
    ''' dates and partner arrays belongs to account i.
    ''' </summary>
    Public Function GetInvoiceData(ByVal operType As CommonModule.TOperType, ByVal docNumber As String, ByVal groupData As Boolean, ByVal partnerID As Long, ByVal isOSS As Boolean) As DataSet

        Dim acctNumbers As New List(Of Integer)
        Dim dates As New List(Of Date)
        Dim partnerIDs As New List(Of Integer)
        Dim operatorID As Integer
        ' Stays Nothing unless exactly one account matched. In that case GetDocumentData takes the
        ' company registration of that account's operator instead of the active user's.
        Dim invoiceOperatorID As Integer?

        ' The default order matches the six placeholders of the non-OSS query: two operation
        ' types, the invoice number, then three invoice document types. For a type outside the two
        ' pairs, the same type fills both OperType slots, so IN (?, ?) acts as a single equality.
        Dim params As Object() = New Object() {CInt(operType), CInt(operType), docNumber, CInt(TDocumentType.InvoiceSales), CInt(TDocumentType.InvCreditNote), CInt(TDocumentType.InvDebitNote)}

        ' Either member of a pair expands to both types, so printing from a return finds the sale
        ' accounts of the same invoice, and vice versa.
        If operType = TOperType.Sale Or operType = TOperType.ReturnFromClient Then
            params = New Object() {CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient), docNumber, CInt(TDocumentType.InvoiceSales), CInt(TDocumentType.InvCreditNote), CInt(TDocumentType.InvDebitNote)}

        ElseIf operType = TOperType.ReceiptSupplier OrElse operType = TOperType.ReturnToSupplier Then
            params = New Object() {CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier), docNumber, CInt(TDocumentType.InvoiceSales), CInt(TDocumentType.InvCreditNote), CInt(TDocumentType.InvDebitNote)}
        End If
        Dim SQL As String

        ' OSS invoices use a three-parameter query with one operation type and the OSS document
        ' type. Any other operation type throws NotImplementedException; it is raised before the
        ' Try below and so reaches the caller.
        If isOSS Then
            Select Case operType
                Case TOperType.Sale
                    params = New Object() {CInt(TOperType.Sale), docNumber, CInt(TDocumentType.InvoiceOSS)}
                    SQL = "SELECT Acct FROM documents WHERE OperType = ? AND InvoiceNumber = ? AND DocumentType = ?"
                Case TOperType.AdvanceInvCreditNote
                    params = New Object() {CInt(TOperType.AdvanceInvCreditNote), docNumber, CInt(TDocumentType.InvCreditNoteOSS)}
                    SQL = "SELECT Acct FROM documents WHERE OperType = ? AND InvoiceNumber = ? AND DocumentType = ?"
                Case Else
                    Throw New NotImplementedException("Invoicing of current opertype is not possible!")
            End Select
        Else
            SQL = "SELECT Acct FROM documents WHERE OperType IN (?, ?) AND InvoiceNumber = ? AND DocumentType IN (?, ?, ?)"
        End If

        ' Any database error from here on is swallowed, and GetDocumentData still runs with
        ' whatever the lists hold. Empty arrays are replaced there by a single account 0 and
        ' today's date.
        Try
            Dim reader As IDataReader = dbConnection.ExecuteReader(SQL, params)

            ' All account numbers are read and the reader is closed before the per-account lookups
            ' below open their own readers.
            Do While reader.Read
                acctNumbers.Add(reader!Acct)
            Loop
            reader.Close()
            For Each num In acctNumbers
                ' Parameters are rebuilt for each account with the same pairing rule as the first
                ' query, so the operation lookup covers both types of the pair.
                params = New Object() {CInt(operType), CInt(operType), num}
                If operType = TOperType.Sale Or operType = TOperType.ReturnFromClient Then
                    params = New Object() {CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient), num}

                ElseIf operType = TOperType.ReceiptSupplier OrElse operType = TOperType.ReturnToSupplier Then
                    params = New Object() {CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier), num}
                End If

                ' OSS lines are looked up under the single operation type that was passed in.
                If isOSS Then
                    params = New Object() {CInt(operType), num}
                    SQL = "SELECT [Date], PartnerID, OperatorID FROM operations WHERE OperType = ? AND Acct = ? GROUP BY [Date], PartnerID, OperatorID"
                Else
                    SQL = "SELECT [Date], PartnerID, OperatorID FROM operations WHERE OperType IN (?, ?) AND Acct = ? GROUP BY [Date], PartnerID, OperatorID"
                End If
                reader = dbConnection.ExecuteReader(SQL, params)
                ' Only the first grouped row is kept. If an account has no operation row, nothing
                ' is added, and the dates and partner arrays become shorter than the account
                ' array, which GetDocumentData indexes in step.
                If reader.Read() Then
                    dates.Add(reader!date)
                    partnerIDs.Add(reader!partnerID)
                    ' Overwritten on each pass. It is used below only when a single account was
                    ' found, so at that point it belongs to that account.
                    operatorID = reader!operatorID
                End If
                reader.Close()
            Next
            If acctNumbers.Count = 1 Then
                invoiceOperatorID = operatorID
            End If

        Catch ex As Exception
        End Try

        ' Called even after a failed lookup. isInvoice is True, so totals come from
        ' GetInvoiceTotal and the header query joins on the invoice number.
        Return GetDocumentData(operType, acctNumbers.ToArray, dates.ToArray, partnerIDs.ToArray, True, groupData, docNumber, invoiceOperatorID)

    End Function

    ''' <summary>
    ''' Prints a received invoice. Only accounts whose documents row carries this invoice number and
    ''' whose operations belong to the given partner are taken, so the same number recorded under
    ''' another partner is left out. Dates, partners and the single-operator rule are then gathered
    ''' as in GetInvoiceData.
    ''' </summary>
    Public Function GetReceivedInvoiceData(ByVal operType As CommonModule.TOperType, ByVal docNumber As String, ByVal partnerID As Integer, ByVal groupData As Boolean) As DataSet

        Dim acctNumbers As New List(Of Integer)
        Dim dates As New List(Of Date)
        Dim partnerIDs As New List(Of Integer)
        Dim operatorID As Integer
        Dim invoiceOperatorID As Integer?

        Dim params As Object()
        Dim SQL As String

        ' operType and partnerID are written into the SQL as numbers; only the invoice number is a
        ' bound parameter. The join returns one row per matching operation line, so an account
        ' with several lines is added to acctNumbers once per line.
        SQL = "SELECT o.Acct FROM (SELECT OperType, Acct, InvoiceNumber FROM documents WHERE OperType = " & operType & " AND InvoiceNumber = ?) d, " & _
              "operations o WHERE d.OperType = " & operType & " AND d.Acct = o.Acct AND o.PartnerID = " & partnerID
        Try
            Dim reader As IDataReader = dbConnection.ExecuteReader(SQL, New Object() {docNumber})

            Do While reader.Read
                acctNumbers.Add(reader!Acct)
            Loop
            reader.Close()
            For Each num In acctNumbers
                params = New Object() {CInt(operType), CInt(operType), num}
                If operType = TOperType.Sale Or operType = TOperType.ReturnFromClient Then
                    params = New Object() {CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient), num}

                ElseIf operType = TOperType.ReceiptSupplier Or operType = TOperType.ReturnToSupplier Then
                    params = New Object() {CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier), num}
                End If

                ' Unlike GetInvoiceData, there is no OSS variant here; the paired IN form is used
                ' for every operation type.
                SQL = "SELECT [Date], PartnerID, OperatorID FROM operations WHERE OperType IN (?, ?) AND Acct = ? GROUP BY [Date], PartnerID, OperatorID"
                reader = dbConnection.ExecuteReader(SQL, params)
                If reader.Read() Then
                    dates.Add(reader!date)
                    partnerIDs.Add(reader!partnerID)
                    operatorID = reader!operatorID
                End If
                reader.Close()
            Next
            If acctNumbers.Count = 1 Then
                invoiceOperatorID = operatorID
            End If

        Catch ex As Exception
        End Try

        ' Passed as an invoice, so the header query also filters on docNumber as InvoiceNumber.
        Return GetDocumentData(operType, acctNumbers.ToArray, dates.ToArray, partnerIDs.ToArray, _
            True, groupData, docNumber, invoiceOperatorID)

    End Function

    ''' <summary>
    ''' Prints a single receipt-type document. Greece, Macedonia and Canada use the
    ''' GetUSADocumentData layout. Elsewhere, the date, partner and operator are read with three
    ''' scalar queries, and GetDocumentData is called with one account, no grouping and no invoice
    ''' number.
    ''' </summary>
    Public Function GetReceiptData(ByVal operType As CommonModule.TOperType, ByVal docNumber As Integer) As DataSet

        Dim dates(0) As Date
        Dim partnerID(0) As Integer
        Dim operatorID As Integer

        If config.Country = TCountry.Greece Or config.Country = TCountry.Macedonia Or config.Country = TCountry.Canada Then
            Return GetUSADocumentData(operType, docNumber)
        Else
            ' Each of the three scalar queries returns the value from the first row of the
            ' account's lines, looked up under the stored operation type.
            dates(0) = dbConnection.ExecuteScalar("SELECT [Date] FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {GetStoredOperType(operType), docNumber})

            partnerID(0) = dbConnection.ExecuteScalar("SELECT PartnerID FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {GetStoredOperType(operType), docNumber})

            operatorID = dbConnection.ExecuteScalar("SELECT OperatorID FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {GetStoredOperType(operType), docNumber})

            ' operatorID is passed as a value, so the header's company registration follows this
            ' document's operator rather than the active user.
            Return GetDocumentData(operType, New Integer() {docNumber}, dates, partnerID, _
                                   False, False, String.Empty, operatorID)
        End If

    End Function

    ''' <summary>
    ''' Prints a payment document. It records the paid amount and payment document number in the
    ''' instance fields before branching, because GetDocumentData reads them later through
    ''' GetPaymentStatement and the Ukrainian SrcDocID rule.
    ''' </summary>
    Public Function GetPaymentData(ByVal operType As CommonModule.TOperType, ByVal docNumber As Integer, ByVal paidAmount As Double, Optional ByVal paymentDocNo As Long = -1) As DataSet

        Dim dates(0) As Date
        Dim partnerID(0) As Integer
        Dim operatorID As Integer

        ' Me. is required because the parameters have the same names as the fields they are copied
        ' into.
        Me.paidAmount = paidAmount
        Me.paymentDocNo = paymentDocNo
        If config.Country = TCountry.Greece Or config.Country = TCountry.Macedonia Or config.Country = TCountry.Canada Then
            Return GetUSADocumentData(operType, docNumber)
        Else
            ' Unlike GetReceiptData, these lookups use operType as given, without the
            ' GetStoredOperType mapping.
            dates(0) = dbConnection.ExecuteScalar("SELECT [Date] FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {CInt(operType), docNumber})

            partnerID(0) = dbConnection.ExecuteScalar("SELECT PartnerID FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {CInt(operType), docNumber})

            operatorID = dbConnection.ExecuteScalar("SELECT OperatorID FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {CInt(operType), docNumber})

            Return GetDocumentData(operType, New Integer() {docNumber}, dates, partnerID, False, False, String.Empty, operatorID)
        End If

    End Function

    ''' <summary>
    ''' Prints an advance payment. The partner comes from the payments table, while the date and
    ''' operator come from operations under the AdvancePayment type; there is no country branch.
    ''' paymentDocNo keeps whatever value it had.
    ''' </summary>
    Public Function GetAdvancePaymentData(ByVal docNumber As Integer, Optional ByVal paidAmount As Double = -1) As DataSet

        Dim dates(0) As Date
        Dim partnerID(0) As Integer
        Dim operatorID As Integer

        ' The default -1 makes GetPaymentStatement sum the paid payments from the database instead
        ' of printing a given amount.
        Me.paidAmount = paidAmount

        partnerID(0) = dbConnection.ExecuteScalar("SELECT PartnerID FROM payments WHERE OperType = ? AND Acct = ?", _
            New Object() {CInt(TOperType.AdvancePayment), docNumber})

        dates(0) = dbConnection.ExecuteScalar("SELECT [Date] FROM operations WHERE OperType = ? AND Acct = ?", _
            New Object() {CInt(TOperType.AdvancePayment), docNumber})

        operatorID = dbConnection.ExecuteScalar("SELECT OperatorID FROM operations WHERE OperType = ? AND Acct = ?", _
                New Object() {CInt(TOperType.AdvancePayment), docNumber})

        ' GetDocumentData takes its AdvancePayment branches: the partner comes from payments with
        ' Mode = 1, the header from the payments table, and no VAT amount is spelled out in words.
        Return GetDocumentData(TOperType.AdvancePayment, New Integer() {docNumber}, dates, partnerID, False, False, String.Empty, operatorID)

    End Function

    ''' <summary>
    ''' Turns the rows of a price-editing form into a typed ChangePricesDataSet. It adds one
    ''' MyCompany row per matching registration row and one ItemPrices row per form row, pairing
    ''' each row's current prices with the values it had before editing. The argument is only read.
    ''' </summary>
    Public Function GetChangePricesData(ByRef changePricesFormDataSet As DataSet) As DataSet
        Dim dsChangePrices As New ChangePricesDataSet
        Dim rowMyCompany As ChangePricesDataSet.MyCompanyRow
        Dim rowItemPrices As ChangePricesDataSet.ItemPricesRow

        ' The ID that config.GetObjectRegID returns for the active user selects the registration
        ' row. A value of 0 or less falls back to the registration flagged IsDefault = -1.
        Dim companyID As Integer = config.GetObjectRegID(config.ActiveUserID)

        Dim selectStatement As String

        If companyID > 0 Then
            selectStatement = "ID = " & companyID
        Else
            selectStatement = "IsDefault = -1"
        End If

        ' UserName comes from a subquery on the active user, whose ID is written into the SQL as a
        ' number, so every company row carries the same name.
        Dim SQL As String = "SELECT Company, MOL, Bulstat, City, Address, Phone, Fax, Email, TaxNo AS VatID, BankCode, " & _
            "BankName, BankAcct AS BankAccount, Note1, Note2, " & _
            " (SELECT Name FROM users WHERE ID=" & config.ActiveUserID & ") AS UserName" & _
            " FROM registration" & _
            " WHERE " & selectStatement

        ' Every matching registration row is added, so MyCompany can hold several rows if more
        ' than one is flagged as default.
        Dim reader As IDataReader = dbConnection.ExecuteReader(SQL)
        Do While reader.Read
            rowMyCompany = dsChangePrices.MyCompany.NewMyCompanyRow
            rowMyCompany.CompanyName = reader!Company.ToString
            rowMyCompany.MOL = reader!MOL.ToString
            rowMyCompany.Bulstat = reader!Bulstat.ToString
            rowMyCompany.City = reader!City.ToString
            rowMyCompany.Address = reader!Address.ToString
            rowMyCompany.Phone = reader!Phone.ToString
            rowMyCompany.Fax = reader!Fax.ToString
            rowMyCompany.Email = reader!Email.ToString
            rowMyCompany.VatID = reader!VatID.ToString
            rowMyCompany.BankCode = reader!BankCode.ToString
            rowMyCompany.BankName = reader!BankName.ToString
            rowMyCompany.BankAccount = reader!BankAccount.ToString
            rowMyCompany.Note1 = reader!Note1.ToString
            rowMyCompany.Note2 = reader!Note2.ToString
            rowMyCompany.UserName = reader!UserName.ToString
            dsChangePrices.MyCompany.Rows.Add(rowMyCompany)
        Loop
        reader.Close()

        ' Only the first table of the form's DataSet is read. It must carry the Code, Name,
        ' TaxGroup, ID and PriceOut1 to PriceOut10 columns.
        For Each dataRow As DataRow In changePricesFormDataSet.Tables(0).Rows
            rowItemPrices = dsChangePrices.ItemPrices.NewItemPricesRow

            ' CStr and CDbl throw on DBNull, so every form row needs values in Code, Name and all
            ' ten price columns.
            rowItemPrices.Code = CStr(dataRow("Code"))
            rowItemPrices.Name = CStr(dataRow("Name"))
            ' One scalar query per item fetches the VAT rate of the item's tax group, whose ID is
            ' written into the SQL.
            rowItemPrices.VATPercent = dbConnection.ExecuteScalar("SELECT VATValue FROM VATGroups WHERE ID = " & dataRow("TaxGroup").ToString)
            rowItemPrices.PriceOut1 = CDbl(dataRow("PriceOut1")) : rowItemPrices.PriceOut2 = CDbl(dataRow("PriceOut2"))
            rowItemPrices.PriceOut3 = CDbl(dataRow("PriceOut3")) : rowItemPrices.PriceOut4 = CDbl(dataRow("PriceOut4"))
            rowItemPrices.PriceOut5 = CDbl(dataRow("PriceOut5")) : rowItemPrices.PriceOut6 = CDbl(dataRow("PriceOut6"))
            rowItemPrices.PriceOut7 = CDbl(dataRow("PriceOut7")) : rowItemPrices.PriceOut8 = CDbl(dataRow("PriceOut8"))
            rowItemPrices.PriceOut9 = CDbl(dataRow("PriceOut9")) : rowItemPrices.PriceOut10 = CDbl(dataRow("PriceOut10"))

            ' Original versions give the prices as they were loaded before editing. A row that was
            ' added and never accepted has no original version, and reading it throws.
            rowItemPrices.OldPriceOut1 = CDbl(dataRow("PriceOut1", DataRowVersion.Original))
            rowItemPrices.OldPriceOut2 = CDbl(dataRow("PriceOut2", DataRowVersion.Original))
            rowItemPrices.OldPriceOut3 = CDbl(dataRow("PriceOut3", DataRowVersion.Original))
            rowItemPrices.OldPriceOut4 = CDbl(dataRow("PriceOut4", DataRowVersion.Original))
            rowItemPrices.OldPriceOut5 = CDbl(dataRow("PriceOut5", DataRowVersion.Original))
            rowItemPrices.OldPriceOut6 = CDbl(dataRow("PriceOut6", DataRowVersion.Original))
            rowItemPrices.OldPriceOut7 = CDbl(dataRow("PriceOut7", DataRowVersion.Original))
            rowItemPrices.OldPriceOut8 = CDbl(dataRow("PriceOut8", DataRowVersion.Original))
            rowItemPrices.OldPriceOut9 = CDbl(dataRow("PriceOut9", DataRowVersion.Original))
            rowItemPrices.OldPriceOut10 = CDbl(dataRow("PriceOut10", DataRowVersion.Original))

            ' The selected price is fixed to the PriceOut2 column, both current and original.
            rowItemPrices.SelectedPrice = CDbl(dataRow("PriceOut2")) : rowItemPrices.OldSelectedPrice = CDbl(dataRow("PriceOut2", DataRowVersion.Original))
            ' Stock is summed over every store location; a failed lookup contributes 0.
            rowItemPrices.Qtty = CDec(GetItemQuantityForAllLocations(CInt(dataRow("ID"))))

            dsChangePrices.ItemPrices.Rows.Add(rowItemPrices)
        Next

        Return dsChangePrices

    End Function

    ''' <summary>
    ''' Previews a price revaluation with SELECT statements only. The revalued price is computed
    ''' inside the query by GetPriceRevaluationColumn and returned in a ChangePricesDataSet, where
    ''' targetPrice names the goods price column being changed, such as "PriceOut3". Goods can be
    ''' limited to a group, a group and its subgroups, or a single good.
    ''' </summary>
    Public Function GetRevaluationPrintDataSet(ByVal targetPrice As String, ByVal sourcePrice As String, _
                                               ByVal revaluation As CommonModule.TRevaluation, ByVal revaluationValue As Double, _
                                               ByVal selectedGroupInfo As CommonModule.TGroupResult, ByVal inclSubGroups As Boolean, _
                                               ByVal goodID As Integer) As DataSet
        Dim SQL As String
        Dim subgrSelectCode, goodSelectCode As String


        Dim dsChangePrices As New ChangePricesDataSet
        Dim rowItemPrices As ChangePricesDataSet.ItemPricesRow

        Dim companyID As Integer = config.GetObjectRegID(config.ActiveUserID)

        Dim selectStatement As String

        If companyID > 0 Then
            selectStatement = "ID = " & companyID
        Else
            selectStatement = "IsDefault = -1"
        End If

        Try
            SQL = String.Format("SELECT Company, MOL, Bulstat, City, Address, Phone, Fax, Email, TaxNo AS VatID, BankCode, " & _
            "BankName, BankAcct AS BankAccount, Note1, Note2, (SELECT Name FROM users WHERE ID={0}) AS UserName" & _
            " FROM registration" & _
            " WHERE {1}", config.ActiveUserID, selectStatement)

            ' ImportRow copies each registration row into the typed MyCompany table by matching
            ' column names.
            Dim myCompanyDataSet As DataSet = dbConnection.ExecuteDataset(SQL)

            For Each row As DataRow In myCompanyDataSet.Tables(0).Rows
                dsChangePrices.MyCompany.ImportRow(row)
            Next

            subgrSelectCode = String.Empty

            goodSelectCode = String.Empty

            ' Group IDs are compared by absolute value on both sides, so a negative stored ID
            ' matches the selected group.
            Dim selectedGroupID As Integer = Math.Abs(selectedGroupInfo.ID)

            If selectedGroupID > 0 Then
                ' Subgroups are matched by code prefix: every group whose code starts with the
                ' selected group's code is included, the group itself among them. The code passes
                ' through ParseInputParameter before it is placed inside the LIKE literal.
                If inclSubGroups Then
                    subgrSelectCode =
                         " AND ABS(g.GroupID) IN (SELECT ID FROM goodsgroups WHERE Code LIKE '" & dbConnection.ParseInputParameter(selectedGroupInfo.Code, False) & "%')"
                Else
                    subgrSelectCode =
                         " AND ABS(g.GroupID) = " & selectedGroupID
                End If
            End If

            ' A goodID of 0 or less means no single-good filter.
            If goodID > 0 Then
                goodSelectCode =
                     " AND g.ID = " & goodID
            End If

            ' String.Format has no arguments here. The fragment ends with a comma so the ten
            ' OldPriceOut columns can follow.
            SQL = String.Format("SELECT g.Code, g.Name, g.Measure1 AS Measure, g.PriceOut1 AS PriceOut1, g.PriceOut2 AS PriceOut2, " &
                         "g.PriceOut3 AS PriceOut3, g.PriceOut4 AS PriceOut4, g.PriceOut5 AS PriceOut5, " &
                         "g.PriceOut6 AS PriceOut6, g.PriceOut7 AS PriceOut7, g.PriceOut8 AS PriceOut8, " &
                         "g.PriceOut9 AS PriceOut9, g.PriceOut10 AS PriceOut10, ")

            Dim tSQL As New StringBuilder

            ' Only the column whose name ends with the loop number gets the revaluation
            ' expression; the rest copy the current price. For targetPrice "PriceOut3",
            ' OldPriceOut3 holds the revalued price and the other nine repeat their g.PriceOut
            ' columns. "PriceOut10" ends with "0", not "1", so it matches only i = 10.
            For i As Integer = 1 To 10
                If targetPrice.EndsWith(i.ToString) Then
                    tSQL.Append(GetPriceRevaluationColumn(targetPrice, sourcePrice, revaluation, revaluationValue) & " AS OldPriceOut" & i.ToString)
                Else
                    tSQL.Append("g.PriceOut" & i.ToString & " AS OldPriceOut" & i.ToString)
                End If
                tSQL.Append(",")
            Next

            ' OldSelectedPrice carries the same revalued expression. The trailing comma leaves
            ' room for SUM(s.Qtty).
            tSQL.Append(GetPriceRevaluationColumn(targetPrice, sourcePrice, revaluation, revaluationValue) & " AS OldSelectedPrice,")
            SQL &= tSQL.ToString & " SUM(s.Qtty) AS Qtty,"

            ' targetPrice is inserted as a bare column name for SelectedPrice, the price before
            ' revaluation.
            SQL = SQL & targetPrice & " AS SelectedPrice, v.VATValue AS VATPercent"

            ' Goods are joined to store rows, so a good with no store row does not appear. All
            ' store rows of a good collapse into one row with a summed quantity. targetPrice is
            ' repeated in GROUP BY because it is selected without aggregation. An unrecognised
            ' revaluation makes the expression empty, the statement fails, and the Catch returns
            ' an empty DataSet.
            SQL &= String.Format(" FROM goods g, store s, vatgroups v WHERE s.GoodID = g.ID{0}{1} AND g.TaxGroup = v.ID GROUP BY " & _
                          "{2}, g.Code, g.Name, g.Measure1, g.PriceIn, g.PriceOut1, g.PriceOut2, " & _
                          "g.PriceOut3, g.PriceOut4, g.PriceOut5, g.PriceOut6, g.PriceOut7, " & _
                          "g.PriceOut8, g.PriceOut9, g.PriceOut10, v.VATValue", subgrSelectCode, goodSelectCode, targetPrice)

            Dim dtAllItemPrices As DataSet = dbConnection.ExecuteDataset(SQL)

            ' Each result row maps by column alias onto the typed ItemPrices row, so the aliases
            ' above must match the names read here.
            For Each dataRow As DataRow In dtAllItemPrices.Tables(0).Rows
                rowItemPrices = dsChangePrices.ItemPrices.NewItemPricesRow

                rowItemPrices.Code = CStr(dataRow("Code"))
                rowItemPrices.Name = CStr(dataRow("Name"))
                rowItemPrices.Measure = CStr(dataRow("Measure"))
                rowItemPrices.VATPercent = CDbl(dataRow("VATPercent"))

                rowItemPrices.PriceOut1 = CDbl(dataRow("PriceOut1")) : rowItemPrices.PriceOut2 = CDbl(dataRow("PriceOut2"))
                rowItemPrices.PriceOut3 = CDbl(dataRow("PriceOut3")) : rowItemPrices.PriceOut4 = CDbl(dataRow("PriceOut4"))
                rowItemPrices.PriceOut5 = CDbl(dataRow("PriceOut5")) : rowItemPrices.PriceOut6 = CDbl(dataRow("PriceOut6"))
                rowItemPrices.PriceOut7 = CDbl(dataRow("PriceOut7")) : rowItemPrices.PriceOut8 = CDbl(dataRow("PriceOut8"))
                rowItemPrices.PriceOut9 = CDbl(dataRow("PriceOut9")) : rowItemPrices.PriceOut10 = CDbl(dataRow("PriceOut10"))

                rowItemPrices.OldPriceOut1 = CDbl(dataRow("OldPriceOut1")) : rowItemPrices.OldPriceOut2 = CDbl(dataRow("OldPriceOut2"))
                rowItemPrices.OldPriceOut3 = CDbl(dataRow("OldPriceOut3")) : rowItemPrices.OldPriceOut4 = CDbl(dataRow("OldPriceOut4"))
                rowItemPrices.OldPriceOut5 = CDbl(dataRow("OldPriceOut5")) : rowItemPrices.OldPriceOut6 = CDbl(dataRow("OldPriceOut6"))
                rowItemPrices.OldPriceOut7 = CDbl(dataRow("OldPriceOut7")) : rowItemPrices.OldPriceOut8 = CDbl(dataRow("OldPriceOut8"))
                rowItemPrices.OldPriceOut9 = CDbl(dataRow("OldPriceOut9")) : rowItemPrices.OldPriceOut10 = CDbl(dataRow("OldPriceOut10"))

                rowItemPrices.SelectedPrice = CDbl(dataRow("SelectedPrice")) : rowItemPrices.OldSelectedPrice = CDbl(dataRow("OldSelectedPrice"))
                rowItemPrices.Qtty = CDec(dataRow("Qtty"))

                dsChangePrices.ItemPrices.Rows.Add(rowItemPrices)
            Next

            Return dsChangePrices


        Catch ex As Exception
            ' Returned on any error. It is a plain DataSet with no MyCompany or ItemPrices table.
            Return New DataSet
        End Try

    End Function

    ''' <summary>
    ''' Builds the SQL expression for the revalued price from the goods column targetPrice, rounded
    ''' to config.DecimalPlacesPrice places. Take a price of 100, a value of 10 and 2 places.
    ''' SubtractAmount gives 90, AddAmount 110, DivideByAmount 10 and MultiplyByAmount 1000.
    ''' SubtractPercent gives 100 / 1.1 = 90.91, AddPercent gives 100 / 0.9 = 111.11, and
    ''' BySetPercent gives 100 * 1.1 = 110.
    ''' </summary>
    Private Function GetPriceRevaluationColumn(ByVal targetPrice As String, ByVal sourcePrice As String, _
                                               ByVal revaluation As CommonModule.TRevaluation, ByVal revaluationValue As Double) As String
        Dim retVal As String = String.Empty

        Select Case revaluation
            Case CommonModule.TRevaluation.SubtractAmount
                retVal =
                    String.Format("ROUND(g.{0} - {1}, {2})", targetPrice, revaluationValue, config.DecimalPlacesPrice)
            Case CommonModule.TRevaluation.AddAmount
                retVal =
                    String.Format("ROUND(g.{0} + {1}, {2})", targetPrice, revaluationValue, config.DecimalPlacesPrice)
            Case CommonModule.TRevaluation.DivideByAmount
                ' A zero divisor yields the literal 0.0 instead of a division, so every good shows
                ' a revalued price of 0.
                If revaluationValue = 0 Then
                    retVal = "0.0"
                Else
                    retVal =
                        String.Format("ROUND(g.{0} / {1}, {2})", targetPrice, revaluationValue, config.DecimalPlacesPrice)
                End If
            Case CommonModule.TRevaluation.MultiplyByAmount
                retVal =
                    String.Format("ROUND(g.{0} * {1}, {2})", targetPrice, revaluationValue, config.DecimalPlacesPrice)
            Case CommonModule.TRevaluation.SubtractPercent
                retVal =
                    String.Format("ROUND(g.{0} / {1}, {2})", targetPrice, 1 + revaluationValue / 100, config.DecimalPlacesPrice)
            Case CommonModule.TRevaluation.AddPercent
                retVal =
                    String.Format("ROUND(g.{0} / {1}, {2})", targetPrice, 1 - revaluationValue / 100, config.DecimalPlacesPrice)
            Case CommonModule.TRevaluation.BySetPercent
                retVal =
                    String.Format("ROUND(g.{0} * {1}, {2})", targetPrice, 1 + revaluationValue / 100, config.DecimalPlacesPrice)
            ' Unknown revaluation kinds return an empty string.
            Case Else
                retVal = String.Empty
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Builds the full print DataSet for one document or a group of accounts, and the order of
    ''' steps matters. MyCompany and Partner come first, because the partner's Note2 decides the OSS
    ''' variant used by later queries. Totals come before the header, which embeds them as literals.
    ''' For non-invoice documents, totals also come before the details, so a MOL transfer priced by
    ''' group already has its price-group cache. docNumbers(0) alone drives the partner,
    ''' header-document and payment lookups.
    ''' </summary>
    Private Function GetDocumentData(ByVal operType As CommonModule.TOperType, ByVal docNumbers As Integer(), ByVal dates As Date(), ByVal partnerID As Integer(), ByVal isInvoice As Boolean, ByVal groupInvoiceData As Boolean, ByVal invoiceNumber As String, ByVal operatorID As Integer?) As DataSet

        Dim SQL As String
        Dim objDataset As New DataSet
        Dim documentTypeStr As String

        ' Empty inputs become one-element arrays of account 0, today's date and partner 0, so the
        ' queries below still have a value to bind.
        If docNumbers.Length = 0 Then
            ReDim docNumbers(0)
        End If

        If dates.Length = 0 Then
            ReDim dates(0)
            dates(0) = Date.Now.Date
        End If

        If partnerID.Length = 0 Then
            ReDim partnerID(0)
        End If

        ' Both Object arrays are sized now but filled only at the CopyTo calls below.
        ' GetParamsStatement reads only the length, so the placeholder list can be built before
        ' the values exist.
        Dim numbers(docNumbers.GetLength(0) - 1) As Object
        Dim objPartnerID(partnerID.GetLength(0) - 1) As Object

        Dim paramsStatement As String = GetParamsStatement(numbers)
        ' The operation name becomes a quoted literal column. The N prefix is added when
        ' config.DatabaseType is Msaccess, the same rule applied to the amounts in words below.
        Dim operationName As String = "'" & dbConnection.ParseInputParameter(CommonModule.GetOperationName(operType), False) & "'"

        If config.DatabaseType = TDBAccessType.Msaccess Then
            operationName = "N" & operationName
        End If

        objDataset.Tables.Clear()

        Dim hasFiscalParameters As Boolean

        ' The registration row follows the document's operator when one was passed, otherwise the
        ' active user. A registration ID of 0 or less falls back to the default row.
        Dim objectOperatorID As Integer
        If operatorID.HasValue Then
            objectOperatorID = Me.config.GetObjectRegID(operatorID.Value)
        Else
            objectOperatorID = Me.config.GetObjectRegID(config.ActiveUserID)
        End If

        Dim selectStatement As String
        If objectOperatorID > 0 Then
            selectStatement = "ID = " & objectOperatorID
        Else
            selectStatement = "IsDefault = -1"
        End If

        SQL = "SELECT Code, Company, City, MOL, Address, Phone, Fax, Email, Bulstat, TaxNo AS VatID, BankCode, " & _
            "BankName, BankAcct AS BankAccount, BankVATAcct, Note1, Note2 FROM registration" & _
            " WHERE " & selectStatement

        ' FillDataset creates the table under the given name. Later steps here, AddLogoColumn
        ' among them, read the tables by these names.
        dbConnection.FillDataset(SQL, objDataset, New String() {"MyCompany"})

        ' Advance payments take the partner from their payment with Mode = 1; every other type
        ' takes it from the operation lines. GROUP BY collapses the many lines of one document
        ' into a single partner row.
        If operType = TOperType.AdvancePayment Then
            SQL = "SELECT p.Code, p.Company, p.Company2 AS DisplayCompany, p.City, p.City2 AS DisplayCity," & _
                " p.MOL, p.MOL2 AS DisplayMOL, p.Address, p.Address2 AS DisplayAddress, p.Phone, p.Phone2 AS DisplayPhone," & _
                " p.Fax, p.Email, p.Bulstat, p.TaxNo AS VatID, p.PaymentDays, p.BankCode, p.BankName, p.BankAcct AS BankAccount," & _
                " p.BankVatName AS BankVatName, p.BankVatAcct AS BankVATAcct, p.Discount AS [Discount]," & _
                " p.CardNumber, p.Note1, p.Note2," & _
                " p.PriceGroup AS PriceGroup" & _
                " FROM partners p, payments paym" & _
                " WHERE p.ID = paym.PartnerID AND paym.Mode = 1" & _
                " AND paym.OperType = ? AND paym.Acct = ?" & _
                " GROUP BY p.Code, p.Company, p.Company2, p.City, p.City2, p.MOL, p.MOL2, p.Address," & _
                " p.Address2, p.Phone, p.Phone2, p.Fax, p.Email, p.Bulstat, p.TaxNo, p.PaymentDays," & _
                " p.BankCode, p.BankName, p.BankAcct, p.BankVatName, p.BankVatAcct, p.Discount," & _
                " p.CardNumber, p.Note1, p.Note2, p.PriceGroup"
        Else
            SQL = "SELECT p.Code, p.Company, p.Company2 AS DisplayCompany, p.City, p.City2 AS DisplayCity," & _
                " p.MOL, p.MOL2 AS DisplayMOL, p.Address, p.Address2 AS DisplayAddress, p.Phone, p.Phone2 AS DisplayPhone," & _
                " p.Fax, p.Email, p.Bulstat, p.TaxNo AS VatID, p.PaymentDays, p.BankCode, p.BankName, p.BankAcct AS BankAccount," & _
                " p.BankVatName AS BankVatName, p.BankVatAcct AS BankVATAcct, p.Discount AS [Discount]," & _
                " p.CardNumber, p.Note1, p.Note2," & _
                " p.PriceGroup AS PriceGroup" & _
                " FROM partners p, operations o" & _
                " WHERE p.ID = o.PartnerID AND o.OperType = ? AND o.Acct = ?" & _
                " GROUP BY p.Code, p.Company, p.Company2, p.City, p.City2, p.MOL, p.MOL2, p.Address," & _
                " p.Address2, p.Phone, p.Phone2, p.Fax, p.Email, p.Bulstat, p.TaxNo, p.PaymentDays," & _
                " p.BankCode, p.BankName, p.BankAcct, p.BankVatName, p.BankVatAcct, p.Discount," & _
                " p.CardNumber, p.Note1, p.Note2, p.PriceGroup"
        End If
        ' The stored operation type binds to the first placeholder and docNumbers(0) to the
        ' second. For a multi-account invoice, the partner of the first account is therefore
        ' printed.
        dbConnection.FillDataset(SQL, objDataset, New String() {"Partner"}, GetStoredOperType(operType), docNumbers(0))

        ' A partner whose Note2 starts with "OSS=" switches the document to its OSS variants. The
        ' header then filters on the OSS document type, VAT groups are derived from line prices,
        ' and the details use the OSS SQL. A missing partner row leaves the flag False.
        If (objDataset.Tables("Partner").Rows.Count > 0) Then
            hasFiscalParameters = Regex.Match(IIf(IsDBNull(objDataset.Tables("Partner").Rows(0)("Note2")), String.Empty, objDataset.Tables("Partner").Rows(0)("Note2")), "^OSS\=(.*)").Success
        End If

        Dim sumTotal, sumVATTotal As Double
        Dim sTotalEnglish, sTotal, sVATTotal As String
        Dim sbOperInvNo As New StringBuilder

        docNumbers.CopyTo(numbers, 0)
        partnerID.CopyTo(objPartnerID, 0)

        ' Invoices total all their accounts through GetInvoiceTotal and leave the second amount at
        ' 0. Other documents take the discounted total and, with hasDiscount False, the total
        ' before discounts. That second figure is spelled out in words as ToWordsNoDiscount, even
        ' though the variable holding it is named sumVATTotal.
        If isInvoice Then
            sumTotal = GetInvoiceTotal(operType, numbers)
            sumVATTotal = 0.0
        Else
            sumTotal = GetDocumentTotal(operType, numbers)
            sumVATTotal = GetDocumentTotal(operType, numbers, False)
        End If

        ' Math.Abs spells out the magnitude, so a return with a total of -150 reads as 150 in
        ' words while the Total column keeps -150. ParseInputParameter prepares the text before it
        ' is wrapped in quotes.
        sTotal = "'" & dbConnection.ParseInputParameter(NumberToText.Convert(Math.Abs(sumTotal), config.Language, config.Country), False) & "'"
        sVATTotal = "'" & dbConnection.ParseInputParameter(NumberToText.Convert(Math.Abs(sumVATTotal), config.Language, config.Country), False) & "'"

        If config.DatabaseType = TDBAccessType.Msaccess Then
            sTotal = "N" & sTotal : sVATTotal = "N" & sVATTotal
        End If

        Dim sVATAmountToWord As String = String.Empty
        ' Advance payments skip the VAT amount in words. For them, the header SELECT built below
        ' is replaced entirely, so the empty value never reaches the SQL.
        If operType <> TOperType.AdvancePayment Then
            sVATAmountToWord = "'" & dbConnection.ParseInputParameter(NumberToText.Convert(Math.Abs(VATSum(operType, numbers)), config.Language, config.Country), False) & "'"

            If config.DatabaseType = TDBAccessType.Msaccess Then
                sVATAmountToWord = "N" & sVATAmountToWord
            End If
        End If

        ' The English wording is produced whatever the configured language and country.
        sTotalEnglish = NumberToText.Convert(Math.Abs(sumTotal), TLanguage.English, TCountry.USA)

        ' Builds the ReceiptsInfo text as "account / dd.MM.yyyy" entries joined by ", ", giving
        ' for accounts 15 and 16 "15 / <date of 15>, 16 / <date of 16>". dates(i) is read for each
        ' account, so dates must be at least as long as docNumbers, or this loop throws outside
        ' any Try.
        For i As Integer = 0 To docNumbers.GetLength(0) - 1
            If i = docNumbers.GetLength(0) - 1 Then
                sbOperInvNo.Append(docNumbers(i) & " / " & dates(i).ToString("dd.MM.yyyy"))
            Else
                sbOperInvNo.Append(docNumbers(i) & " / " & dates(i).ToString("dd.MM.yyyy") & ", ")
            End If
        Next

        ' Defaults for the Place, IssuedBy and SrcDocID columns, each a SQL expression over the d
        ' or o alias. The cases below may replace them with literals.
        Dim objectFromFieldStatement As String = "d.Place"

        Dim providerName As String = "d.Provider"

        Dim SrcDocId As String = "MIN(o.SrcDocID)"

        Try

            ' A MOL transfer prints the source object's name as Place. Proformas and offers print
            ' the active user's name as IssuedBy instead of the document's provider.
            Select Case operType
                Case TOperType.TransferBetweenMOL
                    objectFromFieldStatement = GetObjectFromStatement(docNumbers(0))
                    If config.DatabaseType = TDBAccessType.Msaccess Then
                        objectFromFieldStatement = "N" & objectFromFieldStatement
                    End If
                Case TOperType.Proforma, TOperType.Offer
                    ' If the user row is missing or its name is null, this line throws, and the
                    ' Catch below blanks both columns.
                    Dim userName As String = CStr(dbConnection.ExecuteScalar("SELECT Name FROM users WHERE ID = ?", New Object() {config.ActiveUserID})).Trim
                    providerName = "'" & dbConnection.ParseInputParameter(userName, False) & "'"
            End Select

            ' For Ukrainian payments, the payment document number replaces the operation's
            ' SrcDocID.
            If config.Country = TCountry.Ukraine AndAlso paymentDocNo > -1 Then
                SrcDocId = paymentDocNo.ToString()
            End If

        Catch
            ' If either lookup fails, both columns print a single space; SrcDocId keeps whatever
            ' value it had.
            objectFromFieldStatement = "' '"
            providerName = "' '"
        End Try

        ' Header SELECT shared by the invoice and non-invoice branches. Amounts and words are
        ' embedded as the literals computed above, and the note expression supplies its own
        ' trailing comma. Dates come out as dd.mm.yyyy text through CONVERT style 104.
        SQL = String.Format("SELECT {0} AS OperationName, o.OperType, o.Acct AS ReceiptNo, CONVERT(char, o.Date, 104) AS ReceiptDate, {1}
         obj.Code AS ObjectCode, obj.Name2 AS ObjectName, u.Code AS OperatorCode, u.Name2 AS OperatorName, {2} AS SrcDocID, {3} AS Total, {4} AS ToWords, {5} AS ToWordsNoDiscount, '{6}' AS ToWordsEnglish,
         d.InvoiceNumber AS InvoiceNo, CONVERT(char, d.InvoiceDate, 104) AS InvoiceDate, CONVERT(char, d.TaxDate, 104) AS TaxDate,
         d.ExternalInvoiceNumber AS ToInvoiceDocNo, CONVERT(char, d.ExternalInvoiceDate, 104) AS ToInvoiceDate, d.Recipient, d.EGN, {7} AS IssuedBy,
         d.Reason, d.Description AS [Description], {8} AS Place, '{9}' AS ReceiptsInfo, '{10}' AS OperDescription, {11} AS VATToWords",
                            operationName, GetNoteExpression(isInvoice, operType, numbers), SrcDocId, sumTotal, sTotal, sVATTotal, sTotalEnglish, providerName, objectFromFieldStatement, sbOperInvNo.ToString, GetOperDescription(operType), sVATAmountToWord)

        ' Every header column selected without aggregation must appear here, so adding a column to
        ' the SELECT above needs the same column added to this list.
        Dim groupClause As String = " GROUP BY o.OperType, o.Acct, o.Date, obj.Code, obj.Name2, u.Code, u.Name2," & _
            " d.InvoiceNumber, d.InvoiceDate, d.TaxDate, d.ExternalInvoiceNumber, d.ExternalInvoiceDate, d.Recipient, d.EGN," & _
            " d.Provider, d.Reason, d.Description, d.Place"


        ' Derived table d holds one row per distinct document header of the first account, with
        ' MAX(Acct) as DocNo and MIN(OperType) as DocOperType for the join. It is limited to
        ' docNumbers(0), and the invoice joins require d.DocNo = o.Acct, so invoice header rows
        ' come only from the first account. The OSS variant also carries DocumentType so the
        ' invoice branch can filter on it.
        If hasFiscalParameters Then
            documentTypeStr = "(SELECT MAX(Acct) AS DocNo, MIN(OperType) AS DocOperType, InvoiceNumber, InvoiceDate, DocumentType, " & _
             " TaxDate, ExternalInvoiceNumber, ExternalInvoiceDate, Recipient, EGN, Provider, Reason, [Description], Place " & _
             " FROM documents WHERE " & GetOperTypeStatement("documents", operType, True) & _
             " AND documents.Acct = " & docNumbers(0) & _
             " GROUP BY InvoiceNumber, InvoiceDate, DocumentType, TaxDate, ExternalInvoiceNumber, ExternalInvoiceDate, Recipient, EGN, Provider, Reason, [Description], Place) d"
        Else
            documentTypeStr = "(SELECT MAX(Acct) AS DocNo, MIN(OperType) AS DocOperType, InvoiceNumber, InvoiceDate, " & _
             "TaxDate, ExternalInvoiceNumber, ExternalInvoiceDate, Recipient, EGN, Provider, Reason, [Description], Place " & _
             "FROM documents WHERE " & GetOperTypeStatement("documents", operType, True) & _
             " AND documents.Acct = " & docNumbers(0) & _
             " GROUP BY InvoiceNumber, InvoiceDate, TaxDate, ExternalInvoiceNumber, ExternalInvoiceDate, Recipient, EGN, Provider, Reason, [Description], Place) d"
        End If

        ' Invoice headers use inner joins, so an account with no matching documents row, operator
        ' or object yields no header row. The OSS variant requires the OSS credit-note type for
        ' AdvanceInvCreditNote and the OSS invoice type otherwise.
        If isInvoice Then
            If hasFiscalParameters Then
                SQL = String.Format("{0} FROM operations o, users u, objects obj, {1}
                    WHERE o.OperatorID = u.ID AND o.ObjectID = obj.ID AND d.DocOperType = o.OperType AND d.DocNo = o.Acct
                    AND d.DocumentType = {2}
                    AND {3} AND o.Acct IN ({4})
                    AND InvoiceNumber = '{5}'
                    {6}", SQL, documentTypeStr, CInt(IIf(operType = TOperType.AdvanceInvCreditNote, TDocumentType.InvCreditNoteOSS, TDocumentType.InvoiceOSS)), GetOperTypeStatement("o", operType, True), GetParamsStatement(numbers), dbConnection.ParseInputParameter(invoiceNumber, False), groupClause)
            Else
                SQL = String.Format("{0} FROM operations o, users u, objects obj, {1}
                    WHERE o.OperatorID = u.ID AND o.ObjectID = obj.ID AND d.DocOperType = o.OperType AND d.DocNo = o.Acct
                    AND {2} AND o.Acct IN ({3})
                    AND InvoiceNumber = '{4}'
                    {5}", SQL, documentTypeStr, GetOperTypeStatement("o", operType, True), GetParamsStatement(numbers), dbConnection.ParseInputParameter(invoiceNumber, False), groupClause)
            End If

            ' numbers fills the o.Acct IN placeholders. The invoice number is embedded as a
            ' literal, not bound as a parameter.
            dbConnection.FillDataset(SQL, objDataset, New String() {"OperationHeader"}, numbers)
        Else
            ' Non-invoice headers use LEFT JOINs, so a header row still appears when the operator,
            ' object or documents row is missing.
            If operType <> TOperType.AdvancePayment Then
                SQL = String.Format("{0} FROM ((operations o LEFT JOIN users u ON o.OperatorID = u.ID) LEFT JOIN objects obj ON o.ObjectID = obj.ID) " & _
                    "LEFT JOIN {1} ON (d.DocOperType = o.OperType AND d.DocNo = o.Acct) " & _
                    "WHERE {2} AND o.Acct = ? {3}", SQL, documentTypeStr, GetOperTypeStatement("o", operType, True), groupClause)
            Else
                ' Advance payments use their own SELECT over payments. The format string never
                ' references {0}, so the shared header built above is dropped, and most columns
                ' are blank literals.
                SQL = String.Format("SELECT paym.OperType, paym.Acct AS ReceiptNo, " & _
                    "CONVERT(char, paym.Date, 104) AS ReceiptDate, " & _
                    "obj.Name AS ObjectName, u.Code AS OperatorCode, " & _
                    "u.Name AS OperatorName, 0 AS SrcDocID, " & _
                    "0 AS Total, " & _
                    "' ' AS ToWords, " & _
                    "' ' AS ToWordsNoDiscount, " & _
                    "' ' AS ToWordsEnglish, " & _
                    "' ' AS InvoiceNo, " & _
                    "' ' AS InvoiceDate, " & _
                    "' ' AS TaxDate, " & _
                    "' ' AS ToInvoiceDocNo, " & _
                    "' ' AS ToInvoiceDate, " & _
                    "' ' AS Recipient, " & _
                    "' ' AS EGN , " & _
                    "' ' AS IssuedBy, " & _
                    "' ' AS Reason, " & _
                    "' ' AS [Description], " & _
                    "' ' AS Place, " & _
                    "' ' AS ReceiptsInfo, " & _
                    "' ' AS OperDescription, " & _
                    "' ' AS VATToWords " & _
                    "FROM ((payments paym LEFT JOIN users u ON paym.UserID = u.ID) LEFT JOIN objects obj ON paym.ObjectID = obj.ID) " & _
                    "LEFT JOIN {1} ON (d.DocOperType = paym.OperType AND d.DocNo = paym.Acct) " & _
                    "WHERE {2} AND paym.Acct = ? " & _
                    "GROUP BY paym.OperType, paym.Acct, paym.Date, obj.Name, u.Code, u.Name", SQL, documentTypeStr, GetOperTypeStatement("paym", operType, True))
            End If

            ' Every non-invoice header binds only the first account.
            dbConnection.FillDataset(SQL, objDataset, New String() {"OperationHeader"}, docNumbers(0))
        End If

        ' Payment rows are grouped by due date, so a document with several due dates yields
        ' several rows. The literal columns from GetPaymentStatement are identical in each row.
        SQL = String.Format("SELECT CONVERT(char, p.EndDate, 104) AS DueDate, MIN(pt.Name) AS PaymentType, " & _
                            "MAX(pt.PaymentMethod) AS PaymentMethod, {0} FROM payments p, paymenttypes pt " & _
                            "WHERE p.Type = pt.ID AND {1} AND p.Acct = ? GROUP BY p.EndDate, p.OperType, p.Acct", _
                            GetPaymentStatement(operType, numbers, objPartnerID), GetOperTypeStatement("p", operType))

        ' Bound to docNumbers(0), so only the first account's payments are listed.
        dbConnection.FillDataset(SQL, objDataset, New String() {"Payment"}, docNumbers(0))

        ' For invoices, the payment type comes from the documents table. The column is made
        ' writable first so the value can be overwritten in place.
        If isInvoice AndAlso objDataset.Tables("Payment").Rows.Count > 0 Then
            objDataset.Tables("Payment").Columns("PaymentType").ReadOnly = False
            GetPaymentTypeFromDocuments(operType, numbers, objDataset.Tables("Payment").Rows(0))
        End If

        ' Regular documents group VAT by the tax group of each good. OSS documents group by the
        ' rate implied by each line's prices rather than by the goods' tax groups.
        If Not hasFiscalParameters Then
            SQL = String.Format("SELECT vg.Name, vg.VATValue AS VATPercent, " &
                                "SUM(o.Qtty * o.PriceOut) AS SubTotal, SUM(o.Qtty * o.VatOut) AS VATSubTotal " &
                                "FROM vatgroups vg, operations o, goods g " &
                                "WHERE vg.ID = g.TaxGroup AND g.ID = o.GoodID AND {0} AND o.Acct IN ({1}) " &
                                "GROUP BY vg.Name, vg.VATValue", GetOperTypeStatement("o", operType), paramsStatement)
        Else
            If config.VATPrice Then
                ' With VAT-inclusive prices, the rate is (PriceOut / (PriceOut - VatOut) - 1) *
                ' 100: PriceOut 12 and VatOut 2 give 12 / 10 - 1 = 0.2, which is 20. The Name
                ' column is that rate as text plus '%'. It uses CSTR when the connection is Access
                ' and CAST AS varchar(10) otherwise.
                SQL = String.Format("SELECT {0}(ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2) {1}) + '%' AS Name " & _
    ", ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2) AS VATPercent " &
                             ", SUM(o.Qtty * o.PriceOut) AS SubTotal, SUM(o.Qtty * o.VatOut) AS VATSubTotal " &
                             "FROM operations o, goods g " &
                             "WHERE g.ID = o.GoodID AND {2} AND o.Acct IN ({3}) " &
                             "GROUP BY ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2)", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)"), GetOperTypeStatement("o", operType), paramsStatement)

            Else
                ' With VAT-exclusive prices, the rate is VatOut * 100 / PriceOut: PriceOut 10 and
                ' VatOut 2 give 20. A PriceOut of 0 divides by 1 instead, so a zero price does not
                ' divide by zero.
                SQL = String.Format("SELECT {0}(ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2) {1}) + '%' AS Name " & _
                             ", ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2) AS VATPercent " &
                             ", SUM(o.Qtty * o.PriceOut) AS SubTotal, SUM(o.Qtty * o.VatOut) AS VATSubTotal " &
                             "FROM operations o, goods g " &
                             "WHERE g.ID = o.GoodID AND {2} AND o.Acct IN ({3}) " &
                             "GROUP BY ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2)", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)"), GetOperTypeStatement("o", operType), paramsStatement)
            End If

        End If

        ' All three variants bind the account numbers to their IN list.
        dbConnection.FillDataset(SQL, objDataset, New String() {"VatGroups"}, numbers)

        ' The Configuration table turns settings into 0/1 columns. CInt(True) is -1 in Visual
        ' Basic, so negating it yields 1, and False yields 0. In Russia, VAT is also reported as
        ' included when the company is not VAT-registered.
        If config.Country = TCountry.Russia Then
            Dim vatByPrice As Integer = -(CInt(config.VATPrice OrElse Not config.VATRegistration))
            Dim hideDeliveryPrices As Integer = -CInt(config.HideDeliveryPrices)
            Dim lotEnabled As Integer = -CInt(config.Lot)

            SQL = String.Format("SELECT {0} AS IsVATIncluded, {1} AS IsPriceInHidden, {2} AS CurrentUserID, {3} AS IsLotsEnabled FROM [system]", _
                                Math.Abs(vatByPrice), Math.Abs(hideDeliveryPrices), config.ActiveUserID, Math.Abs(lotEnabled))

        ElseIf config.isRegulation18 And (operType = TOperType.Waste Or operType = TOperType.WriteOffGood) Then
            ' When config.isRegulation18 is set, waste and write-off documents report
            ' IsLotsEnabled as the literal 2 instead of the lot setting.
            Dim vatByPrice As Integer = -CInt(config.VATPrice)
            Dim hideDeliveryPrices As Integer = -CInt(config.HideDeliveryPrices)

            SQL = String.Format("SELECT {0} AS IsVATIncluded, {1} AS IsPriceInHidden, {2} AS CurrentUserID, {3} AS IsLotsEnabled FROM [system]", _
                Math.Abs(vatByPrice), Math.Abs(hideDeliveryPrices), config.ActiveUserID, "2")
        Else
            Dim vatByPrice As Integer = -CInt(config.VATPrice)
            Dim hideDeliveryPrices As Integer = -CInt(config.HideDeliveryPrices)
            Dim lotEnabled As Integer = -CInt(config.Lot)

            SQL = String.Format("SELECT {0} AS IsVATIncluded, {1} AS IsPriceInHidden, {2} AS CurrentUserID, {3} AS IsLotsEnabled FROM [system]", _
                Math.Abs(vatByPrice), Math.Abs(hideDeliveryPrices), config.ActiveUserID, Math.Abs(lotEnabled))
        End If

        ' The values are literals; the [system] table only supplies the rows they are repeated in.
        dbConnection.FillDataset(SQL, objDataset, New String() {"Configuration"})

        ' Production uses its own grouped SQL. Every other type goes through
        ' GetOperationDetailsSQL, with the partner's OSS flag choosing the OSS variant.
        If operType = TOperType.Production Then
            SQL = GetProductionDetailsSQL(operType, numbers)
        Else
            SQL = GetOperationDetailsSQL(operType, groupInvoiceData, numbers, hasFiscalParameters)
        End If

        ' Every details variant binds the account numbers to its IN list in the same order.
        dbConnection.FillDataset(SQL, objDataset, New String() {"OperationDetails"}, numbers)

        ' Runs last because it reads OperationHeader, MyCompany, Partner, VatGroups, Payment and
        ' OperationDetails.
        AddLogoColumn(objDataset, isInvoice)

        Return objDataset

    End Function

    ''' <summary>
    ''' Total VAT of the given accounts, used only for the amount in words. Supplier-side types sum
    ''' Qtty * VatIn and all others Qtty * VatOut. No rows gives DBNull and so 0; otherwise the sum
    ''' is rounded to two places with CommonModule.MIRound.
    ''' </summary>
    Private Function VATSum(ByVal operType As CommonModule.TOperType, ByVal Acct() As Object) As Double
        Dim SQL As String = String.Empty
        Dim value As Object

        Select Case operType
            Case TOperType.ReceiptSupplier, TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote, TOperType.ConsigReceiveFromSupplier, TOperType.ReturnToSupplier, TOperType.ConsigReturnFromSuppler
                SQL = "SELECT SUM(o.Qtty * o.VatIn) FROM operations as o WHERE " & _
                    GetOperTypeStatement("o", operType, False) & " AND o.Acct IN (" & GetParamsStatement(Acct) & ")"
            Case Else
                SQL = "SELECT SUM(o.Qtty * o.VatOut) FROM operations as o WHERE " & _
                    GetOperTypeStatement("o", operType, False) & " AND o.Acct IN (" & GetParamsStatement(Acct) & ")"
        End Select

        ' Acct doubles as the parameter array for the IN list.
        value = dbConnection.ExecuteScalar(SQL, Acct)

        If value Is Convert.DBNull Then
            Return 0.0
        Else
            Return CommonModule.MIRound(CDbl(value), 2)
        End If
    End Function

    ''' <summary>
    ''' Returns the detail-line SQL in one of five shapes: grouped regular, grouped OSS, revision,
    ''' ungrouped OSS and ungrouped regular. Each shape expects the account numbers bound to its IN
    ''' list in the order of objNumbers.
    ''' </summary>
    Private Function GetOperationDetailsSQL(ByVal operType As CommonModule.TOperType, ByVal groupData As Boolean, ByVal objNumbers() As Object, ByVal isOSSPartner As Boolean) As String
        Dim SQL As String
        Dim docNumbersStatement As String = GetParamsStatement(objNumbers)
        Dim purchasePriceColumn As String = String.Empty

        Dim g2 As String = String.Empty

        ' Grouped output merges lines that share good, price, discount, lot and currency. It sums
        ' their quantity and orders the groups by each one's first line ID.
        If groupData Then
            ' When the document is priced by PriceIn, the price statement selects o.PriceIn
            ' without aggregation, so that column is inserted at the head of the GROUP BY list.
            If GetCalculationPrice(operType) = "PriceIn" Then
                purchasePriceColumn = "o.PriceIn,"
            End If

            ' Grouped OSS lines compute VATPercent and VATCode from the line prices instead of
            ' joining vatgroups. The same two expressions are repeated as {9} and {10} in GROUP BY
            ' because they are selected without aggregation.
            If isOSSPartner Then
                SQL = String.Format("SELECT {0}SUM(o.Qtty) AS Qtty, {1}SUM(o.Qtty) AS ActualQtty, 0 AS QttyDiff, {2}, g.PriceIn AS PriceIn, o.PriceOut,
                0 AS VatIn, o.VatOut, o.Discount, MIN(o.Lot) AS Lot, l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location,
                MIN(o.Sign) AS [Sign], crn.Currency AS CurrencyName, o.CurrencyRate, MIN(o.UserRealTime) AS UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName,
                g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, g.Barcode1, g.Barcode2, g.Barcode3,
                g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn,
                g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3,
                g.PriceOut4 AS GoodsPriceOut4, g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6,
                g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, g.PriceOut9 AS GoodsPriceOut9,
                g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty,
                MIN(o.Note) AS [Note], MIN(o.OperType) AS OperType, {3} AS OperationName,
                {4} AS VATPercent, {5} AS VATCode
                FROM operations o, goods g, lots l, currencies crn
                WHERE o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND {6} AND o.Acct IN ({7})
                GROUP BY {8} o.PriceOut, o.VatOut, o.Discount, l.SerialNo, l.EndDate, l.ProductionDate, l.Location,
                crn.Currency, o.CurrencyRate, g.Code, g.Name, g.Name2, g.Description, g.Barcode1, g.Barcode2, g.Barcode3,
                g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn, g.PriceOut1, g.Priceout2, g.PriceOut3, g.PriceOut4,
                g.PriceOut5, g.PriceOut6, g.PriceOut7, g.PriceOut8, g.PriceOut9, g.PriceOut10, g.MinQtty, g.NormalQtty,
                {9}, {10}
                ORDER BY MIN(o.ID) ASC", g2, g2, _
                GetOperationPriceStatement(operType), GetOperationName(operType), _
                IIf(config.VATPrice, "ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2)", "ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2)"), _
                IIf(config.VATPrice, String.Format("{0}(ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2) {1}) ", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)")), String.Format("{0}(ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2) {1})", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)"))), _
                GetOperTypeStatement("o", operType), docNumbersStatement, _
                    purchasePriceColumn, _
                    IIf(config.VATPrice, "ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2)", "ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2)"), _
                    IIf(config.VATPrice, String.Format("{0}(ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2) {1}) ", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)")), String.Format("{0}(ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2) {1})", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)"))))
            Else
                SQL = String.Format("SELECT {0}SUM(o.Qtty) AS Qtty, {1}SUM(o.Qtty) AS ActualQtty, 0 AS QttyDiff, {2}, g.PriceIn AS PriceIn, o.PriceOut,
                0 AS VatIn, o.VatOut, o.Discount, MIN(o.Lot) AS Lot, l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location,
                MIN(o.Sign) AS [Sign], crn.Currency AS CurrencyName, o.CurrencyRate, MIN(o.UserRealTime) AS UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName,
                g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, g.Barcode1, g.Barcode2, g.Barcode3,
                g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn,
                g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3,
                g.PriceOut4 AS GoodsPriceOut4, g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6,
                g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, g.PriceOut9 AS GoodsPriceOut9,
                g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty,
                MIN(o.Note) AS [Note], MIN(o.OperType) AS OperType, {3} AS OperationName,
                vatgroups.VATValue AS VATPercent, vatgroups.Code AS VATCode
                FROM operations o, goods g, lots l, currencies crn, vatgroups
                WHERE g.TaxGroup = vatgroups.ID AND o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND {4} AND o.Acct IN ({5})
                GROUP BY {6} o.PriceOut, o.VatOut, o.Discount, l.SerialNo, l.EndDate, l.ProductionDate, l.Location,
                crn.Currency, o.CurrencyRate, g.Code, g.Name, g.Name2, g.Description, g.Barcode1, g.Barcode2, g.Barcode3,
                g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn, g.PriceOut1, g.Priceout2, g.PriceOut3, g.PriceOut4,
                g.PriceOut5, g.PriceOut6, g.PriceOut7, g.PriceOut8, g.PriceOut9, g.PriceOut10, g.MinQtty, g.NormalQtty,
                vatgroups.Code, vatgroups.VATValue
                ORDER BY MIN(o.ID) ASC", g2, g2, GetOperationPriceStatement(operType), GetOperationName(operType), GetOperTypeStatement("o", operType), docNumbersStatement, purchasePriceColumn)
            End If

        Else
            ' Revision lines come in pairs: a line with SrcDocID 1, and its partner at ID plus the
            ' auto-increment offset with SrcDocID 2. ActualQtty is the negated quantity of the
            ' first, Qtty is the partner's quantity, and QttyDiff is Qtty minus ActualQtty. A line
            ' with SrcDocID 0 has only QttyDiff, equal to its own quantity. With o.Qtty -8 and a
            ' partner quantity of 10, ActualQtty is 8 and QttyDiff is 2.
            If operType = TOperType.Revision Then
                ' The pairing relies on the partner line sitting exactly this ID distance away.
                ' SrcDocID 2 lines appear only through the subqueries.
                Dim startIDOffset As Integer = config.GetAutoIncrementOffset(dbConnection)

                SQL = "SELECT CASE o.SrcDocID WHEN 0 THEN NULL ELSE -o.Qtty END AS ActualQtty, " & _
                    "CASE o.SrcDocID WHEN 0 THEN NULL ELSE " & _
                    "(SELECT Qtty FROM operations o2 WHERE o2.OperType = o.OperType " & _
                    "AND o2.Acct = o.Acct " & _
                    "AND o2.GoodID = o.GoodID " & _
                    "AND o2.ID = o.ID + " & startIDOffset & " " & _
                    "AND o2.SrcDocID = 2) END AS Qtty, " & _
                    " CASE o.SrcDocID WHEN 0 THEN o.Qtty ELSE " & _
                    "(SELECT Qtty FROM operations o2 WHERE o2.OperType = o.OperType " & _
                    "AND o2.Acct = o.Acct " & _
                    "AND o2.GoodID = o.GoodID " & _
                    "AND o2.ID = o.ID + " & startIDOffset & " " & _
                    "AND o2.SrcDocID = 2) - (-o.Qtty) END AS QttyDiff," & GetOperationPriceStatement(operType) & _
                    ", o.PriceIn, o.PriceOut, o.VatIn, o.VatOut, o.Discount, o.Lot, l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, " & _
                    "CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location, o.Sign, crn.Currency AS CurrencyName, o.CurrencyRate, " & _
                    "o.UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName, g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, " & _
                    "g.Barcode1, g.Barcode2, g.Barcode3, g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn, " & _
                    "g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3, g.PriceOut4 AS GoodsPriceOut4, " & _
                    "g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6, g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, " & _
                    "g.PriceOut9 AS GoodsPriceOut9, g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty, o.Note AS [Note], " & _
                    "o.OperType AS OperType, " & GetOperationName(operType) & " AS OperationName, vatgroups.VATValue AS VATPercent, " & _
                    "vatgroups.Code AS VATCode" & _
                    " FROM operations o, goods g, lots l, currencies crn, vatgroups WHERE o.SrcDocID IN (0, 1) AND g.TaxGroup = vatgroups.ID" & _
                    " AND o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND " & GetOperTypeStatement("o", operType) & _
                    " AND o.Acct IN (" & docNumbersStatement & ")" & _
                    " ORDER BY o.ID ASC"
            ElseIf isOSSPartner Then
                ' Ungrouped OSS lines round VATPercent to three places, while VATCode uses two.
                ' The account list and numbers are passed to the price statement so a MOL transfer
                ' priced by group can look up the object's price group.
                SQL = String.Format("SELECT {0}o.Qtty AS Qtty, {1}o.Qtty AS ActualQtty, 0 AS QttyDiff, {2}, o.PriceIn, o.PriceOut,
                    o.VatIn, o.VatOut, o.Discount, o.Lot, l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location, o.Sign,
                    crn.Currency AS CurrencyName, o.CurrencyRate, o.UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName,
                    g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, g.Barcode1, g.Barcode2, g.Barcode3,
                    g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn,
                    g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3,
                    g.PriceOut4 AS GoodsPriceOut4, g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6,
                    g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, g.PriceOut9 AS GoodsPriceOut9,
                    g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty,
                    o.Note AS [Note], o.OperType AS OperType, {3} AS OperationName,
                    {4} AS VATPercent,
                    {5} AS VATCode
                    FROM operations o, goods g, lots l, currencies crn, vatgroups
                    WHERE g.TaxGroup = vatgroups.ID AND o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND {6} AND o.Acct IN ({7})
                    ORDER BY o.ID ASC", g2, g2, _
                    GetOperationPriceStatement(operType, docNumbersStatement, objNumbers), GetOperationName(operType), _
                    IIf(config.VATPrice, "ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 3)", "ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),3)"), _
                    IIf(config.VATPrice, String.Format("{0}(ROUND((PriceOut/(PriceOut - VatOut) - 1) * 100, 2) {1}) ", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)")), String.Format("{0}(ROUND((VatOut * 100 / CASE PriceOut WHEN 0 THEN 1 ELSE PriceOut END),2) {1})", IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "CSTR", "CAST"), IIf(dbConnection.DatabaseType = Database.DatabaseTypes.Access, "", "AS varchar(10)"))), GetOperTypeStatement("o", operType), docNumbersStatement)
            Else
                ' Regular ungrouped lines give one row per operation line in ID order, with the
                ' VAT rate and code from each good's tax group.
                SQL = String.Format("SELECT {0}o.Qtty AS Qtty, {1}o.Qtty AS ActualQtty, 0 AS QttyDiff, {2}, o.PriceIn, o.PriceOut,
                    o.VatIn, o.VatOut, o.Discount, o.Lot, l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location, o.Sign,
                    crn.Currency AS CurrencyName, o.CurrencyRate, o.UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName,
                    g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, g.Barcode1, g.Barcode2, g.Barcode3,
                    g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn,
                    g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3,
                    g.PriceOut4 AS GoodsPriceOut4, g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6,
                    g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, g.PriceOut9 AS GoodsPriceOut9,
                    g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty,
                    o.Note AS [Note], o.OperType AS OperType, {3} AS OperationName,
                    vatgroups.VATValue AS VATPercent, vatgroups.Code AS VATCode
                    FROM operations o, goods g, lots l, currencies crn, vatgroups
                    WHERE g.TaxGroup = vatgroups.ID AND o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND {4} AND o.Acct IN ({5})
                    ORDER BY o.ID ASC", g2, g2, _
                    GetOperationPriceStatement(operType, docNumbersStatement, objNumbers), GetOperationName(operType), _
                    GetOperTypeStatement("o", operType), docNumbersStatement)
            End If
        End If

        Return SQL

    End Function

    ''' <summary>
    ''' Production details are always grouped. They include o.OperType in both SELECT and GROUP BY,
    ''' so lines of the two production types stay apart and the CASE from GetOperationName can label
    ''' them. The non-group form of GetOperTypeStatement selects both production types.
    ''' </summary>
    Private Function GetProductionDetailsSQL(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object()) As String

        Dim docNumbersStatement As String = GetParamsStatement(objNumbers)

        Return "SELECT SUM(o.Qtty) AS Qtty, SUM(o.Qtty) AS ActualQtty, " _
                & GetOperationPriceStatement(operType) _
                & ", o.PriceIn AS PriceIn, o.PriceOut, 0 AS VatIn, o.VatOut, o.Discount, o.Lot AS Lot," _
                & " l.SerialNo, CONVERT(char, l.EndDate, 104) AS EndDate, CONVERT(char, l.ProductionDate, 104) AS ProductionDate, l.Location, o.Sign," _
                & " crn.Currency AS CurrencyName, o.CurrencyRate, MIN(o.UserRealTime) AS UserRealTime, g.Code AS GoodsCode, g.Name AS GoodsName," _
                & " g.Name2 AS GoodsDisplayName, g.Description AS GoodsDescription, g.Barcode1, g.Barcode2, g.Barcode3," _
                & " g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn AS GoodsPriceIn," _
                & " g.PriceOut1 AS GoodsPriceOut1, g.Priceout2 AS GoodsPriceOut2, g.PriceOut3 AS GoodsPriceOut3," _
                & " g.PriceOut4 AS GoodsPriceOut4, g.PriceOut5 AS GoodsPriceOut5, g.PriceOut6 AS GoodsPriceOut6," _
                & " g.PriceOut7 AS GoodsPriceOut7, g.PriceOut8 AS GoodsPriceOut8, g.PriceOut9 AS GoodsPriceOut9," _
                & " g.PriceOut10 AS GoodsPriceOut10, g.MinQtty, g.NormalQtty AS NominalQtty, o.Note AS [Note]," _
                & " o.OperType AS OperType, " & GetOperationName(operType) & " AS OperationName, vatgroups.VATValue AS VATPercent," _
                & " vatgroups.Code AS VATCode" _
                & " FROM operations o, goods g, lots l, currencies crn, vatgroups WHERE g.TaxGroup = vatgroups.ID AND" _
                & " o.GoodID = g.ID AND o.LotID = l.ID AND o.CurrencyID = crn.ID AND " & GetOperTypeStatement("o", operType) & _
                " AND o.Acct IN (" & docNumbersStatement & ")" _
                & " GROUP BY o.PriceIn, o.PriceOut, o.VatOut, o.Discount, o.Note, o.Lot, l.SerialNo, l.EndDate, l.ProductionDate," _
                & " l.Location, o.Sign, crn.Currency, o.CurrencyRate, g.Code, g.Name, g.Name2, g.Description, g.Barcode1," _
                & " g.Barcode2, g.Barcode3, g.Catalog1, g.Catalog2, g.Catalog3, g.Measure1, g.Measure2, g.Ratio, g.PriceIn," _
                & " g.PriceOut1, g.Priceout2, g.PriceOut3, g.PriceOut4, g.PriceOut5, g.PriceOut6, g.PriceOut7, g.PriceOut8," _
                & " g.PriceOut9, g.PriceOut10, g.MinQtty, g.NormalQtty, o.OperType, vatgroups.Code, vatgroups.VATValue" _
                & " ORDER BY MIN(o.ID) ASC"

    End Function

    ''' <summary>
    ''' Builds a separate table layout for Greece, Macedonia and Canada. MyCompany, Vendor,
    ''' DocumentHeader, DocumentDetails, TaxRates and payments come from queries, and a Tax table is
    ''' computed here. Unlike GetDocumentData, no logo column is added, there is no OSS handling and
    ''' no amounts are spelled out in words. The registration's Note1 and Note2 are printed as state
    ''' and zip.
    ''' </summary>
    Private Function GetUSADocumentData(ByVal operType As CommonModule.TOperType, ByVal docNumber As Integer) As DataSet
        Dim datasetDocument As New DataSet
        Dim SQL As String
        datasetDocument.Tables.Clear()

        Dim selectStatement As String
        Dim companyID As Integer = config.GetObjectRegID(config.ActiveUserID)

        If companyID > 0 Then
            selectStatement = "ID = " & companyID
        Else
            selectStatement = "IsDefault = -1"
        End If

        SQL = "SELECT c.MOL AS [Name], c.Company AS [Company], c.City AS ShipToCity, " + _
             "c.Address AS ShipToAddress, c.Note1 AS ShipToState, c.Note2 AS ShipToZip, " + _
             "c.Phone AS ShipToTelephone, c.Fax AS ShipToFax, c.Email AS ShipToEmail " + _
             "FROM registration c " + _
             "WHERE " & selectStatement

        dbConnection.FillDataset(SQL, datasetDocument, New String() {"MyCompany"})

        ' The document's partner is read as Vendor; the partner's Note1 and Note2 likewise serve
        ' as state and zip.
        SQL = "SELECT p.MOL AS [Name], p.Company AS [Company], " + _
            "p.City AS CityStateZip, p.Address AS [Address], p.Note1 AS ShipToState, p.Note2 AS ShipToZip, " + _
            "p.Phone AS Telephone, p.Fax AS Fax, p.Email AS [Email], p.MOL2 AS ShipToName, p.Company2 AS ShipToCompany, " + _
            "p.City2 AS ShipToCity, p.Address2 AS ShipToAddress, p.Phone2 AS ShipToTelephone " + _
            "FROM partners p, operations " + _
            "WHERE operations.PartnerID = p.ID AND " & GetOperTypeStatement("operations", operType) & _
            " AND operations.Acct = ? GROUP BY p.MOL, p.Company, p.City, p.Address, p.Note1, " + _
            "p.Note2, p.Phone, p.Fax, p.Email, p.MOL2, p.Company2, p.City2, p.Address2, p.Phone2"

        ' Bound to the single account number. GROUP BY reduces the document's lines to one partner
        ' row.
        dbConnection.FillDataset(SQL, datasetDocument, New String() {"Vendor"}, docNumber)


        ' FromStore is the object name from GetObjectFromStatement; ToStore is the document's own
        ' object.
        SQL = String.Format("SELECT operations.Acct AS DocNumber, CONVERT(char, operations.Date, 104) AS DocDate, MIN(operations.Note) AS [Comments], " & _
            "{0} AS FromStore, " & _
            "objects.Name2 AS ToStore, " & _
            "currencies.Currency AS [Currency] " & _
            "FROM operations, currencies, objects WHERE operations.CurrencyID = currencies.ID AND " & _
            "operations.ObjectID = objects.ID AND {1} AND operations.Acct = ? " & _
            "GROUP BY operations.Acct, operations.Date, currencies.Currency, objects.Name2", _
            GetObjectFromStatement(docNumber), GetOperTypeStatement("operations", operType))

        dbConnection.FillDataset(SQL, datasetDocument, New String() {"DocumentHeader"}, docNumber)

        ' The price column follows the operation type, such as PriceIn for supplier receipts and
        ' PriceOut for sales. It fills both {0} slots, for Price and for the line Total.
        Dim strDocPriceType As String = GetCalculationPrice(operType)

        SQL = "SELECT operations.OperType AS OperType, g.Code AS Code, g.Name AS [Description], g.Measure1 AS [Unit], " + _
            "operations.Qtty AS Qty, operations.{0} AS [Price], operations.Qtty * operations.{0} AS Total, " + _
            "' ' AS OperName, operations.Lot AS SerialNo, operations.Note AS WarrantyPeriod " + _
            "FROM operations, goods g " + _
            "WHERE operations.GoodID = g.ID AND {1} AND operations.Acct = ?"

        SQL = String.Format(SQL, strDocPriceType, GetOperTypeStatement("operations", operType))

        ' DocumentDetails lists each line without aggregation, with Total as Qtty times the chosen
        ' price.
        dbConnection.FillDataset(SQL, datasetDocument, New String() {"DocumentDetails"}, docNumber)

        ' The VAT column (VatIn or VatOut) that matches the price column, so TaxRates.Total is the
        ' VAT amount per tax group.
        Dim vatPrice As String = GetCalculationPrice(operType, True)

        SQL = "SELECT vg.Code AS [Code], vg.Name AS [Description], vg.VATValue AS [Rate], " + _
                "SUM(operations.Qtty * operations.{0}) AS Total " + _
                "FROM vatgroups vg, operations, goods " + _
                "WHERE operations.GoodID = goods.ID AND goods.TaxGroup = vg.ID AND {1} AND operations.Acct = ? " + _
                "GROUP BY vg.Code, vg.Name, vg.VATValue"

        SQL = String.Format(SQL, vatPrice, GetOperTypeStatement("operations", operType))

        dbConnection.FillDataset(SQL, datasetDocument, New String() {"TaxRates"}, docNumber)


        ' Payments of this account are joined with the selected registration row. PayDate is
        ' today's date written as MM/dd/yyyy in the invariant culture, and the Pay and Due
        ' captions come from the resource dictionary.
        SQL = "SELECT registration.Company AS Company, registration.Bulstat, registration.City AS City," + _
             " registration.Address AS Address, registration.MOL AS MOL, registration.Phone AS Phone," + _
             "payments.ID, payments.Acct, payments.Opertype, payments.PartnerID, registration.Fax AS Fax," + _
             " registration.Email AS Email, registration.BankAcct AS IBAN, payments.Qtty, payments.Mode," + _
             " CONVERT(char, payments.Date, 101) AS CurrentDate, " + _
             " registration.TaxNo AS TaxID, payments.UserID, payments.UserRealTime, payments.Type, " + _
             " payments.TransactionNumber, operationtype.en AS OperationType, '" & Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' AS PayDate," + _
             " '" & docNumber & "' AS VoucherNumber," + _
             " '" + Dictionary.GetResource("strPayment") + "' AS Pay, '" + Dictionary.GetResource("strDue") + "' AS Due " + _
             " FROM payments, registration, operationtype " + _
             " WHERE operationtype.ID = payments.OperType AND" + _
             " registration." & selectStatement & " AND payments.Acct = " + CStr(docNumber) + _
             " AND payments.OperType = " + CInt(operType).ToString + _
             " ORDER BY payments.ID "
        dbConnection.FillDataset(SQL, datasetDocument, New String() {"payments"}, docNumber)

        Dim Taxes As New USADocumentsDataSet.TaxDataTable
        Dim Tax As USADocumentsDataSet.TaxRow

        ' Tax.Total is the document total from GetDocumentTotal. SubTotal is that total minus the
        ' VAT sum of TaxRates rounded to two places, so a total of 120 with 20 of VAT gives a
        ' SubTotal of 100. With no TaxRates rows, Compute returns DBNull and CDec throws, and
        ' there is no Try here.
        Tax = Taxes.NewTaxRow
        Tax.Total = GetDocumentTotal(operType, New Object() {docNumber})
        If config.VATPrice Then
            Tax.SubTotal = Tax.Total - CDec(CommonModule.MIRound(CDec(datasetDocument.Tables("TaxRates").Compute("SUM(Total)", String.Empty)), 2))
        Else
            Tax.SubTotal = Tax.Total - CDec(CommonModule.MIRound(CDec(datasetDocument.Tables("TaxRates").Compute("SUM(Total)", String.Empty)), 2))
        End If
        ' Local symbol of the currency stored as ID 1, from GetDefaultCurrencySymbol.
        Tax.CurrencySymbol = GetDefaultCurrencySymbol()
        Taxes.AddTaxRow(Tax)
        datasetDocument.Tables.Add(Taxes)

        Return datasetDocument
    End Function

    ''' <summary>
    ''' Builds the literal column list for the Payment query: PaidAmount, PaidAmountToWords,
    ''' Balance, AdvancePayment, PartnerAdvanceBalance and Sign. Each value is queried here and
    ''' written into the SQL as a formatted number or quoted text, so the Payment SELECT itself only
    ''' adds the due date and payment type.
    ''' </summary>
    Private Function GetPaymentStatement(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object(), ByVal objPartnerID As Object()) As String
        Dim SQL As String
        Dim columnList As String
        Dim params As Object()

        Dim payResult, balanceResult, advancePaymentsResult, signResult As Object

        ' With no amount supplied, the paid amount is the sum of the Mode > 0 payments of all the
        ' accounts.
        If paidAmount = -1 Then
            SQL = "SELECT SUM(Qtty) FROM payments WHERE " & _
                GetOperTypeStatement("payments", operType) & _
                " AND Acct IN (" & GetParamsStatement(objNumbers) & ")" & _
                " AND Mode > 0"
            payResult = dbConnection.ExecuteScalar(SQL, objNumbers)
        Else
            payResult = paidAmount
        End If

        ' A DBNull sum prints as 0.00 because its ToString is empty.
        If payResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(payResult.ToString()) Then
            columnList = Format(payResult, "0.00") & " AS PaidAmount, "
        Else
            columnList = "0.00 AS PaidAmount, "
        End If

        ' DBNull counts as 0 for the words, and the absolute value is what gets spelled out.
        Dim sPaidAmountToWord As String = NumberToText.Convert(Math.Abs(If(payResult Is Convert.DBNull, 0, CDbl(payResult))), config.Language, config.Country)

        columnList &= "'" & dbConnection.ParseInputParameter(sPaidAmountToWord, False) & "' AS PaidAmountToWords, "

        ' The balance belongs to the partner of the first account's payment. Balance sums Qtty *
        ' Mode * Sign over every payment of that partner, not just this document's.
        params = {dbConnection.ExecuteScalar("SELECT PartnerID FROM payments WHERE Acct = ? AND OperType = ?", _
                                             New Object() {objNumbers(0), CInt(operType)})}
        SQL = "SELECT SUM(Qtty * Mode * Sign) FROM payments WHERE PartnerID = ?"
        balanceResult = dbConnection.ExecuteScalar(SQL, params)
        If balanceResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(balanceResult.ToString()) Then
            columnList &= Format(balanceResult, "0.00") & " AS Balance, "
        Else
            columnList &= "0.00 AS Balance, "
        End If

        ' AdvancePayment is the sum of AdvancePayment-type payments with Mode = -1 recorded under
        ' these account numbers.
        SQL = "SELECT SUM(Qtty) FROM payments WHERE OperType = " & CInt(TOperType.AdvancePayment) & _
            " AND Acct IN (" & GetParamsStatement(objNumbers) & ") AND Mode = -1"
        payResult = dbConnection.ExecuteScalar(SQL, objNumbers)

        If payResult IsNot Nothing AndAlso payResult IsNot Convert.DBNull Then
            columnList &= Format(payResult, "0.00") & " AS AdvancePayment, "
        Else
            columnList &= "0.00 AS AdvancePayment, "
        End If

        ' PartnerAdvanceBalance sums Qtty * Mode over every advance payment of the document's
        ' partners, with one placeholder per partner entry.
        SQL = "SELECT SUM(Qtty * Mode) FROM payments WHERE OperType = " & CInt(TOperType.AdvancePayment) & _
            " AND PartnerID IN (" & GetParamsStatement(objPartnerID) & ")"
        advancePaymentsResult = dbConnection.ExecuteScalar(SQL, objPartnerID)
        If advancePaymentsResult IsNot Nothing AndAlso advancePaymentsResult IsNot Convert.DBNull Then
            columnList &= Format(advancePaymentsResult, "0.00") & " AS PartnerAdvanceBalance, "
        Else
            columnList &= "0.00 AS PartnerAdvanceBalance, "
        End If

        ' Sign comes from the first payment row returned for these accounts; with none, it is 0.
        SQL = "SELECT [Sign] FROM payments WHERE OperType = " & CInt(operType) & " AND Acct IN (" & GetParamsStatement(objNumbers) & ")"
        signResult = dbConnection.ExecuteScalar(SQL, objNumbers)
        If signResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(signResult.ToString()) Then
            columnList &= signResult.ToString() & " AS [Sign]"
        Else
            columnList &= "0 AS [Sign]"
        End If

        Return columnList

    End Function

    ''' <summary>
    ''' Overwrites PaymentType and PaymentMethod in the first Payment row with the document's
    ''' payment type. Each documents row read overwrites the previous one, so with several accounts
    ''' the last row returned wins. Any error leaves the aggregated values in place.
    ''' </summary>
    Private Sub GetPaymentTypeFromDocuments(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object(), ByVal paymentRow As DataRow)
        Try
            Dim SQL As String = "SELECT pt.Name, pt.PaymentMethod FROM documents d, paymenttypes pt WHERE pt.ID = d.PaymentType AND d.OperType = " & CInt(operType) & _
                " AND d.Acct IN (" & GetParamsStatement(objNumbers) & ")"
            Dim paymentReader As IDataReader = dbConnection.ExecuteReader(SQL, objNumbers)
            Do While paymentReader.Read
                paymentRow("PaymentType") = CStr(paymentReader!Name)
                paymentRow("PaymentMethod") = CInt(paymentReader!PaymentMethod)
            Loop
            paymentReader.Close()
            paymentReader.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the object name as a quoted SQL literal. The query always reads the rows of a MOL
    ''' transfer, stored as TransferBetweenStores, whatever document is being printed.
    ''' </summary>
    Private Function GetObjectFromStatement(ByVal docNumber As Integer) As String

        Dim SQL As String = "SELECT obj.Name2 FROM objects obj, operations o WHERE obj.ID = o.ObjectID AND" + _
                            " o.OperType = ? AND o.Acct = ? GROUP BY obj.Name2"
        Dim value As String

        value = dbConnection.ExecuteScalar(SQL, New Object() {CInt(TOperType.TransferBetweenStores), docNumber})

        ' The name is escaped by ParseInputParameter and quoted so it can stand as a literal
        ' column in the header SQL.
        Return "'" & dbConnection.ParseInputParameter(value, False) & "'"

    End Function

    ''' <summary>
    ''' Totals the accounts at the price the document is valued at. The first Select picks the price
    ''' expression: the bare price column when prices include VAT, otherwise price plus VAT.
    ''' Purchase-side and production types use PriceIn, the cases below follow configuration
    ''' settings, and everything else uses PriceOut.
    ''' </summary>
    Private Function GetDocumentTotal(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object(), Optional ByVal hasDiscount As Boolean = True) As Double

        Dim sum As Double
        Dim SQL As String = String.Empty
        Dim operFieldName As String = String.Empty

        Select Case operType
            Case TOperType.ReceiptSupplier, TOperType.ReceiptImport, TOperType.ReceiptProduction, _
                TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote, TOperType.ConsigReceiveFromSupplier, _
                TOperType.ReturnToSupplier, TOperType.ConsigReturnFromSuppler
                If config.VATPrice Then
                    operFieldName = "PriceIn"
                Else
                    operFieldName = "(PriceIn + VATIn)"
                End If

            ' Revisions follow RevisionPaymentType, transfers follow TransferPriceOut and
            ' write-offs follow WriteOffByPriceOut; each chooses between purchase and sale price.
            Case TOperType.Revision
                If config.RevisionPaymentType = Configuration.TRevisionPaymentType.PurchasePrice Then
                    If config.VATPrice Then
                        operFieldName = "PriceIn"
                    Else
                        operFieldName = "(PriceIn + VATIn)"
                    End If
                Else
                    If config.VATPrice Then
                        operFieldName = "PriceOut"
                    Else
                        operFieldName = "(PriceOut + VATOut)"
                    End If
                End If
            Case TOperType.TransferBetweenMOL, TOperType.TransferBetweenStores
                If config.TransferPriceOut = Configuration.TTransferPrice.purchasePrice Then
                    If config.VATPrice Then
                        operFieldName = "PriceIn"
                    Else
                        operFieldName = "(PriceIn + VATIn)"
                    End If
                Else
                    If config.VATPrice Then
                        operFieldName = "PriceOut"
                    Else
                        operFieldName = "(PriceOut + VATOut)"
                    End If
                End If
            Case TOperType.WriteOffGood
                If config.WriteOffByPriceOut Then
                    If config.VATPrice Then
                        operFieldName = "PriceOut"
                    Else
                        operFieldName = "(PriceOut + VATOut)"
                    End If
                Else
                    If config.VATPrice Then
                        operFieldName = "PriceIn"
                    Else
                        operFieldName = "(PriceIn + VATIn)"
                    End If
                End If
            Case TOperType.Production, TOperType.ConsumPermission, TOperType.WriteOffMaterialsByConsump, TOperType.WriteOffProductsByConsump
                If config.VATPrice Then
                    operFieldName = "PriceIn"
                Else
                    operFieldName = "(PriceIn + VATIn)"
                End If
            Case Else
                If config.VATPrice Then
                    operFieldName = "PriceOut"
                Else
                    operFieldName = "(PriceOut + VATOut)"
                End If
        End Select

        ' Documents valued at purchase price return 0 when delivery prices are hidden, before any
        ' query runs.
        Try
            Select Case operType
                Case TOperType.ReceiptSupplier, TOperType.ReceiptImport, TOperType.ReceiptProduction, _
                    TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote, TOperType.ConsigReceiveFromSupplier, _
                    TOperType.ReturnToSupplier, TOperType.ConsigReturnFromSuppler
                    If config.HideDeliveryPrices Then
                        sum = 0.0
                        Return sum
                    End If
                Case TOperType.TransferBetweenStores, TOperType.TransferBetweenMOL
                    If config.HideDeliveryPrices AndAlso config.TransferPriceOut = Configuration.TTransferPrice.purchasePrice Then
                        sum = 0.0
                        Return sum
                    End If
                Case TOperType.WriteOffGood
                    If config.HideDeliveryPrices AndAlso Not config.WriteOffByPriceOut Then
                        sum = 0.0
                        Return sum
                    End If
                Case TOperType.Revision
                    If config.HideDeliveryPrices AndAlso config.RevisionPaymentType = Configuration.TRevisionPaymentType.PurchasePrice Then
                        sum = 0.0
                        Return sum
                    End If
            End Select

            ' A MOL transfer at group sale price is valued at the goods price column of the object
            ' on the transfer's lines instead of the line price. With price group suffix 3 and
            ' VAT-exclusive prices, "(PriceOut + VATOut)" becomes "(g.PriceOut3 + (g.PriceOut3 *
            ' v.VATValue/100))", which needs the vatgroups join.
            If operType = TOperType.TransferBetweenMOL AndAlso config.TransferPriceOut = Configuration.TTransferPrice.groupSalePrice Then
                Dim PriceOutColumn As String = "g.PriceOut" & GetObjectPriceGroup(GetParamsStatement(objNumbers), objNumbers)
                operFieldName = operFieldName.Replace("PriceOut", PriceOutColumn)
                Dim goodTable As String = String.Empty
                If Not config.VATPrice Then
                    goodTable = "LEFT JOIN vatgroups v ON v.ID = g.TaxGroup "
                    operFieldName = operFieldName.Replace("VATOut", "(" & PriceOutColumn & " * v.VATValue/100)")
                End If
                ' The stored transfer type is written into the SQL, and the accounts are bound to
                ' the IN list.
                SQL =
                     String.Format(
                         "SELECT SUM(o.Qtty * {0}) FROM operations o LEFT JOIN goods g ON g.ID = o.GoodID {1}WHERE o.OperType = " &
                         GetStoredOperType(operType) & " AND o.Acct IN (" & GetParamsStatement(objNumbers) & ")",
                         operFieldName, goodTable)
            ElseIf hasDiscount Then
                ' With discount, the stored line price is used as is.
                SQL = String.Format("SELECT SUM(Qtty * {0}) FROM operations WHERE OperType = " & GetStoredOperType(operType) _
                                & " AND Acct IN (" & GetParamsStatement(objNumbers) & ")", operFieldName)
            Else
                ' Without discount, the stored price is scaled back up: a price of 90 with
                ' Discount 10 gives 90 / 90 * 100 = 100.
                SQL = String.Format("SELECT SUM(((Qtty * {0}) / (100 - Discount)) * 100) FROM operations WHERE OperType = " & GetStoredOperType(operType) _
                    & " AND Acct IN (" & GetParamsStatement(objNumbers) & ")", operFieldName)
            End If

            ' No matching lines give DBNull, CDbl throws and the Catch returns 0. Otherwise the
            ' result is rounded to two places.
            sum = CommonModule.MIRound(CDbl(dbConnection.ExecuteScalar(SQL, objNumbers)), 2)
        Catch ex As Exception
            sum = 0.0
        End Try

        Return sum

    End Function

    ''' <summary>
    ''' Returns the goods price column suffix for a MOL transfer priced by group: the object's
    ''' PriceGroup plus 1, as text. PriceGroup 2 gives "3" and so the column g.PriceOut3. The value
    ''' is cached in objectPriceGroup, so after the first call the arguments are ignored; callers
    ''' that pass no account numbers rely on an earlier call having filled the cache.
    ''' </summary>
    Private Function GetObjectPriceGroup(ByVal paramsString As String, ByVal objNumbers As Object()) As String
        If objectPriceGroup Is Nothing Then
            ' Reads the object of the stored TransferBetweenStores lines for the given accounts.
            objectPriceGroup =
                dbConnection.ExecuteScalar("SELECT PriceGroup + 1 FROM [objects] obj LEFT JOIN operations o ON o.ObjectID = obj.ID" _
                                           & " WHERE o.OperType = " & CInt(TOperType.TransferBetweenStores) & " AND o.Acct IN (" & paramsString & ")",
                                           objNumbers).ToString
        End If
        Return objectPriceGroup
    End Function

    ''' <summary>
    ''' Totals an invoice over all its accounts. Supplier advance notes are valued by PriceIn and
    ''' everything else by PriceOut, each with VAT added when prices exclude it. Sales and client
    ''' returns are totalled together, as are supplier receipts and returns. Operation types are
    ''' written into the SQL; only the account numbers are bound.
    ''' </summary>
    Private Function GetInvoiceTotal(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object()) As Double

        Dim sum As Double
        Dim SQL As String

        Try
            Select Case operType
                Case TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote
                    If config.VATPrice Then
                        SQL = "SELECT SUM(Qtty * PriceIn)"
                    Else
                        SQL = "SELECT SUM(Qtty * (PriceIn + VatIn))"
                    End If
                Case Else
                    If config.VATPrice Then
                        SQL = "SELECT SUM(Qtty * PriceOut)"
                    Else
                        SQL = "SELECT SUM(Qtty * (PriceOut + VatOut))"
                    End If
            End Select

            If operType = TOperType.Sale OrElse operType = TOperType.ReturnFromClient Then
                SQL &= String.Format(" FROM operations WHERE OperType IN ({0}, {1}) AND Acct IN (" & GetParamsStatement(objNumbers) & ")", CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient))
            ElseIf operType = TOperType.ReceiptSupplier OrElse operType = TOperType.ReturnToSupplier Then
                SQL &= String.Format(" FROM operations WHERE OperType IN ({0}, {1}) AND Acct IN (" & GetParamsStatement(objNumbers) & ")", CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier))
            Else
                SQL &= String.Format(" FROM operations WHERE OperType = {0} AND Acct IN ({1})", CInt(operType), GetParamsStatement(objNumbers))
            End If

            ' An empty result or any error gives 0.
            sum = CommonModule.MIRound(CDbl(dbConnection.ExecuteScalar(SQL, objNumbers)), 2)
        Catch ex As Exception
            sum = 0.0
        End Try

        Return sum

    End Function

    ''' <summary>
    ''' Returns the OperType condition for a table alias. Both forms pair sales with client returns
    ''' and supplier receipts with supplier returns, and map MOL transfers to the stored
    ''' TransferBetweenStores type. The non-group form also pairs the two production types and the
    ''' two write-off-by-consumption types. For example, ("o", Sale) gives "o.OperType IN (a, b)",
    ''' where a and b are the numeric values of Sale and ReturnFromClient.
    ''' </summary>
    Private Function GetOperTypeStatement(ByVal tableName As String, ByVal operType As CommonModule.TOperType, Optional ByVal isGroup As Boolean = False) As String

        Dim SQL As String

        If isGroup Then
            Select Case operType
                Case TOperType.Sale, TOperType.ReturnFromClient
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient))
                Case TOperType.ReceiptSupplier, TOperType.ReturnToSupplier
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier))
                Case TOperType.TransferBetweenStores, TOperType.TransferBetweenMOL
                    ' MOL transfers are stored as TransferBetweenStores, so both transfer types
                    ' select that one value.
                    SQL = String.Format("{0}.OperType = {1}", tableName, CInt(TOperType.TransferBetweenStores))
                Case Else
                    SQL = String.Format("{0}.OperType = {1}", tableName, CInt(operType))
            End Select
        Else
            Select Case operType
                Case TOperType.Production, TOperType.ConsumPermission
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.Production), CInt(TOperType.ConsumPermission))
                Case TOperType.WriteOffMaterialsByConsump, TOperType.WriteOffProductsByConsump
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.WriteOffProductsByConsump), CInt(TOperType.WriteOffMaterialsByConsump))
                Case TOperType.TransferBetweenStores, TOperType.TransferBetweenMOL
                    SQL = String.Format("{0}.OperType = {1}", tableName, CInt(TOperType.TransferBetweenStores))
                Case TOperType.Sale, TOperType.ReturnFromClient
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.Sale), CInt(TOperType.ReturnFromClient))
                Case TOperType.ReceiptSupplier, TOperType.ReturnToSupplier
                    SQL = String.Format("{0}.OperType IN ({1}, {2})", tableName, CInt(TOperType.ReceiptSupplier), CInt(TOperType.ReturnToSupplier))
                Case Else
                    SQL = String.Format("{0}.OperType = {1}", tableName, CInt(operType))
            End Select
        End If

        Return SQL

    End Function

    ''' <summary>
    ''' The OperType under which the rows of a document are stored: a MOL transfer's are stored as
    ''' TransferBetweenStores, every other document's under its own type.
    ''' </summary>
    Private Function GetStoredOperType(ByVal operType As CommonModule.TOperType) As Integer
        If operType = TOperType.TransferBetweenMOL Then
            Return TOperType.TransferBetweenStores
        End If
        Return operType
    End Function

    ''' <summary>
    ''' Builds one '?' per array element, separated by ", ": three elements give "?, ?, ?", and an
    ''' empty array gives an empty string. Only the length is read, so the array may still hold
    ''' default values.
    ''' </summary>
    Private Function GetParamsStatement(ByVal objArray() As Object) As String

        Dim paramList As New StringBuilder

        For i As Integer = 0 To objArray.GetLength(0) - 1
            If i = objArray.GetLength(0) - 1 Then
                paramList.Append("?")
            Else
                paramList.Append("?, ")
            End If
        Next

        Return paramList.ToString

    End Function

    ''' <summary>
    ''' Returns the price columns of a detail line: CurrencyPrice, Price, DiscountedPrice,
    ''' CurrencyDiscountedPrice and InvoicePrice, with no trailing comma. Price restores the
    ''' undiscounted price from the stored discounted one, so 90 at Discount 10 gives 90 / 0.9 =
    ''' 100. A Discount of 100 gives 0 through the CASE instead of dividing by zero. Currency
    ''' columns divide by CurrencyRate, except in the fallback discount method, where CurrencyPrice
    ''' is left undivided.
    ''' </summary>
    Private Function GetOperationPriceStatement(ByVal operType As CommonModule.TOperType, Optional ByVal paramsString As String = "", Optional ByVal objNumbers As Object() = Nothing) As String
        Dim SQL As String
        Dim currencyPrice As String
        Dim price As String
        Dim priceColumn As String = GetCalculationPrice(operType)

        ' Hidden delivery prices zero the four price columns of documents valued at PriceIn.
        ' InvoicePrice below is still taken from the line.
        If config.HideDeliveryPrices And priceColumn = "PriceIn" Then
            SQL = " 0 AS Price, 0 AS DiscountedPrice, 0 AS CurrencyPrice, 0 AS CurrencyDiscountedPrice,"
        ElseIf operType = TOperType.Revision Then
            ' Revisions valued at purchase price take PriceIn from the partner line at ID plus the
            ' offset, as in the revision details SQL. Price and discounted price use the same
            ' expression, as do the two currency columns.
            If config.RevisionPaymentType = Configuration.TRevisionPaymentType.PurchasePrice Then
                Dim startIDOffset As Integer = config.GetAutoIncrementOffset(dbConnection)
                currencyPrice = String.Format("CASE o.SrcDocID WHEN 0 THEN o.PriceIn ELSE (SELECT PriceIn FROM operations o2 WHERE o2.OperType = o.OperType " & _
                                        "AND o2.Acct = o.Acct " & _
                                        "AND o2.GoodID = o.GoodID " & _
                                        "AND o2.ID = o.ID + {0} " & _
                                        "AND o2.SrcDocID = 2) END / o.CurrencyRate", startIDOffset)
                price = String.Format("CASE o.SrcDocID WHEN 0 THEN o.PriceIn ELSE (SELECT PriceIn FROM operations o2 WHERE o2.OperType = o.OperType " & _
                                        "AND o2.Acct = o.Acct " & _
                                        "AND o2.GoodID = o.GoodID " & _
                                        "AND o2.ID = o.ID + {0} " & _
                                        "AND o2.SrcDocID = 2) END", startIDOffset)
            Else
                ' Revisions valued at sale price restore the undiscounted PriceOut for both the
                ' price and the discounted price.
                currencyPrice = "o.PriceOut / (1 - (o.Discount / 100)) / o.CurrencyRate"
                price = "o.PriceOut / (1 - (o.Discount / 100))"
            End If
            SQL = currencyPrice & " AS CurrencyPrice,"
            SQL &= price & " AS Price,"
            SQL &= price & " AS DiscountedPrice,"
            SQL &= currencyPrice & " AS CurrencyDiscountedPrice,"
        ElseIf operType = TOperType.TransferBetweenMOL AndAlso config.TransferPriceOut = Configuration.TTransferPrice.groupSalePrice Then
            priceColumn &= GetObjectPriceGroup(paramsString, objNumbers)
            Select Case config.DiscountCalculation
                Case Configuration.TDiscountMethod.UponEverySale
                    currencyPrice = String.Format("g.{0} / (1 - (o.Discount / 100)) / o.CurrencyRate", priceColumn)
                    price = String.Format("g.{0} / (1 - (o.Discount / 100))", priceColumn)
                Case Configuration.TDiscountMethod.UponEveryDocument
                    currencyPrice = String.Format("g.{0} / (1 - (o.Discount / 100)) / o.CurrencyRate", priceColumn)
                    price = String.Format("g.{0} / (1 - (o.Discount / 100))", priceColumn)
                Case Else
                    currencyPrice = String.Format("g.{0} / (1 - (o.Discount / 100))", priceColumn)
                    price = String.Format("g.{0} / (1 - (o.Discount / 100))", priceColumn)
            End Select

            SQL = String.Format(" CASE o.Discount WHEN 100 THEN 0 ELSE {0} END AS CurrencyPrice,", currencyPrice)
            SQL &= String.Format(" CASE o.Discount WHEN 100 THEN 0 ELSE {0} END AS Price,", price)
            ' DiscountedPrice here is the goods price itself, not the line price.
            SQL &= String.Format(" g.{0} AS DiscountedPrice,", priceColumn)
            SQL &= String.Format(" g.{0} / o.CurrencyRate AS CurrencyDiscountedPrice,", priceColumn)
        Else
            Select Case config.DiscountCalculation
                Case Configuration.TDiscountMethod.UponEverySale
                    currencyPrice = String.Format("o.{0} / (1 - (o.Discount / 100)) / o.CurrencyRate", priceColumn)
                    price = String.Format("o.{0} / (1 - (o.Discount / 100))", priceColumn)
                Case Configuration.TDiscountMethod.UponEveryDocument
                    currencyPrice = String.Format("o.{0} / (1 - (o.Discount / 100)) / o.CurrencyRate", priceColumn)
                    price = String.Format("o.{0} / (1 - (o.Discount / 100))", priceColumn)
                Case Else
                    currencyPrice = String.Format("o.{0} / (1 - (o.Discount / 100))", priceColumn)
                    price = String.Format("o.{0} / (1 - (o.Discount / 100))", priceColumn)
            End Select

            SQL = String.Format(" CASE o.Discount WHEN 100 THEN 0 ELSE {0} END AS CurrencyPrice,", currencyPrice)
            SQL &= String.Format(" CASE o.Discount WHEN 100 THEN 0 ELSE {0} END AS Price,", price)
            SQL &= String.Format(" o.{0} AS DiscountedPrice,", priceColumn)
            SQL &= String.Format(" o.{0} / o.CurrencyRate AS CurrencyDiscountedPrice,", priceColumn)
        End If

        ' InvoicePrice is the price without VAT. With VAT-inclusive prices it subtracts VatOut;
        ' otherwise the price column already excludes VAT.
        If config.VATPrice Then
            If operType = TOperType.TransferBetweenMOL AndAlso config.TransferPriceOut = Configuration.TTransferPrice.groupSalePrice Then
                SQL &= String.Format(" (g.{0} - o.VatOut) AS InvoicePrice", priceColumn)
            Else
                SQL &= " (o.PriceOut - o.VatOut) AS InvoicePrice"
            End If
        Else
            If operType = TOperType.TransferBetweenMOL AndAlso config.TransferPriceOut = Configuration.TTransferPrice.groupSalePrice Then
                SQL &= String.Format(" g.{0} AS InvoicePrice", priceColumn)
            Else
                SQL &= " o.PriceOut AS InvoicePrice"
            End If
        End If

        Return SQL

    End Function

    ''' <summary>
    ''' Names the price column, or with isVat the VAT column, at which a document type is valued.
    ''' The first Case has no body, so its types drop out of the Select.
    ''' </summary>
    Private Function GetCalculationPrice(ByVal operType As CommonModule.TOperType, Optional ByVal isVat As Boolean = False) As String

        Select Case operType
            Case TOperType.ReceiptSupplier, TOperType.ReceiptImport, _
                TOperType.Production, TOperType.ConsumPermission, _
                TOperType.ReceiptProduction, TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote, _
                TOperType.ConsigReceiveFromSupplier, TOperType.ReturnToSupplier, TOperType.ConsigReturnFromSuppler

            Case TOperType.Revision
                If config.RevisionPaymentType = Configuration.TRevisionPaymentType.PurchasePrice Then
                    If isVat Then
                        Return "VatIn"
                    Else
                        Return "PriceIn"
                    End If
                Else
                    If isVat Then
                        Return "VatOut"
                    Else
                        Return "PriceOut"
                    End If
                End If

            Case TOperType.TransferBetweenStores, TOperType.TransferBetweenMOL
                If config.TransferPriceOut = Configuration.TTransferPrice.purchasePrice Then
                    If isVat Then
                        Return "VatIn"
                    Else
                        Return "PriceIn"
                    End If
                Else
                    If isVat Then
                        Return "VatOut"
                    Else
                        Return "PriceOut"
                    End If
                End If

            Case TOperType.WriteOffGood
                If config.WriteOffByPriceOut Then
                    If isVat Then
                        Return "VatOut"
                    Else
                        Return "PriceOut"
                    End If
                Else
                    If isVat Then
                        Return "VatIn"
                    Else
                        Return "PriceIn"
                    End If
                End If

            Case Else
                If isVat Then
                    Return "VatOut"
                Else
                    Return "PriceOut"
                End If
        End Select

        ' Reached only from the bodiless first Case; every other branch returns inside the Select.
        If isVat Then
            Return "VatIn"
        Else
            Return "PriceIn"
        End If

    End Function

    ''' <summary>
    ''' Returns a SQL expression for the OperationName column of detail lines. For Production and
    ''' WriteOffMaterialsByConsump, a CASE on o.Opertype labels lines of the paired type with the
    ''' products text and the rest with the materials text. Other types get a single space.
    ''' </summary>
    Private Function GetOperationName(ByVal operType As CommonModule.TOperType) As String

        Dim SQL As String
        Dim nPrefix As String = String.Empty

        ' N is prefixed when config.DatabaseType is Msaccess, as in GetDocumentData.
        If config.DatabaseType = TDBAccessType.Msaccess Then
            nPrefix = "N"
        End If

        Select Case operType

            Case TOperType.Production
                ' The paired type is compared by its numeric value, and the resource texts are
                ' embedded as quoted literals.
                SQL = "CASE o.Opertype WHEN " & CInt(TOperType.ConsumPermission) & " THEN " + nPrefix + "'" & Dictionary.GetResource("strProducts") + "' ELSE " + nPrefix + "'" & Dictionary.GetResource("strMaterials") + "' END"
            Case TOperType.WriteOffMaterialsByConsump
                SQL = "CASE o.Opertype WHEN " & CInt(TOperType.WriteOffProductsByConsump) & " THEN " + nPrefix + "'" & Dictionary.GetResource("strProducts") + "' ELSE " + nPrefix + "'" & Dictionary.GetResource("strMaterials") + "' END"
            Case Else
                SQL = "' '"
        End Select

        Return SQL

    End Function

    ''' <summary>
    ''' Localized caption for the OperDescription header column. Types not listed get an empty
    ''' string.
    ''' </summary>
    Private Function GetOperDescription(ByVal operType As CommonModule.TOperType) As String

        Select Case operType

            Case TOperType.ConsigGive
                Return Dictionary.GetResource("strRPTConsigGiveProtocol")

            Case TOperType.Consignment
                Return Dictionary.GetResource("strRPTConsigReturnProtocol")

            Case TOperType.Sale, TOperType.ReturnFromClient
                Return Dictionary.GetResource("strGoodVoucherSale")

            Case TOperType.ReceiptSupplier
                Return Dictionary.GetResource("strGoodVoucherDelivery")
            Case TOperType.Revision
                Return Dictionary.GetResource("strRevisionProtocol")

            Case TOperType.TransferBetweenStores, TOperType.TransferBetweenMOL
                Return Dictionary.GetResource("strRPTGoodVoucherTransfer")

            Case TOperType.AdvanceReceiptFromSupplier
                Return Dictionary.GetResource("strReceivedDebitNote")

            Case TOperType.AdvanceCreditNote
                Return Dictionary.GetResource("strReceivedCreditNote")

            Case TOperType.ConsigReceiveFromSupplier
                Return Dictionary.GetResource("strGoodVoucherConsigGiveBySupplier")

            Case TOperType.ReturnToSupplier
                Return Dictionary.GetResource("strGoodVoucherConsigAcctBySupplier")

            Case TOperType.ConsigReturnFromSuppler
                Return Dictionary.GetResource("strGoodVoucherConsigReturnBySupplier")

            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Russian invoices, other than supplier advance notes, replace the Note column with a literal
    ''' "lines|quantity" text, both spelled out in words by the helpers below. Every other document
    ''' keeps MIN(o.Note). The fragment ends with a comma because the header SELECT relies on it.
    ''' </summary>
    Private Function GetNoteExpression(ByVal isInvoice As Boolean, ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object()) As String
        Dim noteAlias As String

        noteAlias = "MIN(o.Note) AS [Note],"

        If isInvoice Then
            If config.Country = TCountry.Russia Then
                Select Case operType
                    Case TOperType.AdvanceReceiptFromSupplier, TOperType.AdvanceCreditNote
                    Case Else
                        Dim invoiceInfo As String = GetInvoiceRowsCount(operType, objNumbers)
                        ' A '|' separates the line-count words from the quantity words.
                        invoiceInfo &= "|" & GetQuantitySum(operType, objNumbers)
                        noteAlias = String.Format("'{0}' AS [Note],", invoiceInfo)
                End Select
            End If
        End If

        Return noteAlias
    End Function

    ''' <summary>
    ''' Counts the lines of the accounts and spells the count in Russian. It then swaps the currency
    ''' ending that NumberToText appends for a count noun in the matching grammatical form.
    ''' </summary>
    Private Function GetInvoiceRowsCount(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object()) As String
        Dim SQL As String
        Dim retValue As String

        Try
            SQL = String.Empty
            SQL &= " SELECT COUNT(1) FROM operations"

            If operType = TOperType.Sale Or operType = TOperType.ReturnFromClient Then
                SQL &= " WHERE (OperType = " + (CInt(TOperType.Sale)).ToString + " OR OperType = " + (CInt(TOperType.ReturnFromClient)).ToString + ")"
            ElseIf operType = TOperType.ReceiptSupplier Or operType = TOperType.ReturnToSupplier Then
                SQL &= " WHERE (OperType = " + (CInt(TOperType.ReceiptSupplier)).ToString + " OR OperType = " + (CInt(TOperType.ReturnToSupplier)).ToString + ")"
            Else
                SQL &= " WHERE OperType = " & CInt(operType)
            End If

            SQL &= " AND Acct IN (" & GetParamsStatement(objNumbers) & ")"


            ' COUNT(1) counts lines, not distinct goods, over the bound account numbers.
            Dim count As Integer = dbConnection.ExecuteScalar(SQL, objNumbers)

            retValue = NumberToText.Convert(count, TLanguage.lgRussian, TCountry.Russia)

            ' Counts from 10 to 19 (count \ 10 = 1) take the plural ending; otherwise the last
            ' digit decides. A last digit of 1 gives the singular, 2 to 4 the paucal form, and
            ' anything else the plural. For 23 lines, 23 \ 10 = 2, so the last digit 3 selects the
            ' paucal replacement.
            Dim j As Integer = count \ 10
            If j = 1 Then
                retValue = retValue.Replace("рублей ровно", "мест")
            Else
                j = count - (count \ 10 * 10)
                Select Case j
                    Case 1
                        retValue = retValue.Replace("дин рубль ровно", "дно место")
                    Case 2, 3, 4
                        retValue = retValue.Replace("рубля ровно", "места")
                    Case Else
                        retValue = retValue.Replace("рублей ровно", "мест")
                End Select
            End If


        Catch ex As Exception
            ' Any error, including an empty result, leaves a single space.
            retValue = " "
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Sums the quantities of the accounts and spells them in Russian words, with the same ending
    ''' rules as GetInvoiceRowsCount.
    ''' </summary>
    Private Function GetQuantitySum(ByVal operType As CommonModule.TOperType, ByVal objNumbers As Object()) As String
        Dim SQL As String
        Dim retValue As String

        Try
            SQL = String.Empty
            SQL &= " SELECT SUM(qtty) FROM operations"

            If operType = TOperType.Sale Or operType = TOperType.ReturnFromClient Then
                SQL &= " WHERE (OperType = " + (CInt(TOperType.Sale)).ToString + " OR OperType = " + (CInt(TOperType.ReturnFromClient)).ToString + ")"
            ElseIf operType = TOperType.ReceiptSupplier Or operType = TOperType.ReturnToSupplier Then
                SQL &= " WHERE (OperType = " + (CInt(TOperType.ReceiptSupplier)).ToString + " OR OperType = " + (CInt(TOperType.ReturnToSupplier)).ToString + ")"
            Else
                SQL &= " WHERE OperType = " & CInt(operType)
            End If

            SQL &= " AND Acct IN (" & GetParamsStatement(objNumbers) & ")"


            ' The sum is stored in an Integer, so a fractional total is rounded before it is
            ' spelled out.
            Dim count As Integer = dbConnection.ExecuteScalar(SQL, objNumbers)

            retValue = NumberToText.Convert(count, TLanguage.lgRussian, TCountry.Russia)

            Dim j As Integer = count \ 10
            If j = 1 Then
                retValue = retValue.Replace("рублей ровно", "позиций")
            Else
                j = count - (count \ 10 * 10)
                Select Case j
                    Case 1
                        retValue = retValue.Replace("дин рубль ровно", "дна позиция")
                    Case 2, 3, 4
                        retValue = retValue.Replace("рубля ровно", "позиции")
                    Case Else
                        retValue = retValue.Replace("рублей ровно", "позиций")
                End Select
            End If


        Catch ex As Exception
            retValue = " "
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Looks for an installed specific culture whose region's ISO currency code equals the code
    ''' stored as currency 1, and returns that region's local symbol. With no match, the stored code
    ''' itself is returned.
    ''' </summary>
    Private Function GetDefaultCurrencySymbol() As String
        Dim SQL As String = "SELECT [currency] FROM currencies WHERE ID = 1"
        Dim defaultCurrency As String = dbConnection.ExecuteScalar(SQL)
        Dim isoSymbol As String

        For Each cul As Globalization.CultureInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.InstalledWin32Cultures)
            ' LCID 127 is the invariant culture and neutral cultures have no region, so both are
            ' skipped. RegionInfo failures for other cultures are swallowed.
            If cul.LCID <> 127 And Not cul.IsNeutralCulture Then
                Try
                    Dim ri As New Globalization.RegionInfo(cul.LCID)

                    isoSymbol = ri.ISOCurrencySymbol

                    ' The old code BGL is treated as BGN when comparing.
                    If isoSymbol = "BGL" Then isoSymbol = "BGN"

                    If isoSymbol = defaultCurrency Then
                        Return ri.CurrencySymbol
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

        Return defaultCurrency
    End Function

    ''' <summary>
    ''' Adds the Picture and PictureQR byte-array columns to OperationHeader and fills them for the
    ''' header's first row. Bulgaria and Serbia draw a QR image from document data, save it to a
    ''' .png file under the QRCodes folder of the application data path and read the file back; then
    ''' the configured logo file is loaded. Everything runs inside one Try with an empty Catch, so
    ''' any failure skips the remaining steps and no error reaches the caller.
    ''' </summary>
    Private Sub AddLogoColumn(ByRef documentDataSet As DataSet, ByVal isInvoice As Boolean)
        Dim imageData As Byte()
        Dim imagePath As String, qrPath As String
        Dim previousDebt As Double = 0.0
        Dim vatSum As Double = 0.0

        Try
            ' Add additional columns for images
            documentDataSet.Tables("OperationHeader").Columns.Add("Picture", System.Type.GetType("System.Byte[]"))
            ' Both columns are added before any data is read, so they exist even when a later step
            ' fails.
            documentDataSet.Tables("OperationHeader").Columns.Add("PictureQR", System.Type.GetType("System.Byte[]"))

            Dim valueObject As Object
            Select Case config.Country
                Case TCountry.Bulgaria
                    ' Determine the path for the QRCode
                    qrPath = IO.Path.Combine(CommonModule.GetApplicationDataPath(), "QRCodes")
                    ' The QRCodes folder is created on first use.
                    If Not IO.Directory.Exists(qrPath) Then
                        IO.Directory.CreateDirectory(qrPath)
                    End If

                    Dim operatorName As String = String.Empty
                    ' The operation type of the header row selects the code, number and date used
                    ' in the payload and the file name.
                    Dim operType As CommonModule.TOperType = CType(documentDataSet.Tables("OperationHeader").Rows(0)("Opertype"), CommonModule.TOperType)

                    ' Initialize the variables
                    Dim servType As Int16
                    Dim docNum As Int64
                    Dim docDate As Date

                    ' Invoices use the invoice number and date, other documents the receipt number
                    ' and date. servType takes the value listed for each case.
                    If operType = TOperType.Sale OrElse operType = TOperType.ReturnFromClient Then
                        If (isInvoice) Then
                            servType = 1
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceDate")
                            operatorName = "Invoice"
                        Else
                            servType = 5
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptDate")
                            operatorName = "Sale"
                        End If

                    ElseIf operType = TOperType.Proforma Then
                        servType = 6
                        docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                        docDate = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptDate")
                        operatorName = "Proform"

                    ElseIf operType = TOperType.AdvanceInvCreditNote Then
                        servType = 3
                        If (isInvoice) Then
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceDate")
                            operatorName = "InvCreditNote"
                        Else
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptDate")
                            operatorName = "CreditNote"
                        End If

                    ElseIf operType = TOperType.AdvanceInvDebitNote Then
                        servType = 2
                        If (isInvoice) Then
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceDate")
                            operatorName = "InvDebitNote"
                        Else
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            docDate = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptDate")
                            operatorName = "DebitNote"
                        End If

                    Else
                        ' Other types leave the country's Select without a QR image; the logo
                        ' below is still loaded.
                        Exit Select
                    End If

                    ' Despite its name, previousDebt holds the header's Total, which is printed as
                    ' both the H and O fields.
                    previousDebt = documentDataSet.Tables("OperationHeader").Rows(0)("Total")

                    ' D10 pads the number to ten digits, so invoice 123 becomes
                    ' Invoice0000000123.png; an existing file of that name is replaced below.
                    qrPath = IO.Path.Combine(qrPath, $"{operatorName}{docNum.ToString("D10")}.png")

                    ' Each field is a "prefix:value" line. AppendValueByPrefix drops values that
                    ' are blank after trimming.
                    Dim sb As New List(Of String)
                    AppendValueByPrefix(sb, "A", 1)
                    ' Field B is the fixed country code BG. F and G take the Bulstat of the
                    ' company and the partner, so the Partner table needs a row.
                    AppendValueByPrefix(sb, "B", "BG")
                    AppendValueByPrefix(sb, "C", servType)
                    AppendValueByPrefix(sb, "D", docNum.ToString("D10"))
                    AppendValueByPrefix(sb, "E", docDate.ToString("dd.MM.yyyy"))
                    AppendValueByPrefix(sb, "F", CStr(documentDataSet.Tables("MyCompany").Rows(0)("Bulstat")))
                    AppendValueByPrefix(sb, "G", CStr(documentDataSet.Tables("Partner").Rows(0)("Bulstat")))
                    AppendValueByPrefix(sb, "H", previousDebt.ToString("N2"))

                    vatSum = 0.0
                    valueObject = documentDataSet.Tables("VatGroups").Compute("SUM(SubTotal) - SUM(VATSubTotal)", "VATPercent = 20")
                    If Not DBNull.Value.Equals(valueObject) Then Double.TryParse(valueObject, vatSum)
                    If vatSum > 0.0 Then AppendValueByPrefix(sb, "I", vatSum.ToString("N2"))

                    vatSum = 0.0
                    valueObject = documentDataSet.Tables("VatGroups").Compute("SUM(VATSubTotal)", "VATPercent = 20")
                    If Not DBNull.Value.Equals(valueObject) Then Double.TryParse(valueObject, vatSum)
                    If vatSum > 0.0 Then AppendValueByPrefix(sb, "J", vatSum.ToString("N2"))

                    vatSum = 0.0
                    valueObject = documentDataSet.Tables("VatGroups").Compute("SUM(SubTotal) - SUM(VATSubTotal)", "VATPercent = 9")
                    If Not DBNull.Value.Equals(valueObject) Then Double.TryParse(valueObject, vatSum)
                    If vatSum > 0.0 Then AppendValueByPrefix(sb, "K", vatSum.ToString("N2"))

                    vatSum = 0.0
                    valueObject = documentDataSet.Tables("VatGroups").Compute("SUM(VATSubTotal)", "VATPercent = 9")
                    If Not DBNull.Value.Equals(valueObject) Then Double.TryParse(valueObject, vatSum)
                    If vatSum > 0.0 Then AppendValueByPrefix(sb, "L", vatSum.ToString("N2"))

                    vatSum = 0.0
                    valueObject = documentDataSet.Tables("VatGroups").Compute("SUM(VATSubTotal)", "VATPercent = 0")
                    If Not DBNull.Value.Equals(valueObject) Then Double.TryParse(valueObject, vatSum)
                    If vatSum > 0.0 Then AppendValueByPrefix(sb, "M", vatSum.ToString("N2"))

                    ' N is the payment method of the first Payment row, or 1 when there is none.
                    ' It is reduced by 1, taken as a TPaymentType and mapped by GetODXPaymentType.
                    AppendValueByPrefix(sb, "N", GetODXPaymentType(CInt(If(documentDataSet.Tables("Payment").Rows.Count = 0, 1, documentDataSet.Tables("Payment").Rows(0)("PaymentMethod"))) - 1))
                    AppendValueByPrefix(sb, "O", previousDebt.ToString("N2"))
                    ' P is the company bank account. Q is the header's Reason when it is not null,
                    ' and R and S are the company name and VAT number.
                    AppendValueByPrefix(sb, "P", CStr(documentDataSet.Tables("MyCompany").Rows(0)("BankAccount")))

                    valueObject = documentDataSet.Tables("OperationHeader").Rows(0)("Reason")
                    If Not DBNull.Value.Equals(valueObject) Then AppendValueByPrefix(sb, "Q", CStr(valueObject))

                    AppendValueByPrefix(sb, "R", CStr(documentDataSet.Tables("MyCompany").Rows(0)("Company")))
                    AppendValueByPrefix(sb, "S", CStr(documentDataSet.Tables("MyCompany").Rows(0)("VatID")))

                    Dim qrData As String
                    ' Lines are joined with Environment.NewLine, and a final newline closes the
                    ' last field.
                    qrData = String.Join(Environment.NewLine, sb)
                    qrData &= Environment.NewLine

                    Dim colorBlack As New SolidBrush(Color.Black)
                    Dim colorRed As New SolidBrush(Color.Red)
                    Dim colorGreen As New SolidBrush(Color.Green)
                    Dim colorYellow As New SolidBrush(Color.Yellow)
                    Dim colorBlue As New SolidBrush(Color.Blue)
                    Dim colorWhite As New SolidBrush(Color.White)

                    ' The encoder uses the highest error-correction level, an automatic version,
                    ' the best mask, no quiet zone and UTF-8 text.
                    Dim qr As New Telbebex.QRCode
                    qr.ErrorLevel = Telbebex.QRCode.vbQRErrorLevel.vbQRErrorLevel_H
                    qr.Version = Telbebex.QRCode.vbQRVersion.vbQRVersion_Auto
                    qr.FindBestMask = True
                    qr.ShowMarkers = False
                    qr.QuietZone = 0
                    qr.UTF8 = True

                    Dim qrImage As New Bitmap(350, 350)
                    Dim gr As Graphics = Graphics.FromImage(qrImage)

                    ' The payload is encoded as Windows-1251 bytes, made URL-safe with
                    ' UrlTokenEncode and placed as the Doc query value of a fixed web address,
                    ' which is what gets encoded.
                    qrData = String.Format("https://odx.bg/?Doc={0}", UrlTokenEncode(Encoding.GetEncoding(1251).GetBytes(qrData).ToArray))
                    ' The first 350-pixel bitmap only sets the module size. For a 57-module
                    ' symbol, 350 / 57 rounds to 6, so a 342-pixel bitmap replaces it and the
                    ' offset works out to 0. If encoding fails, the unpainted 350-pixel bitmap is
                    ' still saved and attached.
                    If qr.Encode(qrData) = Telbebex.QRCode.vbQRError.vbQRError_OK Then
                        Dim size As Integer, pixelSize As Integer, qrWidthOffset As Single
                        size = qr.Size
                        pixelSize = qrImage.Width / size
                        gr.Dispose() : qrImage.Dispose()
                        qrImage = New Bitmap(size * pixelSize, size * pixelSize)

                        qrWidthOffset = qrImage.Width - pixelSize * size
                        If (qrWidthOffset) < 0 Then
                            qrImage = New Bitmap(qrImage.Width + CInt(Math.Abs(qrWidthOffset / 2)) + 10, qrImage.Height + CInt(Math.Abs(qrWidthOffset / 2) + 10))
                            qrWidthOffset = 0
                        End If

                        gr = Graphics.FromImage(qrImage)

                        gr.Clear(Color.White)
                        Dim data As Int16(,), drawColor As Brush

                        ' Matrix cells 1 to 5 choose black, red, green, yellow or blue, and
                        ' anything else stays white. Row i sets the y position and column j the x
                        ' position.
                        data = qr.Matrix
                        For i = 0 To size - 1
                            For j = 0 To size - 1
                                drawColor = colorWhite
                                Select Case data(i, j)
                                    Case 1
                                        drawColor = colorBlack
                                    Case 2
                                        drawColor = colorRed
                                    Case 3
                                        drawColor = colorGreen
                                    Case 4
                                        drawColor = colorYellow
                                    Case 5
                                        drawColor = colorBlue
                                End Select
                                gr.FillRectangle(drawColor, qrWidthOffset + j * pixelSize, qrWidthOffset + i * pixelSize, pixelSize, pixelSize)
                            Next
                        Next
                    End If

                    ' An existing file of the same name is deleted first.
                    If IO.File.Exists(qrPath) Then IO.File.Delete(qrPath)
                    qrImage.Save(qrPath)

                    gr.Dispose()
                    qrImage.Dispose()
                    ' The brushes, graphics and bitmap are disposed before the file is reopened
                    ' for reading.
                    colorBlack.Dispose() : colorRed.Dispose() : colorGreen.Dispose() : colorYellow.Dispose() : colorBlue.Dispose() : colorWhite.Dispose()

                    qr = Nothing

                    ' Reading the saved file back gives the bytes stored in PictureQR.
                    Using bin As New IO.BinaryReader(New IO.FileStream(qrPath, IO.FileMode.Open, IO.FileAccess.Read))
                        documentDataSet.Tables("OperationHeader").Rows(0)("PictureQR") = bin.ReadBytes(Convert.ToInt32(bin.BaseStream.Length))
                        bin.Close()
                    End Using
                ' Serbia builds a binary tag-length-value payload and encodes it as Base64 text.
                ' Sale, Refund, Proforma and the two advance note types get a QR image; any other
                ' type exits the Select.
                Case TCountry.Serbia
                    ' Determine the path for the QRCode
                    qrPath = IO.Path.Combine(CommonModule.GetApplicationDataPath(), "QRCodes")
                    If Not IO.Directory.Exists(qrPath) Then
                        IO.Directory.CreateDirectory(qrPath)
                    End If

                    ' Initialize the variables
                    Dim docNum As Int64
                    Dim operType As CommonModule.TOperType = CType(documentDataSet.Tables("OperationHeader").Rows(0)("Opertype"), CommonModule.TOperType)
                    If operType = TOperType.Sale Then
                        If isInvoice Then
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            qrPath = IO.Path.Combine(qrPath, "Invoice" + docNum.ToString("D10") + ".png")
                        Else
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            qrPath = IO.Path.Combine(qrPath, "Sale" + docNum.ToString("D10") + ".png")
                        End If
                    ElseIf operType = TOperType.Refund Then
                        docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                        qrPath = IO.Path.Combine(qrPath, "Refund" + docNum.ToString("D10") + ".png")
                    ElseIf operType = TOperType.Proforma Then
                        docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                        qrPath = IO.Path.Combine(qrPath, "Proform" + docNum.ToString("D10") + ".png")
                    ElseIf operType = TOperType.AdvanceInvCreditNote Then
                        If isInvoice Then
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            qrPath = IO.Path.Combine(qrPath, "InvCreditNote" + docNum.ToString("D10") + ".png")
                        Else
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            qrPath = IO.Path.Combine(qrPath, "CreditNote" + docNum.ToString("D10") + ".png")
                        End If
                    ElseIf operType = TOperType.AdvanceInvDebitNote Then
                        If isInvoice Then
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("InvoiceNo")
                            qrPath = IO.Path.Combine(qrPath, "InvDebitNote" + docNum.ToString("D10") + ".png")
                        Else
                            docNum = documentDataSet.Tables("OperationHeader").Rows(0)("ReceiptNo")
                            qrPath = IO.Path.Combine(qrPath, "DebitNote" + docNum.ToString("D10") + ".png")
                        End If
                    Else
                        Exit Select
                    End If

                    ' Tags 01 to 05 carry the company name, VAT number, timestamp, total and VAT
                    ' total.
                    Dim tlv As List(Of Byte) = New List(Of Byte)
                    AppendTag(tlv, "01", documentDataSet.Tables("MyCompany")(0)("Company").ToString())
                    AppendTag(tlv, "02", documentDataSet.Tables("MyCompany")(0)("VatID").ToString())
                    ' The timestamp comes from the first detail line's UserRealTime. It is
                    ' round-tripped through the "o" format and printed with a literal T and a
                    ' trailing Z.
                    Dim realTime As Date = CDate(documentDataSet.Tables("OperationDetails")(0)("UserRealTime").ToString())
                    realTime = CDate(realTime.ToString("o"))
                    AppendTag(tlv, "03", realTime.ToString("yyyy-MM-ddTHH:mm:ssZ"))
                    ' The total is rounded to two places and printed with "0.00".
                    AppendTag(tlv, "04", CommonModule.MIRound(CDbl(documentDataSet.Tables("OperationHeader").Rows(0)("Total")), 2).ToString("0.00"))
                    previousDebt = 0.0
                    ' previousDebt is reused to sum VATSubTotal over all VAT groups for tag 05.
                    For Each r As DataRow In documentDataSet.Tables("VatGroups").Rows
                        previousDebt += CDbl(r("VATSubTotal"))
                    Next

                    AppendTag(tlv, "05", CommonModule.MIRound(previousDebt, 2).ToString("0.00"))

                    Dim imgQR As New Bitmap(350, 350)

                    Dim gr As Graphics = Graphics.FromImage(imgQR)

                    Dim colorBlack As New SolidBrush(Color.Black)
                    Dim colorRed As New SolidBrush(Color.Red)
                    Dim colorGreen As New SolidBrush(Color.Green)
                    Dim colorYellow As New SolidBrush(Color.Yellow)
                    Dim colorBlue As New SolidBrush(Color.Blue)
                    Dim colorWhite As New SolidBrush(Color.White)

                    Dim qr As New Telbebex.QRCode
                    qr.ErrorLevel = Telbebex.QRCode.vbQRErrorLevel.vbQRErrorLevel_H
                    qr.Version = Telbebex.QRCode.vbQRVersion.vbQRVersion_Auto
                    qr.FindBestMask = True
                    qr.ShowMarkers = False
                    qr.QuietZone = 0
                    qr.UTF8 = True

                    If qr.Encode(Convert.ToBase64String(tlv.ToArray())) = Telbebex.QRCode.vbQRError.vbQRError_OK Then
                        Dim size As Integer, pixelSize As Integer, qrWidthOffset As Single
                        size = qr.Size
                        ' Same sizing as the Bulgarian branch: 350 divided by the module count,
                        ' rounded, sets the side of each square.
                        pixelSize = imgQR.Width / size
                        gr.Dispose() : imgQR.Dispose()
                        imgQR = New Bitmap(size * pixelSize, size * pixelSize)

                        qrWidthOffset = imgQR.Width - pixelSize * size
                        If (qrWidthOffset) < 0 Then
                            imgQR = New Bitmap(imgQR.Width + CInt(Math.Abs(qrWidthOffset / 2)) + 10, imgQR.Height + CInt(Math.Abs(qrWidthOffset / 2) + 10))
                            qrWidthOffset = 0
                        End If

                        gr = Graphics.FromImage(imgQR)

                        gr.Clear(Color.White)
                        Dim data As Int16(,), drawColor As Brush

                        data = qr.Matrix
                        For i = 0 To size - 1
                            For j = 0 To size - 1
                                drawColor = colorWhite
                                Select Case data(i, j)
                                    Case 1
                                        drawColor = colorBlack
                                    Case 2
                                        drawColor = colorRed
                                    Case 3
                                        drawColor = colorGreen
                                    Case 4
                                        drawColor = colorYellow
                                    Case 5
                                        drawColor = colorBlue

                                End Select
                                gr.FillRectangle(drawColor, qrWidthOffset + j * pixelSize, qrWidthOffset + i * pixelSize, pixelSize, pixelSize)
                            Next
                        Next
                    End If

                    If IO.File.Exists(qrPath) Then IO.File.Delete(qrPath)
                    imgQR.Save(qrPath)

                    gr.Dispose()
                    imgQR.Dispose()
                    colorBlack.Dispose() : colorRed.Dispose() : colorGreen.Dispose() : colorYellow.Dispose() : colorBlue.Dispose() : colorWhite.Dispose()

                    qr = Nothing

                    Using bin As New IO.BinaryReader(New IO.FileStream(qrPath, IO.FileMode.Open, IO.FileAccess.Read))
                        documentDataSet.Tables("OperationHeader").Rows(0)("PictureQR") = bin.ReadBytes(Convert.ToInt32(bin.BaseStream.Length))
                        bin.Close()
                    End Using
            End Select

            ' Determine the path for the logo
            imagePath = config.LogoName()

            ' If no image path was determined exit
            If imagePath = String.Empty Then Exit Sub

            ' Reached only when config.LogoName gave a non-empty path. The whole file goes into
            ' Picture of the first header row.
            Dim imgReader As New IO.BinaryReader(New IO.FileStream(imagePath, IO.FileMode.Open, IO.FileAccess.Read))
            imageData = imgReader.ReadBytes(Convert.ToInt32(imgReader.BaseStream.Length))
            imgReader.Close()

            documentDataSet.Tables("OperationHeader").Rows(0)("Picture") = imageData

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends one tag-length-value entry. The tag string is read as a decimal number and written
    ''' as that character's UTF-8 bytes, so "01" becomes the byte 1. The length is the UTF-8 byte
    ''' count of the value. Its hex formatting and parsing cancel out, so "ABC" gives the byte 3,
    ''' while a length of 128 or more becomes two UTF-8 bytes.
    ''' </summary>
    Private Sub AppendTag(ByRef tlv As List(Of Byte), ByVal tag As String, ByVal value As String)
        tlv.AddRange(System.Text.Encoding.UTF8.GetBytes(ChrW(Convert.ToInt32(tag))))
        tlv.AddRange(System.Text.Encoding.UTF8.GetBytes(ChrW(Convert.ToInt32(System.Text.Encoding.UTF8.GetBytes(value).Length.ToString("x2"), 16))))
        ' The value is then written character by character in UTF-8.
        For Each chr As Char In value
            tlv.AddRange(System.Text.Encoding.UTF8.GetBytes(chr))
        Next
    End Sub

    ''' <summary>
    ''' Adds "prefix:value" only when the value's text is not blank: ("C", 5) adds "C:5", while an
    ''' empty string adds nothing.
    ''' </summary>
    Private Sub AppendValueByPrefix(ByRef collection As List(Of String), ByVal prefix As String, ByVal value As Object)
        If value.ToString.Trim.Length > 0 Then collection.Add($"{prefix}:{value}")
    End Sub

    ''' <summary>
    ''' Maps TPaymentType to the payment code written in field N. Any value not listed maps to 3.
    ''' </summary>
    Private Function GetODXPaymentType(ByVal paymentType As TPaymentType) As Int16
        Select Case paymentType
            Case TPaymentType.Debit
                Return 1
            Case TPaymentType.Transfer
                Return 3
            Case TPaymentType.Clearing
                Return 2
            Case TPaymentType.Credit
                Return 5
            Case Else
                Return 3
        End Select
    End Function

    ''' <summary>
    ''' Base64-encodes the bytes in a URL-safe form: '+' becomes '-', '/' becomes '_', and the '='
    ''' padding is removed and replaced by a trailing digit. Four bytes encode to eight characters
    ''' ending in "==", so the result is the first six characters plus '2'. Null input throws, and
    ''' empty input returns an empty string.
    ''' </summary>
    Private Function UrlTokenEncode(input As Byte()) As String
        If input Is Nothing Then Throw New ArgumentNullException("input")
        If input.Length < 1 Then Return String.Empty

        Dim str As String = Nothing
        Dim length As Integer = 0

        Dim retVal As Char() = Nothing

        str = Convert.ToBase64String(input)

        If str Is Nothing Then Return Nothing

        length = str.Length
        ' Trailing '=' characters are counted off from the end.
        While length > 0 AndAlso str(length - 1) = "="c
            length -= 1
        End While

        ' New Char(length) has length + 1 elements in Visual Basic. The extra last slot holds '0'
        ' plus the number of removed pad characters, which is '0', '1' or '2'.
        retVal = New Char(length) {}
        retVal(length) = ChrW(AscW("0"c) + str.Length - length)

        For i = 0 To length - 1
            Dim ch As Char = str(i)
            Select Case ch
                Case "+"c
                    retVal(i) = "-"c
                    Continue For
                Case "/"c
                    retVal(i) = "_"c
                    Continue For
                Case "="c
                    retVal(i) = ch
                    Continue For
            End Select
            retVal(i) = ch
        Next

        Return New String(retVal)
    End Function

    ''' <summary>
    ''' Returns the total stock of a good over every store row.
    ''' </summary>
    Private Function GetItemQuantityForAllLocations(ByVal itemID As Integer) As Double

        Dim SQL As String = "SELECT SUM(Qtty) FROM store WHERE GoodID = ?"

        Try
            ' With no store rows, ExecuteScalar yields DBNull, CDbl throws and the Catch falls
            ' through to return 0, as it does for any other error.
            Return CDbl(dbConnection.ExecuteScalar(SQL, New Object() {itemID}))
        Catch ex As Exception
        End Try

        Return 0.0

    End Function

End Class
