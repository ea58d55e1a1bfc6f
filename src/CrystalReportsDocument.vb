Imports Telbebex.Common

''' <summary>
''' A Crystal report file (Documents\*.rpt) with its source data.
''' </summary>
Public Class CrystalReportsDocument
    Implements IDisposable

    Public Structure CrystalDocumentsDetails
        Public Caption As String
        Public Type As String
        Public Description As String
        Public FilePath As String
        Public Country As String
        Public VisualStyle As CommonModule.TDocStyles
        Public Author As String
    End Structure

    Public Sub New(ByVal filePath As String)
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Sub

    Public Sub New(ByVal filePath As String, ByVal sourceDataSet As DataSet, ByVal config As Setup.Configuration)
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Sub

    Public ReadOnly Property ReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument

    Public Function ToStream() As IO.Stream
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Function

    Public Function GetCrystalDocumentDetails() As CrystalDocumentsDetails
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Function

    Public Sub PrintDocument(ByVal printerPath As String, ByVal copies As Integer)
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Sub

    Public Function GetFullFilePath() As String
        Throw New NotImplementedException("Crystal report documents: issue 5")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
