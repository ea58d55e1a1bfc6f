Imports System.IO
Imports Telbebex.Common
Imports Telbebex.Common.CommonModule
Imports Telbebex.Documents.PrintCenter
Imports Telbebex.PrintCenter
Imports Telbebex.Resources

''' <summary>
''' Crystal reports printed, previewed and streamed by PrintCenter in print mode, on the shipped
''' reports and a source built here; printed copies are read back from the printer's folder.
''' </summary>
Public Class CrystalDocumentTests

    <Fact>
    Public Sub PrintWritesTheOriginalThenTheCopyToEachPrinterWithItsCopies()
        ' Entry 2 goes to Front with 2 copies and to Back with 1. With OriginalAndCopy, each
        ' printer gets its copy count of originals first and then the same count of copies, so
        ' Front ends with O, O, -, -.
        Using center = NewCenter(TCountry.Bulgaria, Document(2, "SaleClassic.rpt", TDocumentAction.Print, "Front*2", "Back*1"))
            center.DocumentCopies = TDocumentCopies.OriginalAndCopy
            ' Print takes the name "Sale" here and entry ID 2 in the other tests; the Front and
            ' Back marks show that both reach the document of entry 2.
            Assert.Empty(Answering(Sub() center.Print("Sale")))
        End Using
        ' For Bulgaria the copy carries neither the original text nor the copy text, so it counts
        ' as "-".
        Assert.Equal({"O", "O", "-", "-"}, Marks("Front"))
        Assert.Equal({"O", "-"}, Marks("Back"))
        ' The goods name from Source reaches the printed text, checked here on the first file
        ' written to Back.
        Assert.Contains("Coffee", Printed("Back")(0))
    End Sub

    <Fact>
    Public Sub PreviewShowsTheViewerWhosePrintButtonPrintsToThePrintTable()
        Using center = NewCenter(TCountry.Bulgaria, Document(2, "SaleClassic.rpt", TDocumentAction.Preview, "Front*2"))
            ' The viewer callback runs while the preview is open: it reads the single TextBox,
            ' clicks the button named btnPrint, and returns False.
            Dim seen = Answering(Sub() center.Print(2),
                                 Function(viewer)
                                     Assert.Contains("Coffee", viewer.Controls.OfType(Of TextBox)().Single().Text)
                                     CType(viewer.Controls("btnPrint"), Button).PerformClick()
                                     Return False
                                 End Function)
            Assert.Equal({"Sale"}, seen)
        End Using
        ' The viewer's print button prints entry 2's two Front copies, and with DocumentCopies
        ' left as constructed both are marked original.
        Assert.Equal({"O", "O"}, Marks("Front"))
    End Sub

    <Fact>
    Public Sub DocumentStreamsFollowTheCopiesMode()
        Using center = NewCenter(TCountry.Bulgaria, Document(2, "SaleClassic.rpt", TDocumentAction.Print, "Front*1"))
            ' Each tuple pairs a copies mode with the marks expected across the returned streams
            ' in order, one stream per piece, so OriginalAndTwoCopies gives three streams.
            For Each mode In {(TDocumentCopies.Original, "O"), (TDocumentCopies.Copy, "-"), (TDocumentCopies.OriginalAndCopy, "O-"), (TDocumentCopies.OriginalAndTwoCopies, "O--")}
                center.DocumentCopies = mode.Item1
                Dim pdfs = center.GetDocumentStreamCollection("Sale").Cast(Of Stream).Select(Function(s) New StreamReader(s).ReadToEnd()).ToArray()
                ' Every stream must begin with the PDF header that the export writes.
                Assert.All(pdfs, Sub(pdf) Assert.StartsWith("%PDF-", pdf))
                Assert.Equal(mode.Item2, String.Concat(pdfs.Select(AddressOf Mark)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrFailedReportEndsInThePrintingErrorWarning()
        ' Missing.rpt names no shipped report, so printing fails, and the last entry Answering
        ' returns is the strAttention resource text.
        Using center = NewCenter(TCountry.Bulgaria, Document(2, "Missing.rpt", TDocumentAction.Print, "Front*1"))
            Assert.Equal(Dictionary.GetResource("strAttention"), Answering(Sub() center.Print(2)).Last())
        End Using
        ' Printed gives an empty array when the folder was never made, so this check holds both
        ' when no folder exists and when it has no file for Front.
        Assert.Empty(Printed("Front"))

        ' The printer fails: a file stands where its folder would be made.
        Using center = NewCenter(TCountry.Bulgaria, Document(2, "SaleClassic.rpt", TDocumentAction.Print, "Front*1"))
            ' A file at PrintedFolder's path makes Directory.CreateDirectory in the printer stub
            ' throw, because a file already holds that name; this relies on the folder not
            ' existing at this point.
            File.WriteAllText(Stubs.Printing.Printer.PrintedFolder, "")
            Assert.Equal(Dictionary.GetResource("strAttention"), Answering(Sub() center.Print(2)).Last())
        End Using
    End Sub

    <Fact>
    Public Sub ZambiaMarksOnlyTheCopyOfAnInvoiceWithTheCopyText()
        ' Zambia invoices (entry 19) go to Front and sales (entry 2) go to Back, each printed as
        ' an original and a copy.
        Using center = NewCenter(TCountry.Zambia, Document(19, "InvoiceClassic.rpt", TDocumentAction.Print, "Front*1"), Document(2, "SaleClassic.rpt", TDocumentAction.Print, "Back*1"))
            center.DocumentCopies = TDocumentCopies.OriginalAndCopy
            Assert.Empty(Answering(Sub() center.Print(19)))
            Assert.Empty(Answering(Sub() center.Print(2)))
        End Using
        ' Only the invoice's copy carries the copy text ("C"); the sale's copy on Back stays
        ' unmarked.
        Assert.Equal({"O", "C"}, Marks("Front"))
        Assert.Equal({"O", "-"}, Marks("Back"))
    End Sub

    ''' <summary>
    ''' A print-mode center on a fresh database (with the default registration) and app-data
    ''' folder, whose saved configuration for the country holds these documents.
    ''' </summary>
    Private Shared Function NewCenter(ByVal country As TCountry, ParamArray documents As XElement()) As PrintCenter
        Dim db = NewDatabase()
        ' IsDefault -1 is True in VB, which makes this registration the default one.
        db.ExecuteScalar("INSERT INTO registration (ID, Company, IsDefault) VALUES (1, 'Telbebex Ltd', -1)")
        Dim config = NewConfiguration(db)
        config.Country = country
        config.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory
        ' The file holds the given Document elements and the running assembly's version. Its name
        ' carries ActiveCountryAbbreviation, so config.Country must be set before this line.
        Dim file = <PrintCenter><%= documents %><Properties><Version><%= Conversion.AssemblyVersion() %></Version></Properties></PrintCenter>
        file.Save(Path.Combine(GetApplicationDataPath(), "PrintCenterConfig" & config.ActiveCountryAbbreviation & ".xml"))
        ' The center receives the hand-made Source data set, not one built by DocumentsSource.
        Return New PrintCenter(Source(), db, config)
    End Function

    ''' <summary>
    ''' A few of the tables and columns DocumentsSource builds.
    ''' </summary>
    Private Shared Function Source() As DataSet
        Dim data As New DataSet
        With data.Tables.Add("OperationHeader")
            ' Columns added without a type are String, so ReceiptNo and InvoiceNo hold "12" and
            ' "42" as text; only Qtty is typed, as Double.
            .Columns.Add("ReceiptNo") : .Columns.Add("InvoiceNo")
            .Rows.Add("12", "42")
        End With
        With data.Tables.Add("OperationDetails")
            .Columns.Add("GoodsName") : .Columns.Add("Qtty", GetType(Double))
            .Rows.Add("Coffee", 3)
        End With
        Return data
    End Function

    ''' <summary>
    ''' A Crystal document of the entry for all users; printers as "name*copies".
    ''' </summary>
    Private Shared Function Document(ByVal entryID As Integer, ByVal filePath As String, ByVal action As TDocumentAction, ParamArray printers As String()) As XElement
        ' Printer specs are split at "*": "Front*2" gives Path Front and Copies 2, and a spec
        ' without "*" fails on index 1 with IndexOutOfRangeException. Action is stored as its
        ' integer value.
        Return <Document><EntryID><%= entryID %></EntryID><UserID>0</UserID><FilePath><%= filePath %></FilePath><Type>0</Type><Action><%= CInt(action) %></Action>
                   <%= From p In printers Select <Printer><Path><%= p.Split("*"c)(0) %></Path><Copies><%= p.Split("*"c)(1) %></Copies></Printer> %>
               </Document>
    End Function

    ''' <summary>
    ''' The copies printed on the printer, in order.
    ''' </summary>
    Friend Shared Function Printed(ByVal printer As String) As String()
        Dim folder As String = Stubs.Printing.Printer.PrintedFolder
        ' An absent folder means nothing was printed, so the function returns an empty array
        ' instead of letting GetFiles throw.
        If Not Directory.Exists(folder) Then Return {}
        Return Directory.GetFiles(folder, printer & " - *").OrderBy(Function(f) f).Select(AddressOf File.ReadAllText).ToArray()
    End Function

    Private Shared Function Marks(ByVal printer As String) As String()
        Return Printed(printer).Select(AddressOf Mark).ToArray()
    End Function

    ''' <summary>
    ''' "O" for a copy marked original, "C" for one marked with the copy text, "-" for neither.
    ''' </summary>
    Private Shared Function Mark(ByVal text As String) As String
        ' The original text is tested first, so a text holding both marks counts as "O".
        If text.Contains(Dictionary.GetResource("strRPTOriginal")) Then Return "O"
        If text.Contains(Dictionary.GetResource("strCopy")) Then Return "C"
        Return "-"
    End Function

End Class
