Namespace Controls

    ''' <summary>
    ''' Adds nothing to TabControl; Serialization would save and restore its Text.
    ''' </summary>
    Public Class MITabControl
        Inherits TabControl
    End Class

End Namespace
