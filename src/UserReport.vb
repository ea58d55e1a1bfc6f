Imports Telbebex.Common

''' <summary>
''' A plain user report: UsersReports\*.mur, or an .xml without a .rpt.
''' </summary>
Public Class UserReport
    Implements IDisposable

    Public Structure UserReportDetails
        Public Caption As String
        Public FilePath As String
        Public Type As String
        Public Description As String
        Public Country As String
        Public DatabaseType As CommonModule.DatabaseType
        Public UserLevel As Integer
        Public Author As String
        Public NoFilters As Boolean
    End Structure

    Public Sub New(ByVal filePath As String)
        Throw New NotImplementedException("User report documents: issue 8")
    End Sub

    Public Function GetUserReportDetails() As UserReportDetails
        Throw New NotImplementedException("User report documents: issue 8")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
