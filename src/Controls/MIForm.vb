Namespace Controls

    ''' <summary>
    ''' Base of the program's windows.
    ''' </summary>
    Public Class MIForm
        Inherits Resources.MILocalizableForm
    End Class

End Namespace
