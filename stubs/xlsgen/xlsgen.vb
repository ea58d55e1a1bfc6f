' Stand-in for the xlsgen library (a COM library that reads .xls files): only the members the
' project calls, handing on to NPOI. Sheets, rows and columns are counted from 1.
Imports System.IO
Imports NPOI.SS.UserModel

Namespace xlsgen

    Public Interface IXlsHelpers
        ReadOnly Property ILockBytes_New As Object
    End Interface

    Public Interface IXlsWorksheet
        ReadOnly Property Name As String
        ReadOnly Property Label(ByVal row As Integer, ByVal column As Integer) As String
    End Interface

    Public Interface IXlsWorkbook
        ReadOnly Property WorksheetCount As Integer
        Function WorksheetByIndex(ByVal index As Integer) As IXlsWorksheet
        Sub Close()
    End Interface

    Public Class CoXlsEngine
        Public ReadOnly Property helpers As IXlsHelpers = New XlsHelpers

        ''' <summary>
        ''' Copies the file into the in-memory store and reads the workbook from there.
        ''' </summary>
        Public Function OpenInMemory(ByVal filename As String, ByVal lockBytes As Object) As IXlsWorkbook
            Dim store As Stream = CType(lockBytes, Stream)
            Using file As FileStream = IO.File.OpenRead(filename)
                file.CopyTo(store)
            End Using
            store.Position = 0
            Return New XlsWorkbook(WorkbookFactory.Create(store))
        End Function
    End Class

    Friend Class XlsHelpers
        Implements IXlsHelpers

        ''' <summary>
        ''' A new empty in-memory store.
        ''' </summary>
        Public ReadOnly Property ILockBytes_New As Object Implements IXlsHelpers.ILockBytes_New
            Get
                Return New MemoryStream
            End Get
        End Property
    End Class

    Friend Class XlsWorkbook
        Implements IXlsWorkbook

        Private ReadOnly m_book As IWorkbook

        Public Sub New(ByVal book As IWorkbook)
            m_book = book
        End Sub

        Public ReadOnly Property WorksheetCount As Integer Implements IXlsWorkbook.WorksheetCount
            Get
                Return m_book.NumberOfSheets
            End Get
        End Property

        Public Function WorksheetByIndex(ByVal index As Integer) As IXlsWorksheet Implements IXlsWorkbook.WorksheetByIndex
            Return New XlsWorksheet(m_book.GetSheetAt(index - 1))
        End Function

        Public Sub Close() Implements IXlsWorkbook.Close
            m_book.Close()
        End Sub
    End Class

    Friend Class XlsWorksheet
        Implements IXlsWorksheet

        Private ReadOnly m_sheet As ISheet

        Public Sub New(ByVal sheet As ISheet)
            m_sheet = sheet
        End Sub

        Public ReadOnly Property Name As String Implements IXlsWorksheet.Name
            Get
                Return m_sheet.SheetName
            End Get
        End Property

        ''' <summary>
        ''' The cell's text as shown; empty for an empty cell.
        ''' </summary>
        Public ReadOnly Property Label(ByVal row As Integer, ByVal column As Integer) As String Implements IXlsWorksheet.Label
            Get
                Dim sheetRow As IRow = m_sheet.GetRow(row - 1)
                If sheetRow Is Nothing OrElse sheetRow.GetCell(column - 1) Is Nothing Then Return String.Empty
                Return New DataFormatter().FormatCellValue(sheetRow.GetCell(column - 1))
            End Get
        End Property
    End Class

End Namespace
