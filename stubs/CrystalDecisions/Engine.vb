' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine): a renderer that
' is not rebuilt. Only the members the project calls.
Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Public ReadOnly Property ParameterFields As CrystalDecisions.Shared.ParameterFields
        Public ReadOnly Property ReportDefinition As ReportDefinition
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As ReportObjects
    End Class

    Public Class ReportObjects
        Inherits List(Of ReportObject)
    End Class

    Public Class ReportObject
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String
    End Class

End Namespace
