Namespace Controls

    ''' <summary>
    ''' The mail dialog: address, subject, export format and special offer.
    ''' </summary>
    Public Class EmailBox
        Inherits Form

        Public Sub New()
            Throw New NotImplementedException("Mail a document: issue 7")
        End Sub

        Public Property EmailFieldText As String
        Public Property SubjectFieldText As String
        Public ReadOnly Property ValidatedEmail As String
        Public ReadOnly Property ExportFileFormat As String
        Public ReadOnly Property AddSpecialOffer As Boolean

    End Class

End Namespace
