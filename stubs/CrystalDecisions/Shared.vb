' Stand-in for CrystalDecisions.Shared: only the members the project calls.
Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        Excel
        PortableDocFormat
    End Enum

    Public Class ParameterFields
        Inherits List(Of String)
    End Class

End Namespace
