Imports Telbebex.Common

''' <summary>
''' A user report document: UsersReports\*.xml beside a .rpt of the same name.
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

    Public Sub New(ByVal filePath As String, ByVal config As Setup.Configuration, ByVal dbApp As Data.Database)
        Throw New NotImplementedException("User report documents: issue 8")
    End Sub

    Public Sub Print(ByVal printerPath As String, ByVal copies As Integer, ByVal printAndSendEmail As CommonModule.PrintAndSendEmail)
        Throw New NotImplementedException("User report documents: issue 8")
    End Sub

    Public Sub Preview(ByVal printTable As DataTable, ByVal printAndSendEmail As CommonModule.PrintAndSendEmail, ByVal noFilters As Boolean)
        Throw New NotImplementedException("User report documents: issue 8")
    End Sub

    Public Function GetUserDocumentsDetails() As UserDocumentDetails
        Throw New NotImplementedException("User report documents: issue 8")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
