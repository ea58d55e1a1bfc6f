' Stand-in for CrystalDecisions.Shared (see Engine.vb, the stand-in of the Crystal Reports engine):
' only the members the project calls.
Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        Excel
        PortableDocFormat
        Text
    End Enum

    ''' <summary>
    ''' The names of the report's parameter fields.
    ''' </summary>
    Public Class ParameterFields
        Inherits List(Of String)
    End Class

End Namespace
