Namespace Controls

    ''' <summary>
    ''' Adds nothing to ComboBox; Serialization keeps its selected index, restored only when in
    ''' range.
    ''' </summary>
    Public Class MIComboBox
        Inherits ComboBox
    End Class

End Namespace
