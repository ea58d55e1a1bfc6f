Namespace Controls

    Public Class MIButton
        Inherits Button

        ''' <summary>
        ''' Marks a button drawn beside a combo box.
        ''' </summary>
        Public Property IsComboButton As Boolean

    End Class

End Namespace
