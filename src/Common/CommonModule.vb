Imports System.IO
Imports Telbebex.Resources

Namespace Common

    ''' <summary>
    ''' Types and helpers shared by the whole program.
    ''' </summary>
    Public Module CommonModule

#Region "Enums"
        ''' <summary>
        ''' 0 is the classic style, 1..7 are the styles strDocStyle01..07, 8 is strSpecial; -1 marks
        ''' an unknown style. A styled template is named after its style, e.g.
        ''' InvoiceForestGreen.rpt.
        ''' </summary>
        Public Enum TDocStyles
            Undefined = -1
            Classic = 0
            DesertYellow = 1
            ForestGreen = 2
            VolcanoRed = 3
            TurquoiseBlue = 4
            NeutralGray = 5
            Logo = 6
            Matrix = 7
            Special = 8
        End Enum

        ''' <summary>
        ''' No prints only, Email mails only, PrintAndEmail does both, and SendEmailSilently mails
        ''' without changing whether Excel is shown. Print is the state left after an email-only
        ''' send.
        ''' </summary>
        Public Enum PrintAndSendEmail
            No = 0
            Print = 1
            Email = 2
            PrintAndEmail = 3
            SendEmailSilently = 4
        End Enum

        Public Enum TLanguage
            lgBulgarian
            lgRussian
            lgUkrainian
            lgMacedonian
            lgItalian
            lgSpanish
            lgFrench
            lgPortuguese
            lgRomanian
            lgGreek
            lgArabic
            lgGeorgian
            lgCzech
            lgLatvian
            lgPolish
            lgSerbian
            lgTurkish
            English
            cnDutch
        End Enum

        Public Enum TCountry
            Bulgaria
            USA
            Brasil
            Colombia
            Kenya
            Zambia
            Russia
            Belarus
            Kazakhstan
            Armenia
            Moldova
            Greece
            Macedonia
            Canada
            Ukraine
            Serbia
        End Enum

        ''' <summary>
        ''' Equal to the Entry IDs of the embedded EntryPoints.xml.
        ''' </summary>
        Public Enum TDocumentsTag
            Purchase = 1
            Sale
            StockTaking
            Waste
            ManufacturingProduction
            ComplexProduction
            AutoProduction
            Transfer
            Writeoff
            RequestForPurchase
            Offer
            Proforma
            ConsignationGiving
            SalesOnConsignment
            ConsignmentReturn
            Order
            WarrantyCard
            RefundReceipt
            Invoice
            IssuedDebitNote
            IssuedCreditNote
            ChangePrices
            LotList
            Pay
            AdvancePayment
            ReceivedInvoice
            PurchaseAndReceivedInvoice
            CashOrderCredit
            CashOrderDebit
            Revaluation
            PriceChangeAfterPurchase
            ReceivedCreditNote
            ReceivedDebitNote
            GroupPayments
            InputControl
            ReceivedConsignment
            DeliveryOnReceivedConsignment
            ReturnReceivedConsignment
        End Enum

        ''' <summary>
        ''' Database codes of the OperType columns.
        ''' </summary>
        Public Enum TOperType
            ReceiptSupplier = 1
            Sale = 2
            Waste = 3
            Revision = 4
            Production = 5
            TransferBetweenStores = 6
            TransferBetweenMOL = 7
            WriteOffGood = 8
            Offer = 9
            Proforma = 10
            ConsigGive = 11
            Consignment = 12
            Refund = 13
            ReturnFromClient = 14
            ReturnToSupplier = 15
            ReceiptImport = 16
            ReceiptProduction = 17
            ConsumPermission = 18
            WriteOffMaterialsByConsump = 19
            WriteOffProductsByConsump = 20
            AdvancePayment = 21
            AdvanceReceiptFromSupplier = 22
            AdvanceCreditNote = 23
            AdvanceInvCreditNote = 24
            AdvanceInvDebitNote = 25
            ConsigReceiveFromSupplier = 26
            ConsigReturnFromSuppler = 27
        End Enum

        ''' <summary>
        ''' Database codes of documents.DocumentType.
        ''' </summary>
        Public Enum TDocumentType
            InvoiceSales = 0
            InvCreditNote = 1
            InvDebitNote = 2
            InvoiceOSS = 3
            InvCreditNoteOSS = 4
        End Enum

        Public Enum TRevaluation
            SubtractAmount
            AddAmount
            DivideByAmount
            MultiplyByAmount
            SubtractPercent
            AddPercent
            BySetPercent
        End Enum

        ''' <summary>
        ''' paymenttypes.PaymentMethod - 1.
        ''' </summary>
        Public Enum TPaymentType
            Debit = 0
            Transfer = 1
            Clearing = 2
            Credit = 3
        End Enum

        ''' <summary>
        ''' Numbered as TDBAccessType; -1 in the document cache means every database.
        ''' </summary>
        Public Enum DatabaseType
            dbLocal = 0
            dbInterbase = 1
            dbMsaccess = 2
            dbMySQL = 3
        End Enum

        Public Enum TDBAccessType
            dbFirebirdClientSide = 0
            dbInterbaseClientSide = 1
            Msaccess = 2
            dbMySQL = 3
        End Enum

#End Region

#Region "Structures"
        Public Structure TGroupResult
            Public ID As Integer
            Public Code As String
        End Structure

        Public Class TObjectRegistration
            Public Property Company As String
        End Class
#End Region

#Region "Email"
        Public EmailProperties As New EmailFields
        Public EmailTo As String
        Public EmailQueue As New Queue(Of EmailFields)
#End Region

        ''' <summary>
        ''' Shows or clears the wait cursor.
        ''' </summary>
        Public Sub Busy(ByVal value As Boolean)
            Cursor.Current = If(value, Cursors.WaitCursor, Cursors.Default)
        End Sub

        ''' <summary>
        ''' Ties the form's F1 help to the given keyword of the help index.
        ''' </summary>
        Public Sub SetHelpKeyword(ByVal form As Form, ByVal keyword As String)
            Dim provider As New HelpProvider
            provider.SetHelpKeyword(form, keyword)
            provider.SetHelpNavigator(form, HelpNavigator.KeywordIndex)
        End Sub

        ''' <summary>
        ''' The program's folder under the user's application data, created on first use.
        ''' </summary>
        Public Function GetApplicationDataPath() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Telbebex", "Warehouse Pro")
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If
            Return folder
        End Function

        ''' <summary>
        ''' Rounds half away from zero.
        ''' </summary>
        Public Function MIRound(ByVal value As Double, ByVal digits As Integer) As Double
            Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' The operation's name from the string table, under the key "strOper" and the member name.
        ''' </summary>
        Public Function GetOperationName(ByVal operType As TOperType) As String
            Return Dictionary.GetResource("strOper" & operType.ToString())
        End Function

        ''' <summary>
        ''' Escapes text for a quoted LIKE pattern of a DataView RowFilter: quotes are doubled and
        ''' the wildcard and bracket characters are bracketed.
        ''' </summary>
        Public Function QualifyRowFilter(ByVal text As String) As String
            Dim result As New System.Text.StringBuilder
            For Each c As Char In text
                Select Case c
                    Case "'"c
                        result.Append("''")
                    Case "*"c, "%"c, "["c, "]"c
                        result.Append("[").Append(c).Append("]")
                    Case Else
                        result.Append(c)
                End Select
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Exports the report to a stream at position 0.
        ''' </summary>
        Public Function ExportCrystalReport(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal format As CrystalDecisions.Shared.ExportFormatType) As Stream
            Dim exported As Stream = report.ExportToStream(format)
            exported.Position = 0
            Return exported
        End Function

    End Module

End Namespace
