Imports System.IO

Namespace Common

    ''' <summary>
    ''' One mail: recipient, subject, bodies and attachments.
    ''' </summary>
    Public Class EmailFields

        Public Class Attachment
            Public Property FileName As String = String.Empty
            Public Property Stream As Stream
            Public Property Type As System.Net.Mime.ContentType = New System.Net.Mime.ContentType("application/pdf")
        End Class

        Public Property [To] As String = String.Empty
        Public Property Subject As String = String.Empty
        Public Property Body As String = String.Empty
        Public Property HtmlBody As String = String.Empty
        Public Property IsMessageBox As Boolean
        Public ReadOnly Property Attachments As New List(Of Attachment)

        ''' <summary>
        ''' A copy whose attachments hold their own copy of the content, so the queued mail keeps it
        ''' after the original streams are replaced or closed.
        ''' </summary>
        Public Function Clone() As EmailFields
            Dim copy As New EmailFields With {.To = [To], .Subject = Subject, .Body = Body, .HtmlBody = HtmlBody, .IsMessageBox = IsMessageBox}
            For Each item As Attachment In Attachments
                Dim content As Stream = Nothing
                If item.Stream IsNot Nothing Then
                    content = New MemoryStream()
                    item.Stream.Position = 0
                    item.Stream.CopyTo(content)
                    content.Position = 0
                End If
                copy.Attachments.Add(New Attachment With {.FileName = item.FileName, .Stream = content, .Type = item.Type})
            Next
            Return copy
        End Function

    End Class

End Namespace
