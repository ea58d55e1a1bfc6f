' Part of the stand-ins for the report engine and Excel: the minimal PDF their exports write, a
' plain-text page rendered in Courier.
Imports System.Text

Namespace Stubs.Printing

    Public NotInheritable Class Pdf

        ''' <summary>
        ''' A4 pages of 60 lines of Courier; characters outside Latin-1 become "?".
        ''' </summary>
        Public Shared Function FromText(ByVal text As String) As Byte()
            Dim latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
            Dim lines As String() = latin1.GetString(latin1.GetBytes(text)).Replace(vbCr, "").TrimEnd(ChrW(10)).Split(ChrW(10))
            Dim pageCount As Integer = Math.Max(1, (lines.Length + 59) \ 60)
            Dim objects As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, pageCount).Select(Function(p) (4 + 2 * p) & " 0 R")) & "] /Count " & pageCount & " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>"}
            For p As Integer = 0 To pageCount - 1
                Dim content As New StringBuilder("BT /F1 10 Tf 12 TL 40 800 Td")
                For Each line As String In lines.Skip(60 * p).Take(60)
                    content.Append(" (").Append(line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") Tj T*")
                Next
                content.Append(" ET")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * p) & " 0 R >>")
                objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
            Next
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 ").Append(objects.Count + 1).Append(vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size ").Append(objects.Count + 1).Append(" /Root 1 0 R >>" & vbLf)
            pdf.Append("startxref" & vbLf).Append(xref).Append(vbLf & "%%EOF" & vbLf)
            Return latin1.GetBytes(pdf.ToString())
        End Function

    End Class

End Namespace
