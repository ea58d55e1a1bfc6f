Imports System.IO
Imports Telbebex.Common

''' <summary>
''' A user report document: UsersReports\*.xml (a user report, see UserReport, whose details also
''' give a VisualStyle) beside a .rpt of the same name. Its query, run on the program's database
''' with the filter values, fills the data of the .rpt. User reports are not mailed: in the modes
''' that only mail (Email, and Print once that mail has gone) nothing is printed or previewed.
''' </summary>
Public Class UserReportsDocument
    Implements IDisposable

    Public Structure UserDocumentDetails
        Public Caption As String
        Public FilePath As String
        Public Type As String
        Public Description As String
        Public NoFilters As Boolean
        Public Country As String
        Public VisualStyle As CommonModule.TDocStyles
        Public DatabaseType As CommonModule.DatabaseType
        Public UserLevel As Integer
    End Structure

    Private ReadOnly m_filePath As String
    Private ReadOnly m_config As Setup.Configuration
    Private ReadOnly m_dbApp As Data.Database
    Private ReadOnly m_report As UserReport

    ''' <summary>
    ''' Without a database (Nothing) only the details can be read.
    ''' </summary>
    Public Sub New(ByVal filePath As String, ByVal config As Setup.Configuration, ByVal dbApp As Data.Database)
        m_filePath = filePath
        m_config = config
        m_dbApp = dbApp
        m_report = New UserReport(filePath)
    End Sub

    ''' <summary>
    ''' Asks the filters unless the report's own NoFilters is set.
    ''' </summary>
    Public Sub Print(ByVal printerPath As String, ByVal copies As Integer, ByVal printAndSendEmail As CommonModule.PrintAndSendEmail)
        If Not Prints(printAndSendEmail) Then Return
        Dim document As CrystalReportsDocument = ReportWithData(m_report.GetUserReportDetails().NoFilters)
        If document Is Nothing Then Return
        document.PrintDocument(printerPath, copies)
        document.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the viewer: with the print table its Print button prints there; without it the window
    ''' has the report's caption and no Print button.
    ''' </summary>
    Public Sub Preview(ByVal printTable As DataTable, ByVal printAndSendEmail As CommonModule.PrintAndSendEmail, ByVal noFilters As Boolean)
        If Not Prints(printAndSendEmail) Then Return
        Dim document As CrystalReportsDocument = ReportWithData(noFilters)
        If document Is Nothing Then Return
        Dim viewer As CrystalReportsForm
        If printTable Is Nothing Then
            viewer = New CrystalReportsForm(document, m_report.GetUserReportDetails().Caption)
        Else
            viewer = New CrystalReportsForm(document, printTable)
        End If
        viewer.ShowDialog()
        viewer.Dispose()
        document.Dispose()
    End Sub

    Public Function GetUserDocumentsDetails() As UserDocumentDetails
        Dim details As UserReport.UserReportDetails = m_report.GetUserReportDetails()
        Return New UserDocumentDetails With {
            .Caption = details.Caption,
            .FilePath = details.FilePath,
            .Type = details.Type,
            .Description = details.Description,
            .NoFilters = details.NoFilters,
            .Country = details.Country,
            .VisualStyle = CType(CInt(m_report.Report.Element("VisualStyle")), CommonModule.TDocStyles),
            .DatabaseType = details.DatabaseType,
            .UserLevel = details.UserLevel}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Shared Function Prints(ByVal printAndSendEmail As CommonModule.PrintAndSendEmail) As Boolean
        Return printAndSendEmail = CommonModule.PrintAndSendEmail.No OrElse printAndSendEmail = CommonModule.PrintAndSendEmail.PrintAndEmail
    End Function

    ''' <summary>
    ''' The .rpt with the query's rows; the filters keep their default values when noFilters is set.
    ''' Nothing when the filter dialog is cancelled.
    ''' </summary>
    Private Function ReportWithData(ByVal noFilters As Boolean) As CrystalReportsDocument
        Dim filters As XElement() = m_report.Report.Elements("Filter").ToArray()
        Dim values As Object() = filters.Select(Function(f) CObj(f.Value)).ToArray()
        If Not noFilters AndAlso filters.Length > 0 AndAlso Not AskFilters(filters, values) Then Return Nothing
        Dim query As XElement = m_report.Report.Element("Query")
        Dim data As New DataSet
        m_dbApp.FillDataset(query.Value, data, {CStr(query.Attribute("Table"))}, values)
        Return New CrystalReportsDocument(Path.ChangeExtension(m_filePath, "rpt"), data, m_config)
    End Function

    ''' <summary>
    ''' The filter dialog: a labelled input a filter, holding its value; OK takes the inputs.
    ''' </summary>
    Private Function AskFilters(ByVal filters As XElement(), ByVal values As Object()) As Boolean
        Using dialog As New Form With {.Text = m_report.GetUserReportDetails().Caption, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                       .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False,
                                       .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim layout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            Dim inputs As New List(Of TextBox)
            For i As Integer = 0 To filters.Length - 1
                layout.Controls.Add(New Label With {.Text = CStr(filters(i).Attribute("Label")), .AutoSize = True, .Anchor = AnchorStyles.Left})
                inputs.Add(New TextBox With {.Text = CStr(values(i)), .Width = 200})
                layout.Controls.Add(inputs(i))
            Next
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            layout.Controls.Add(okButton)
            layout.Controls.Add(cancelButton)
            dialog.Controls.Add(layout)
            dialog.AcceptButton = okButton
            dialog.CancelButton = cancelButton
            If dialog.ShowDialog() <> DialogResult.OK Then Return False
            For i As Integer = 0 To filters.Length - 1
                values(i) = inputs(i).Text
            Next
            Return True
        End Using
    End Function

End Class
