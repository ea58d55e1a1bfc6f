Imports System.IO
Imports Telbebex.Common
Imports Telbebex.Common.CommonModule
Imports Telbebex.Data
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Tests reading the details of the shipped proforma workbook, and its printing, preview and
''' mailing through Excel interop and the stub printer.
''' </summary>
Public Class ExcelDocumentTests

    ''' <summary>
    ''' The test host runs from the SDK's folder, so the program's folder is the tests' output folder.
    ''' </summary>
    Private Shared ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Every test starts from this shipped template; the details test copies it under other names.
    ''' </summary>
    Private Shared ReadOnly Template As String = Path.Combine(ProgramFolder, "Templates", "templateProforma.xls")

    <Fact>
    Public Sub TheShippedTemplateGivesTheDetailsOfTheDefaultCache()
        Dim cache As New DataSet
        ' The default cache is embedded in the assembly that holds PrintCenter; its row for the
        ' template holds the expected values.
        cache.ReadXml(GetType(PrintCenter).Assembly.GetManifestResourceStream("DefaultDocumentDetailsCache.xml"))
        Dim row As DataRow = cache.Tables("Documents").Select("Path = 'templateProforma.xls'").Single()

        Dim details = ExcelDocument.GetExcelDocumentDetails(Template, ExcelDocument.DocumentTypeStruct.All)

        ' The six values are compared in order: Name with Caption, Group with Type, and so on up
        ' to Path with FilePath.
        Assert.Equal({row("Name"), row("Group"), row("Description"), row("Country"), row("Author"), row("Path")},
                     {details.Caption, details.Type, details.Description, details.Country, details.Author, details.FilePath})
    End Sub

    <Fact>
    Public Sub ThePrefixAndTheExtensionChooseWhichFilesAreRead()
        ' A new folder on every run, so the copies never clash with files from an earlier run.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "telbebex-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim owners As String = Path.Combine(folder, "templateownerProforma.xls")
        Dim local As String = Path.Combine(folder, "newlocal.xls")
        Dim workbook2007 As String = Path.Combine(folder, "templateProforma.xlsx")
        Dim shortName As String = Path.Combine(folder, "a.xls")
        ' All four files have the same content, so only their names decide what is read.
        For Each copy As String In {owners, local, workbook2007, shortName}
            File.Copy(Template, copy)
        Next
        Dim read = Function(file As String, type As ExcelDocument.DocumentTypeStruct)
                       Dim details = ExcelDocument.GetExcelDocumentDetails(file, type)
                       Return details.Caption & "|" & details.FilePath
                   End Function

        ' An empty caption and path, "|", means the file was not read for that kind. Templates
        ' reads the plain template but not the owner's copy; OwnersOnly does the reverse.
        Assert.Equal("Proforma Invoice|templateProforma.xls", read(Template, ExcelDocument.DocumentTypeStruct.Templates))
        Assert.Equal("|", read(Template, ExcelDocument.DocumentTypeStruct.OwnersOnly))
        Assert.Equal("Proforma Invoice|templateownerProforma.xls", read(owners, ExcelDocument.DocumentTypeStruct.OwnersOnly))
        Assert.Equal("|", read(owners, ExcelDocument.DocumentTypeStruct.Templates))
        ' "loc" after the prefix: the caption is the first sheet's name.
        Assert.Equal("Proforma|newlocal.xls", read(local, ExcelDocument.DocumentTypeStruct.All))
        ' The .xlsx copy gives nothing even for All.
        Assert.Equal("|", read(workbook2007, ExcelDocument.DocumentTypeStruct.All))
        ' A name too short for the "loc" test gets only its file name.
        Assert.Equal("|a.xls", read(shortName, ExcelDocument.DocumentTypeStruct.All))
    End Sub

    ''' <summary>
    ''' Each row gives the Print key, the entry to configure and the number expected in the output:
    ''' receipt 17 for the proforma and invoice 42 for the invoice.
    ''' </summary>
    <Theory>
    <InlineData("Proform", TDocumentsTag.Proforma, "17")>
    <InlineData("Invoice", TDocumentsTag.Invoice, "42")>
    Public Sub PrintingAnEntryPrintsEachCopyWithTheOperationNumber(ByVal entryKey As String, ByVal entry As TDocumentsTag, ByVal number As String)
        Dim seen As List(Of String) = Nothing
        Using center As PrintCenter = NewCenter(entry, PrintCenter.TDocumentAction.Print, 3)
            ' The center is disposed before the printed files are checked.
            seen = Answering(Sub() center.Print(entryKey))
        End Using

        Assert.Empty(seen)
        ' The stub printer writes one file per printed copy, named after the printer and the
        ' template, so the three configured copies give three files.
        Dim printed As String() = Directory.GetFiles(Stubs.Printing.Printer.PrintedFolder, "Office - templateProforma - *")
        Assert.Equal(3, printed.Length)
        ' The operation number is passed to the workbook and ends up as the last text of every
        ' copy.
        Assert.All(printed, Sub(file) Assert.EndsWith("PassParameter: " & number, IO.File.ReadAllText(file)))
        Assert.Contains("PROFORMA INVOICE", IO.File.ReadAllText(printed(0)))
    End Sub

    <Fact>
    Public Sub PreviewLeavesTheWorkbookOpenWithThePrintersInAHiddenSheet()
        ' The two copies set here are what the hidden settings sheet must hold.
        Using center As PrintCenter = NewCenter(TDocumentsTag.Proforma, PrintCenter.TDocumentAction.Preview, 2)
            Assert.Empty(Answering(Sub() center.Print("Proform")))
        End Using

        ' The newest running Excel instance is the one the preview opened. Quit runs in Finally so
        ' that the instance does not outlive a failed assertion.
        Dim host As Excel.Application = Excel.Application.Running.Last()
        Try
            Assert.True(host.Visible)
            Dim settings As Excel.Worksheet = host.Workbooks(1).Sheets.Single(Function(sheet) sheet.Name = "PrintSettings")
            Assert.Equal(Excel.XlSheetVisibility.xlSheetHidden, settings.Visible)
            ' The first row of PrintSettings holds the printer path and its number of copies.
            Assert.Equal({"Office", "2"}, {settings.Cells(1, 1), settings.Cells(1, 2)})
            ' Preview prints nothing, so the stub printer never creates its folder.
            Assert.False(Directory.Exists(Stubs.Printing.Printer.PrintedFolder))
        Finally
            host.Quit()
        End Try

        ' A second preview of the same workbook keeps its one settings sheet.
        Dim printers As New DataTable
        printers.Columns.Add("Path") : printers.Columns.Add("Copies")
        printers.Rows.Add("Office", "2")
        ' The workbook is previewed twice directly, with a one-printer table, to check that the
        ' second call reuses the existing settings sheet.
        Using workbook As New ExcelDocument(Template)
            workbook.PrintPreviewExcelDocument("17", printers)
            workbook.PrintPreviewExcelDocument("17", printers)
            Assert.Single(Excel.Application.Running.Last().Workbooks(1).Sheets, Function(sheet) sheet.Name = "PrintSettings")
        End Using
    End Sub

    <Fact>
    Public Sub MailingExportsThePdfAsTheFirstAttachmentAndDeletesTheFile()
        Using capture As New SmtpCapture, center As PrintCenter = NewCenter(TDocumentsTag.Proforma, PrintCenter.TDocumentAction.Print, 1)
            ' The port is set on the active setup configuration, which this path sends through;
            ' NewCenter leaves SmtpPort unset.
            Telbebex.Setup.Configuration.Active.SmtpPort = capture.Port
            Assert.Empty(Answering(Sub() center.Print("Proform", PrintAndSendEmail.Email)))

            Assert.Contains("application/pdf; name=""Proforma Invoice 0000000017.pdf""", capture.Mails(1).Single())
            ' The PDF is exported into the application data folder for the mail and is deleted
            ' after sending.
            Assert.False(File.Exists(Path.Combine(GetApplicationDataPath(), "Proforma Invoice 0000000017.pdf")))
            Assert.False(Directory.Exists(Stubs.Printing.Printer.PrintedFolder))
        End Using
    End Sub

    ''' <summary>
    ''' A print center over an operation with receipt 17 and invoice 42 for a partner with an address,
    ''' whose entry holds the shipped template alone, with the given action and copies on the printer "Office".
    ''' </summary>
    Private Shared Function NewCenter(ByVal entry As TDocumentsTag, ByVal action As PrintCenter.TDocumentAction, ByVal copies As Integer) As PrintCenter
        ' A fresh database with a default registration row, so the center has a company to work
        ' with.
        Dim db As Database = NewDatabase()
        db.ExecuteScalar("INSERT INTO registration (ID, Company, IsDefault) VALUES (?, ?, ?)", 1, "Test Company", -1)
        Dim source As New DataSet
        source.Tables.Add("OperationHeader").Columns.AddRange({New DataColumn("ReceiptNo"), New DataColumn("InvoiceNo")})
        source.Tables("OperationHeader").Rows.Add("17", "42")
        source.Tables.Add("Partner").Columns.Add("Email")
        source.Tables("Partner").Rows.Add("partner@example.com")
        Dim configuration = NewConfiguration(db)
        configuration.ApplicationPath = ProgramFolder
        Dim center As New PrintCenter(source, db, configuration)
        ' EntryID is compared as text; CInt gives the tag's number, for example the entry of
        ' TDocumentsTag.Proforma.
        Dim document As DataRow = center.ConfigurationDataSet.Tables("Document").Select("EntryID = '" & CInt(entry) & "'").Single()
        document("FilePath") = "templateProforma.xls"
        document("Type") = CStr(PrintCenter.TExternalElementType.ExcelDocument)
        document("Action") = CStr(CInt(action))
        ' Single throws unless the entry has exactly one printer row, which is then pointed at
        ' "Office" with the given copies.
        Dim printer As DataRow = document.GetChildRows("Document_Printer").Single()
        printer("Path") = "Office"
        printer("Copies") = copies
        Return center
    End Function

End Class
