Namespace Controls

    ''' <summary>
    ''' Adds nothing to CheckBox; Serialization saves and restores its Checked state as True or
    ''' False.
    ''' </summary>
    Public Class MICheckBox
        Inherits CheckBox
    End Class

End Namespace
