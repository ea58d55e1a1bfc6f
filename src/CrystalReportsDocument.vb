Imports System.IO
Imports Telbebex.Common
Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' A Crystal report file (Documents\*.rpt) with its source data.
''' </summary>
Public Class CrystalReportsDocument
    Implements IDisposable

    ''' <summary>
    ''' From the report's summary: Caption is the title, Type the subject (the group path, e.g.
    ''' "Sales\Invoices"), Description the comments, Author the author; Country and VisualStyle
    ''' come from the keywords ("Country=BG; VisualStyle=0"). FilePath is the file name only.
    ''' </summary>
    Public Structure CrystalDocumentsDetails
        Public Caption As String
        Public Type As String
        Public Description As String
        Public FilePath As String
        Public Country As String
        Public VisualStyle As CommonModule.TDocStyles
        Public Author As String
    End Structure

    Private ReadOnly m_filePath As String
    Private ReadOnly m_report As New ReportDocument

    ''' <summary>
    ''' Reads the report only, for its details.
    ''' </summary>
    Public Sub New(ByVal filePath As String)
        m_filePath = filePath
        m_report.Load(filePath)
    End Sub

    ''' <summary>
    ''' The source is read when the report is printed or exported, so changes made to it until
    ''' then (IsOriginal) show.
    ''' </summary>
    Public Sub New(ByVal filePath As String, ByVal sourceDataSet As DataSet, ByVal config As Setup.Configuration)
        Me.New(filePath)
        m_report.SetDataSource(sourceDataSet)
    End Sub

    Public ReadOnly Property ReportDocument As ReportDocument
        Get
            Return m_report
        End Get
    End Property

    ''' <summary>
    ''' The report exported to PDF.
    ''' </summary>
    Public Function ToStream() As Stream
        Return ExportCrystalReport(m_report, CrystalDecisions.Shared.ExportFormatType.PortableDocFormat)
    End Function

    Public Function GetCrystalDocumentDetails() As CrystalDocumentsDetails
        Dim details As New CrystalDocumentsDetails With {
            .Caption = m_report.SummaryInfo.ReportTitle,
            .Type = m_report.SummaryInfo.ReportSubject,
            .Description = m_report.SummaryInfo.ReportComments,
            .FilePath = Path.GetFileName(m_filePath),
            .Country = String.Empty,
            .Author = m_report.SummaryInfo.ReportAuthor}
        For Each keyword As String In If(m_report.SummaryInfo.KeywordsInReport, String.Empty).Split(";"c)
            Dim pair As String() = keyword.Split("="c)
            Select Case pair(0).Trim()
                Case "Country"
                    details.Country = pair(1).Trim()
                Case "VisualStyle"
                    details.VisualStyle = CType(CInt(pair(1)), CommonModule.TDocStyles)
            End Select
        Next
        Return details
    End Function

    ''' <summary>
    ''' Prints the given number of copies; an empty printer name is the default printer.
    ''' </summary>
    Public Sub PrintDocument(ByVal printerPath As String, ByVal copies As Integer)
        m_report.PrintOptions.PrinterName = printerPath
        m_report.PrintToPrinter(copies, False, 0, 0)
    End Sub

    Public Function GetFullFilePath() As String
        Return m_filePath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_report.Close()
    End Sub

End Class
