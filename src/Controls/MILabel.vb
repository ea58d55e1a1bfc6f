Namespace Controls

    ''' <summary>
    ''' Adds nothing to Label; Serialization would save and restore its Text.
    ''' </summary>
    Public Class MILabel
        Inherits Label
    End Class

End Namespace
