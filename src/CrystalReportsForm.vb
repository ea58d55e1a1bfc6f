Imports System.IO
Imports Telbebex.Common
Imports Telbebex.Resources

''' <summary>
''' The report viewer: shows the rendered report. Given a print table (rows Path, Copies), its
''' Print button prints the report to each of those printers with its copies.
''' </summary>
Public Class CrystalReportsForm
    Inherits Form

    Private ReadOnly m_document As CrystalReportsDocument
    Private ReadOnly m_printTable As DataTable
    Private ReadOnly txtReport As New TextBox With {.Multiline = True, .ReadOnly = True, .TabStop = False, .BackColor = SystemColors.Window, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private WithEvents btnPrint As New Button With {.Name = "btnPrint", .Dock = DockStyle.Bottom}

    ''' <summary>
    ''' Without a caption the window shows the report's title.
    ''' </summary>
    Public Sub New(ByVal document As CrystalReportsDocument, ByVal caption As String)
        m_document = document
        Text = If(String.IsNullOrEmpty(caption), document.ReportDocument.SummaryInfo.ReportTitle, caption)
        Size = New Size(800, 600)
        StartPosition = FormStartPosition.CenterScreen
        Using reader As New StreamReader(ExportCrystalReport(document.ReportDocument, CrystalDecisions.Shared.ExportFormatType.Text))
            txtReport.Text = reader.ReadToEnd()
        End Using
        Controls.Add(txtReport)
    End Sub

    Public Sub New(ByVal document As CrystalReportsDocument, ByVal printTable As DataTable)
        Me.New(document, String.Empty)
        m_printTable = printTable
        btnPrint.Text = Dictionary.GetResource("strAutoPrint")
        Controls.Add(btnPrint)
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click
        For Each printer As DataRow In m_printTable.Rows
            m_document.PrintDocument(CStr(printer("Path")), CInt(printer("Copies")))
        Next
    End Sub

End Class
