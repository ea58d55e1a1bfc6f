''' <summary>
''' The report viewer.
''' </summary>
Public Class CrystalReportsForm
    Inherits Form

    Public Sub New(ByVal document As CrystalReportsDocument, ByVal caption As String)
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Sub

    Public Sub New(ByVal document As CrystalReportsDocument, ByVal printTable As DataTable)
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Sub

End Class
