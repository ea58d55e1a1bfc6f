Namespace Controls

    ''' <summary>
    ''' Adds nothing to GroupBox; Serialization would save and restore its Text.
    ''' </summary>
    Public Class MIGroupBox
        Inherits GroupBox
    End Class

End Namespace
