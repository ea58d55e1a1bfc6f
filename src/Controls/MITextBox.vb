Namespace Controls

    Public Class MITextBox
        Inherits TextBox

        ''' <summary>
        ''' Adds the box to the given container, which then disposes it along with itself; a
        ''' container of Nothing throws here.
        ''' </summary>
        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Property BrowseButton As Boolean
        Public Property EnableEmpty As Boolean
        Public Property IsOperational As Boolean
        Public Property NumbersOnly As Boolean

    End Class

End Namespace
