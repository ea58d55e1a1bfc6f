' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine): a renderer that
' is not rebuilt. Only the members the project calls. It does not read real Crystal reports: its
' report file (.rpt) is its own plain XML form:
'   <Report>
'     <Summary><Title/><Subject/><Comments/><Keywords/><Author/></Summary>
'     <Text SuppressIf="Table.Column = value">text</Text>   (a text object, hidden when the field of
'                                                             the source's first row has that value)
'     <Table Name="Table" Columns="Column1, Column2" />      (the source table's rows, these columns)
'     <Parameter Name="name" />                              (a parameter field)
'   </Report>
' Text objects and tables are rendered in the file's order into a plain-text page of the data set
' given to SetDataSource, read when the report is printed or exported; a picture field (bytes)
' shows as "[picture N bytes]".
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Private m_fileName As String
        Private m_source As DataSet
        ' The report's content in file order: TextObjects and table sections (XElement).
        Private ReadOnly m_layout As New List(Of Object)

        Public ReadOnly Property ParameterFields As New ParameterFields
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub Load(ByVal filename As String)
            Dim report As XElement = XDocument.Load(filename).Root
            Dim summary As XElement = report.Element("Summary")
            SummaryInfo.ReportTitle = CStr(summary.Element("Title"))
            SummaryInfo.ReportSubject = CStr(summary.Element("Subject"))
            SummaryInfo.ReportComments = CStr(summary.Element("Comments"))
            SummaryInfo.KeywordsInReport = CStr(summary.Element("Keywords"))
            SummaryInfo.ReportAuthor = CStr(summary.Element("Author"))
            For Each item As XElement In report.Elements()
                Select Case item.Name.LocalName
                    Case "Text"
                        Dim textObject As New TextObject With {.Text = item.Value, .SuppressIf = CStr(item.Attribute("SuppressIf"))}
                        ReportDefinition.ReportObjects.Add(textObject)
                        m_layout.Add(textObject)
                    Case "Table"
                        m_layout.Add(item)
                    Case "Parameter"
                        ParameterFields.Add(CStr(item.Attribute("Name")))
                End Select
            Next
            m_fileName = filename
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            m_source = dataSet
        End Sub

        ''' <summary>
        ''' Writes the rendering to the printer of PrintOptions.PrinterName, once a copy.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim content As Byte() = Encoding.UTF8.GetBytes(Render())
            For copy As Integer = 1 To nCopies
                Stubs.Printing.Printer.PrintCopy(PrintOptions.PrinterName, m_fileName, content)
            Next
        End Sub

        ''' <summary>
        ''' PDF: a plain PDF of the rendering; Excel and Text: the rendering as UTF-8 text.
        ''' </summary>
        Public Function ExportToStream(ByVal formatType As ExportFormatType) As Stream
            If formatType = ExportFormatType.PortableDocFormat Then
                Return New MemoryStream(Stubs.Printing.Pdf.FromText(Render()))
            End If
            Return New MemoryStream(Encoding.UTF8.GetBytes(Render()))
        End Function

        Public Sub Close()
            m_source = Nothing
        End Sub

        Private Function Render() As String
            Dim page As New StringBuilder
            For Each item As Object In m_layout
                If TypeOf item Is TextObject Then
                    Dim textObject As TextObject = CType(item, TextObject)
                    If Not IsSuppressed(textObject.SuppressIf) Then page.AppendLine(textObject.Text)
                Else
                    RenderTable(page, CType(item, XElement))
                End If
            Next
            Return page.ToString()
        End Function

        ''' <summary>
        ''' "Table.Column = value": true when the first row of the source table has that value.
        ''' </summary>
        Private Function IsSuppressed(ByVal condition As String) As Boolean
            If String.IsNullOrEmpty(condition) Then Return False
            Dim parts As String() = condition.Split("="c)
            Dim field As String() = parts(0).Trim().Split("."c)
            Dim table As DataTable = If(m_source IsNot Nothing AndAlso m_source.Tables.Contains(field(0)), m_source.Tables(field(0)), Nothing)
            If table Is Nothing OrElse table.Rows.Count = 0 OrElse Not table.Columns.Contains(field(1)) Then Return False
            Return table.Rows(0)(field(1)).ToString() = parts(1).Trim()
        End Function

        ''' <summary>
        ''' A line of column names, then a line a row; a table or column the source lacks stays empty,
        ''' a picture shows as its size.
        ''' </summary>
        Private Sub RenderTable(ByVal page As StringBuilder, ByVal section As XElement)
            Dim tableName As String = CStr(section.Attribute("Name"))
            Dim columns As String() = CStr(section.Attribute("Columns")).Split(","c).Select(Function(c) c.Trim()).ToArray()
            Dim lines As New List(Of String()) From {columns}
            If m_source IsNot Nothing AndAlso m_source.Tables.Contains(tableName) Then
                For Each row As DataRow In m_source.Tables(tableName).Rows
                    lines.Add(columns.Select(Function(c) If(Not row.Table.Columns.Contains(c), "", If(TypeOf row(c) Is Byte(), $"[picture {CType(row(c), Byte()).Length} bytes]", row(c).ToString().Trim()))).ToArray())
                Next
            End If
            Dim widths As Integer() = Enumerable.Range(0, columns.Length).Select(Function(i) lines.Max(Function(l) l(i).Length)).ToArray()
            For Each cells As String() In lines
                page.AppendLine(String.Join("  ", cells.Select(Function(c, i) c.PadRight(widths(i)))).TrimEnd())
            Next
            page.AppendLine()
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String
        Public Property ReportSubject As String
        Public Property ReportComments As String
        Public Property KeywordsInReport As String
        Public Property ReportAuthor As String
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class ReportObjects
        Inherits List(Of ReportObject)
    End Class

    Public Class ReportObject
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String
        ' The stand-in's form of a suppression formula: "Table.Column = value".
        Friend Property SuppressIf As String
    End Class

End Namespace
