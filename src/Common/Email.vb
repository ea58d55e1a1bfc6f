Namespace Common

    Public NotInheritable Class Email

        ''' <summary>
        ''' Sends every mail waiting in EmailQueue.
        ''' </summary>
        Public Shared Sub SendMailTask()
            Throw New NotImplementedException("Mail a document: issue 7")
        End Sub

    End Class

End Namespace
