' Opens an existing workbook in Excel through COM interop to run its PassParameter macro, print
' it, or export it to PDF and queue that PDF as the first attachment of the shared e-mail
' properties. Separately, the shared functions read caption, type, description, country and author
' from xls files through the xlsgen engine, without Excel and without an instance. The constructor
' switches the thread culture to en-US and keeps the previous one, which both print methods and
' Dispose put back. A caller creates the object, calls a print method, then disposes it. Dispose
' quits Excel, which the print methods do themselves only in Email mode.
Imports Telbebex.Common
Imports Telbebex.Controls
Imports System.IO

Public Class ExcelDocument : Implements IDisposable

    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Thread culture from before the constructor switched to en-US. It stays Nothing when the file
    ''' did not exist, so nothing is restored then.
    ''' </summary>
    Private currentCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' Filter for GetExcelDocumentDetails: Templates excludes names starting with templateowner,
    ''' OwnersOnly keeps only those, and All applies no prefix.
    ''' </summary>
    Friend Enum DocumentTypeStruct
        All
        Templates
        OwnersOnly
    End Enum

    ''' <summary>
    ''' Filled from the first worksheet by GetWorkSheetInfo, except FilePath, which
    ''' GetExcelDocumentDetails sets to the bare file name.
    ''' </summary>
    Public Structure ExcelDocumentsDetails
        Public Caption As String
        Public Description As String
        Public Type As String
        Public FilePath As String
        Public Country As String
        Public VisualStyle As CommonModule.TDocStyles
        Public Author As String
    End Structure

    ''' <summary>
    ''' Both stay Nothing when the file is missing or the constructor's Try failed before assigning
    ''' them.
    ''' </summary>
    Private m_xlsApp As Microsoft.Office.Interop.Excel.Application
    Private m_xlsWbk As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Here the mode only decides Excel's visibility. The print methods take the mode again to
    ''' choose between printing and e-mail.
    ''' </summary>
    Public Sub New(ByVal filePath As String, Optional ByVal printAndSendEmail As CommonModule.PrintAndSendEmail = CommonModule.PrintAndSendEmail.No)
        Try
            disposedValue = False
            If File.Exists(filePath) Then
                'to set the proper decimal point symbol in every country
                currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

                Try
                    ' Uses an Excel instance that is already running if there is one. A
                    ' COMException (under Mono a NotImplementedException) means none, so a new one is started.
                    m_xlsApp = Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application")
                Catch e As Exception When TypeOf e Is Runtime.InteropServices.COMException OrElse TypeOf e Is NotImplementedException
                    m_xlsApp = New Microsoft.Office.Interop.Excel.Application
                End Try

                ' Email hides Excel and SendEmailSilently leaves its visibility as it was.
                ' Every other mode shows it.
                If printAndSendEmail = CommonModule.PrintAndSendEmail.Email Then
                    m_xlsApp.Visible = False
                ElseIf printAndSendEmail <> CommonModule.PrintAndSendEmail.SendEmailSilently Then
                    m_xlsApp.Visible = True
                End If
                ' PDF export and ContainsSheet use this reference, while the macro call and
                ' PrintOut go through ActiveWorkbook and Workbooks(1) instead.
                m_xlsWbk = m_xlsApp.Workbooks.Open(filePath)
            Else
                ' A missing file is reported and the object is disposed at once. This sets
                ' disposedValue to True, so a later Dispose call does nothing.
                ErrorReport.ShowError(New FileNotFoundException("File not found.", filePath), "Telbebex.Documents.Outputs.ExcelDocuments.New(" & filePath & ")", "")
                Dispose()
            End If
        Catch ex As System.ComponentModel.Win32Exception
            ErrorReport.ShowError(ex, "Telbebex.Documents.Outputs.ExcelDocuments.New(" & filePath & ")", "")
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex.Documents.Outputs.ExcelDocuments.New(" & filePath & ")", "")
        End Try
    End Sub

    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs once: the culture restore and Quit happen only on the first call, and disposedValue
        ' is set even when there was nothing to release.
        If Not Me.disposedValue Then
            If Not (currentCulture Is Nothing) Then
                ' Reference comparison, so the saved culture object is put back only when a
                ' different culture object is current.
                If System.Threading.Thread.CurrentThread.CurrentCulture IsNot currentCulture Then
                    System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
                End If
            End If
            If Not (m_xlsApp Is Nothing) Then
                ' Quits whichever Excel instance the constructor attached to or started.
                m_xlsApp.Quit()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Printing runs for No and PrintAndEmail, and the PDF export and e-mail for Email and
    ''' PrintAndEmail. A failure in the workbook's PassParameter macro is ignored.
    ''' </summary>
    Public Sub PrintDocument(ByVal param As String, ByVal printerName As String, ByVal copies As Integer, Optional ByVal exportPDFFilePath As String = "", Optional ByRef printAndSendEmail As CommonModule.PrintAndSendEmail = CommonModule.PrintAndSendEmail.No)

        ' An empty param skips the macro, and a whitespace-only one passes this test but is
        ' stopped by the Trim check below. Errors from the macro call are swallowed.
        If param <> String.Empty Then
            Try
                If Not String.IsNullOrEmpty(param.Trim) Then
                    m_xlsApp.ActiveWorkbook.Application.Run("PassParameter", param)
                End If
            Catch ex As Exception

            End Try

        End If

        If printAndSendEmail = CommonModule.PrintAndSendEmail.No OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail Then
            ' Prints the first open workbook with the given copy count and printer name. An
            ' exception here is not caught and reaches the caller.
            m_xlsApp.Workbooks(1).PrintOut(, , copies, , printerName)
        End If

        Try
            If printAndSendEmail = CommonModule.PrintAndSendEmail.Email OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail Then
                ' With an empty path nothing is exported, and the File.OpenRead below then throws
                ' into the Catch, which shows the error status.
                If Not String.IsNullOrEmpty(exportPDFFilePath) Then
                    m_xlsWbk.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, exportPDFFilePath, Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityMinimum, , , , , False)
                End If

                If printAndSendEmail = CommonModule.PrintAndSendEmail.Email Then
                    ' Only Email closes Excel here. With PrintAndEmail it stays open.
                    m_xlsApp.Quit()
                End If

                ' The PDF is read fully into memory before the file is deleted, so the attachment
                ' stream holds the only copy.
                Dim br As BinaryReader = New BinaryReader(File.OpenRead(exportPDFFilePath))
                Dim byteStream() As Byte = br.ReadBytes(br.BaseStream.Length)
                br.Close()

                'delete exported pdf document
                File.Delete(exportPDFFilePath)

                ' Only the first attachment is set; an existing entry there gets the new stream,
                ' and any further attachments are left as they are.
                If CommonModule.EmailProperties.Attachments.Count = 0 Then
                    CommonModule.EmailProperties.Attachments.Add(New EmailFields.Attachment)
                End If

                CommonModule.EmailProperties.Attachments(0).Stream = New MemoryStream(byteStream, 0, byteStream.Length)
                CommonModule.EmailProperties.Attachments(0).Stream.Write(byteStream, 0, byteStream.Length)

                ' The queued item is whatever Clone returns. EmailProperties is then replaced with
                ' a new EmailFields, so the next document starts from fresh e-mail settings.
                CommonModule.EmailQueue.Enqueue(CommonModule.EmailProperties.Clone)
                Email.SendMailTask()
                PrintCenter.EmailHasBeenSent(printAndSendEmail)

                CommonModule.EmailProperties = New EmailFields
            End If
        Catch ex As Exception
            ' A failure anywhere from export to sending only shows the red status message and is
            ' not rethrown here, unlike in PrintPreviewExcelDocument.
            If printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.Email Then
                Delegates.SetMDITempStatusWithColor.Invoke(Telbebex.Resources.Dictionary.GetResource("strEmailSendingError"), Color.Red)
            End If
        End Try

        ' Restoring here as well as in Dispose puts the thread culture back as soon as printing is
        ' done, before disposal.
        If Not (currentCulture Is Nothing) Then
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        End If
    End Sub

    ''' <summary>
    ''' Writes printTable into a hidden sheet and, in the e-mail modes, exports and sends the PDF.
    ''' It never calls PrintOut, and it rethrows errors after showing the status message.
    ''' </summary>
    Public Sub PrintPreviewExcelDocument(ByVal param As String, Optional ByVal printTable As DataTable = Nothing, Optional ByVal exportPDFFilePath As String = "", Optional ByRef printAndSendEmail As CommonModule.PrintAndSendEmail = CommonModule.PrintAndSendEmail.No)
        Try
            ' Calling Trim on a Nothing param throws inside this Try, so a Nothing param just
            ' skips the macro.
            If Not String.IsNullOrEmpty(param.Trim) Then
                m_xlsApp.ActiveWorkbook.Application.Run("PassParameter", param)
            End If
        Catch ex As Exception

        End Try

        Try
            If Not printTable Is Nothing Then
                ' The sheet is created only once. If the workbook already has a PrintSettings
                ' sheet, its contents stay as they are and printTable is ignored.
                If Not ContainsSheet("PrintSettings") Then
                    Dim newSheetForSettings As Microsoft.Office.Interop.Excel.Worksheet
                    ' Sheets.Add works on the application's active workbook and returns the new
                    ' sheet that is filled below.
                    newSheetForSettings = m_xlsApp.Sheets.Add
                    newSheetForSettings.Name = "PrintSettings"

                    Dim r As Microsoft.Office.Interop.Excel.Range = newSheetForSettings.Cells

                    With printTable
                        ' Excel cells are 1-based and DataRows 0-based, so table row i-1 goes to
                        ' sheet row i, with Path in column 1 and Copies in column 2. A two-row
                        ' table fills A1:B2, and a missing Path or Copies column throws.
                        For i As Integer = 1 To .Rows.Count
                            r(i, 1) = CStr(.Rows(i - 1).Item("Path"))
                            r(i, 2) = CStr(.Rows(i - 1).Item("Copies"))
                        Next
                    End With

                    newSheetForSettings.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetHidden
                End If

            End If

            If printAndSendEmail = CommonModule.PrintAndSendEmail.Email OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail Then
                If Not String.IsNullOrEmpty(exportPDFFilePath) Then
                    m_xlsWbk.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, exportPDFFilePath, Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityMinimum, , , , , False)
                End If

                If printAndSendEmail = CommonModule.PrintAndSendEmail.Email Then
                    m_xlsApp.Quit()
                End If

                Dim br As BinaryReader = New BinaryReader(File.OpenRead(exportPDFFilePath))
                Dim byteStream() As Byte = br.ReadBytes(br.BaseStream.Length)
                br.Close()

                'delete exported pdf document
                File.Delete(exportPDFFilePath)

                If CommonModule.EmailProperties.Attachments.Count = 0 Then
                    CommonModule.EmailProperties.Attachments.Add(New EmailFields.Attachment)
                End If

                CommonModule.EmailProperties.Attachments(0).Stream = New MemoryStream(byteStream, 0, byteStream.Length)
                CommonModule.EmailProperties.Attachments(0).Stream.Write(byteStream, 0, byteStream.Length)

                CommonModule.EmailQueue.Enqueue(CommonModule.EmailProperties.Clone)
                Email.SendMailTask()
                PrintCenter.EmailHasBeenSent(printAndSendEmail)

                CommonModule.EmailProperties = New EmailFields
            End If

        Catch ex As Exception
            If printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.Email Then
                Delegates.SetMDITempStatusWithColor.Invoke(Telbebex.Resources.Dictionary.GetResource("strEmailSendingError"), Color.Red)
            End If
            ' Rethrown after the status message, and Finally still restores the culture.
            Throw
        Finally

            If Not (currentCulture Is Nothing) Then
                System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns details for one file, filtered by documentType. A filtered-out or non-xls file comes
    ''' back with every string empty, FilePath included.
    ''' </summary>
    Friend Shared Function GetExcelDocumentDetails(ByVal filePath As String, Optional ByVal documentType As DocumentTypeStruct = DocumentTypeStruct.All) As ExcelDocumentsDetails

        Dim excelDocument As New ExcelDocumentsDetails
        Dim excelDocumentName As String = String.Empty
        Dim templatePrefix As String = "template"
        Dim fileName As String = Path.GetFileName(filePath)

        excelDocument.Caption = String.Empty
        excelDocument.Country = String.Empty
        excelDocument.Description = String.Empty
        excelDocument.FilePath = String.Empty
        excelDocument.Type = String.Empty
        excelDocument.VisualStyle = CommonModule.TDocStyles.Classic

        Select Case documentType
            Case DocumentTypeStruct.Templates
                templatePrefix = "template"

                If fileName.StartsWith("templateowner") Then
                    Return excelDocument
                End If

            Case DocumentTypeStruct.OwnersOnly
                templatePrefix = "templateowner"

                If Not fileName.StartsWith("templateowner") Then
                    Return excelDocument
                End If

            Case DocumentTypeStruct.All
                templatePrefix = ""
        End Select

        ' Only the extension is lowercased, and the prefix checks are case-sensitive. A name such
        ' as book.xlsx fails this test.
        If Not fileName.ToLower.EndsWith("xls") Then
            Return excelDocument 'Skip files if not xls
        End If

        ' The length guard keeps the Substring in range, which matters because Or evaluates both
        ' sides. Names shorter than the prefix plus six characters get no worksheet data, only
        ' FilePath.
        If fileName.Length >= templatePrefix.Length + 6 Then
            ' The non-template read is used when the name lacks the prefix or the three characters
            ' after the prefix plus three are loc. Under All the prefix is empty, so invoice.xls
            ' (characters 3 to 5 are ice) is read as a template and abcloc.xls is not. Under
            ' Templates, templateabcloc.xls is not read as a template.
            If Not Path.GetFileName(fileName).StartsWith(templatePrefix) Or fileName.Substring(templatePrefix.Length + 3, 3) = "loc" Then
                excelDocument = GetWorkSheetInfo(filePath, False)
            Else
                excelDocument = GetWorkSheetInfo(filePath, True)
            End If


        End If

        ' Set only after the read, and to the bare file name rather than the full path passed in.
        excelDocument.FilePath = fileName
        Return excelDocument

    End Function
    ''' <summary>
    ''' Reads the first worksheet without Excel. Caption is the sheet name, or for templates
    ''' Label(4, 26), and Type, Description, Country and Author come from Label(5, 26) through
    ''' Label(8, 26).
    ''' </summary>
    Friend Shared Function GetWorkSheetInfo(ByVal filename As String, ByVal isTemplate As Boolean) As ExcelDocumentsDetails

        Dim documentsDetails As New ExcelDocumentsDetails
        Dim xlsEngine As New xlsgen.CoXlsEngine
        Dim book As xlsgen.IXlsWorkbook = Nothing

        ' Only Caption is preset. The other strings stay Nothing when the file is missing, has no
        ' worksheets or fails to read.
        documentsDetails.Caption = String.Empty

        Try
            ' A missing file is not reported here and only yields the empty Caption.
            If File.Exists(filename) Then

                book = xlsEngine.OpenInMemory(filename, xlsEngine.helpers.ILockBytes_New)

                If book.WorksheetCount > 0 Then
                    If isTemplate Then
                        'Template type document
                        documentsDetails.Caption = book.WorksheetByIndex(1).Label(4, 26)
                    Else

                        documentsDetails.Caption = book.WorksheetByIndex(1).Name
                    End If

                    documentsDetails.Type = book.WorksheetByIndex(1).Label(5, 26)

                    documentsDetails.Description = book.WorksheetByIndex(1).Label(6, 26)

                    documentsDetails.Country = book.WorksheetByIndex(1).Label(7, 26)

                    documentsDetails.Author = book.WorksheetByIndex(1).Label(8, 26)

                    documentsDetails.VisualStyle = CommonModule.TDocStyles.Classic
                End If
            End If

        Catch ex As FileNotFoundException
            ' Neither handler rethrows, so the caller gets whatever fields were filled before the
            ' failure.
            ErrorReport.ShowError(ex, "Telbebex.Documents.Outputs.ExcelDocuments.GetWorkSheetInfo()", "")
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex.Documents.Outputs.ExcelDocuments.GetWorkSheetInfo()", "")
        Finally
            ' Once opened, the book is closed on every path, including after an exception.
            If Not book Is Nothing Then
                book.Close()
            End If
            book = Nothing
            xlsEngine = Nothing
        End Try
        Return documentsDetails
    End Function
    ''' <summary>
    ''' Exact, case-sensitive name match over m_xlsWbk's sheets. Returns False when no workbook was
    ''' opened.
    ''' </summary>
    Private Function ContainsSheet(ByVal name As String) As Boolean
        If Not m_xlsWbk Is Nothing Then
            For Each s As Microsoft.Office.Interop.Excel.Worksheet In m_xlsWbk.Sheets()
                If s.Name = name Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
End Class
