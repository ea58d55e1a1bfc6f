' Stand-in for Microsoft Excel (Microsoft.Office.Interop.Excel): a host program that is not rebuilt.
' Only the members the project calls.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFixedFormatType
        xlTypePDF
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard
        xlQualityMinimum
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property ActiveWorkbook As Workbook
        Public ReadOnly Property Sheets As Sheets
        Public Sub Quit()
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Sub
        Public Function Run(Optional ByVal Macro As Object = Nothing, Optional ByVal Arg1 As Object = Nothing) As Object
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Function
    End Class

    Public Class Workbooks
        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                Throw New NotImplementedException("Excel template documents: issue 6")
            End Get
        End Property
        Public Function Open(ByVal Filename As String) As Workbook
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Sheets As Sheets
        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing)
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Sub
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing)
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Sub
    End Class

    Public Class Sheets
        Inherits List(Of Worksheet)
        Public Overloads Function Add() As Object
            Throw New NotImplementedException("Excel template documents: issue 6")
        End Function
    End Class

    Public Class Worksheet
        Public Property Name As String
        Public Property Visible As XlSheetVisibility
        Public ReadOnly Property Cells As Range
    End Class

    Public Class Range
        Default Public Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
            Get
                Throw New NotImplementedException("Excel template documents: issue 6")
            End Get
            Set(ByVal value As Object)
                Throw New NotImplementedException("Excel template documents: issue 6")
            End Set
        End Property
    End Class

End Namespace
