' Stand-in for Microsoft Excel (Microsoft.Office.Interop.Excel): a host program that is not rebuilt.
' Only the members the project calls. Workbooks are read with NPOI; a macro run records its
' argument; printing writes a text rendering of the first sheet (and the recorded PassParameter
' value) to the printer stand-in, once a copy; the PDF export is a minimal PDF of that rendering.
Imports System.IO
Imports System.Text
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFixedFormatType
        xlTypePDF
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard
        xlQualityMinimum
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
    End Enum

    Public Class Application
        ''' <summary>
        ''' The Excel instances running in this process: New adds one, Quit removes it.
        ''' </summary>
        Public Shared ReadOnly Property Running As New List(Of Application)

        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
            Running.Add(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return ActiveWorkbook.Sheets
            End Get
        End Property

        ''' <summary>
        ''' Closes the open workbooks without saving them.
        ''' </summary>
        Public Sub Quit()
            Workbooks.CloseAll()
            Running.Remove(Me)
        End Sub

        ''' <summary>
        ''' The workbooks here carry no code: the one macro known, PassParameter, has its argument
        ''' recorded by the active workbook. Any other macro cannot be run.
        ''' </summary>
        Public Function Run(Optional ByVal Macro As Object = Nothing, Optional ByVal Arg1 As Object = Nothing) As Object
            If CStr(Macro) <> "PassParameter" OrElse ActiveWorkbook Is Nothing Then
                Throw New InvalidOperationException(String.Format("Cannot run the macro '{0}'.", Macro))
            End If
            ActiveWorkbook.Parameter = Arg1
            Return Nothing
        End Function
    End Class

    Public Class Workbooks
        Private ReadOnly m_application As Application
        Private ReadOnly m_open As New List(Of Workbook)

        Friend Sub New(ByVal application As Application)
            m_application = application
        End Sub

        ''' <summary>
        ''' 1-based, in the order the workbooks were opened.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                Return m_open(CInt(Index) - 1)
            End Get
        End Property

        Friend ReadOnly Property Active As Workbook
            Get
                Return m_open.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Reads the workbook; it becomes the active one.
        ''' </summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Dim book As IWorkbook
            Using stream As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                book = WorkbookFactory.Create(stream)
            End Using
            Dim result As New Workbook(m_application, book, Path.GetFileName(Filename))
            m_open.Add(result)
            Return result
        End Function

        Friend Sub CloseAll()
            For Each book As Workbook In m_open
                book.Book.Close()
            Next
            m_open.Clear()
        End Sub
    End Class

    Public Class Workbook
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Sheets As Sheets
        Friend ReadOnly Property Book As IWorkbook
        Friend ReadOnly Property Name As String
        ''' <summary>
        ''' What the PassParameter macro was given.
        ''' </summary>
        Friend Property Parameter As Object

        Friend Sub New(ByVal application As Application, ByVal book As IWorkbook, ByVal name As String)
            Me.Application = application
            Me.Book = book
            Me.Name = name
            Sheets = New Sheets(Me)
            For I As Integer = 0 To book.NumberOfSheets - 1
                Sheets.Add(New Worksheet(book.GetSheetAt(I)))
            Next
        End Sub

        ''' <summary>
        ''' Prints the rendering once a copy (one when no number is given) on the printer named.
        ''' </summary>
        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing)
            Dim content As Byte() = Encoding.UTF8.GetBytes(Render())
            Dim count As Integer = If(Copies Is Nothing, 1, CInt(Copies))
            For I As Integer = 1 To count
                Stubs.Printing.Printer.PrintCopy(If(CStr(ActivePrinter), String.Empty), Name, content)
            Next
        End Sub

        ''' <summary>
        ''' Writes a PDF of the rendering, a line of text for each line.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing)
            File.WriteAllBytes(CStr(Filename), Stubs.Printing.Pdf.FromText(Render().Replace(vbTab, "    ")))
        End Sub

        ''' <summary>
        ''' The first sheet's cells as text, a line a row and a tab between columns, without hidden
        ''' columns, then the value the PassParameter macro was given.
        ''' </summary>
        Private Function Render() As String
            Dim result As New StringBuilder
            Dim sheet As ISheet = Book.GetSheetAt(0)
            Dim formatter As New DataFormatter
            For R As Integer = 0 To sheet.LastRowNum
                Dim row As IRow = sheet.GetRow(R)
                Dim cells As New List(Of String)
                For C As Integer = 0 To If(row Is Nothing, 0, row.LastCellNum) - 1
                    If Not sheet.IsColumnHidden(C) Then cells.Add(formatter.FormatCellValue(row.GetCell(C)))
                Next
                result.Append(String.Join(vbTab, cells).TrimEnd()).Append(vbLf)
            Next
            result.AppendFormat("PassParameter: {0}", Parameter)
            Return result.ToString()
        End Function
    End Class

    Public Class Sheets
        Inherits List(Of Worksheet)

        Private ReadOnly m_workbook As Workbook

        Friend Sub New(ByVal workbook As Workbook)
            m_workbook = workbook
        End Sub

        ''' <summary>
        ''' Adds a new empty sheet after the others, named after its number.
        ''' </summary>
        Public Overloads Function Add() As Object
            Dim sheet As New Worksheet(m_workbook.Book.CreateSheet("Sheet" & (Count + 1)))
            Add(sheet)
            Return sheet
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly m_sheet As ISheet

        Friend Sub New(ByVal sheet As ISheet)
            m_sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return m_sheet.SheetName
            End Get
            Set(ByVal value As String)
                m_sheet.Workbook.SetSheetName(m_sheet.Workbook.GetSheetIndex(m_sheet), value)
            End Set
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Return If(m_sheet.Workbook.IsSheetHidden(m_sheet.Workbook.GetSheetIndex(m_sheet)), XlSheetVisibility.xlSheetHidden, XlSheetVisibility.xlSheetVisible)
            End Get
            Set(ByVal value As XlSheetVisibility)
                m_sheet.Workbook.SetSheetHidden(m_sheet.Workbook.GetSheetIndex(m_sheet), If(value = XlSheetVisibility.xlSheetHidden, SheetState.Hidden, SheetState.Visible))
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(m_sheet)
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly m_sheet As ISheet

        Friend Sub New(ByVal sheet As ISheet)
            m_sheet = sheet
        End Sub

        ''' <summary>
        ''' The cell at a 1-based row and column; its text, Nothing when empty.
        ''' </summary>
        Default Public Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
            Get
                Dim row As IRow = m_sheet.GetRow(CInt(RowIndex) - 1)
                Dim cell As ICell = If(row Is Nothing, Nothing, row.GetCell(CInt(ColumnIndex) - 1))
                Return If(cell Is Nothing, Nothing, New DataFormatter().FormatCellValue(cell))
            End Get
            Set(ByVal value As Object)
                Dim row As IRow = If(m_sheet.GetRow(CInt(RowIndex) - 1), m_sheet.CreateRow(CInt(RowIndex) - 1))
                Dim cell As ICell = If(row.GetCell(CInt(ColumnIndex) - 1), row.CreateCell(CInt(ColumnIndex) - 1))
                cell.SetCellValue(CStr(value))
            End Set
        End Property
    End Class

End Namespace
