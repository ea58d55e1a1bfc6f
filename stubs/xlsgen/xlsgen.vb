' Stand-in for the xlsgen library (a COM library that reads .xls files): only the members the
' project calls.
Namespace xlsgen

    Public Interface IXlsHelpers
        ReadOnly Property ILockBytes_New As Object
    End Interface

    Public Interface IXlsWorksheet
        ReadOnly Property Name As String
        ReadOnly Property Label(ByVal row As Integer, ByVal column As Integer) As String
    End Interface

    Public Interface IXlsWorkbook
        ReadOnly Property WorksheetCount As Integer
        Function WorksheetByIndex(ByVal index As Integer) As IXlsWorksheet
        Sub Close()
    End Interface

    Public Class CoXlsEngine
        Public ReadOnly Property helpers As IXlsHelpers
        Public Function OpenInMemory(ByVal filename As String, ByVal lockBytes As Object) As IXlsWorkbook
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Function
    End Class

End Namespace
