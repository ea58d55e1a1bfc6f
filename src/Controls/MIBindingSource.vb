Imports System.ComponentModel

Namespace Controls

    Public Class MIBindingSource
        Inherits BindingSource

        ''' <summary>
        ''' Under Mono a new list's metadata change reaches the chained detail sources and grids while
        ''' the currency manager still holds the old list's position (past the end of an empty list,
        ''' or none in a filled one), and reading its current item throws. Refreshing the manager
        ''' first sets the position for the new list.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            If e.ListChangedType = ListChangedType.PropertyDescriptorChanged AndAlso CurrencyManager IsNot Nothing Then CurrencyManager.Refresh()
            MyBase.OnListChanged(e)
            ' Mono does not make the first item added to an empty list the current one, and the
            ' detail sources keep showing the empty list.
            If e.ListChangedType = ListChangedType.ItemAdded AndAlso Count = 1 AndAlso CurrencyManager IsNot Nothing Then CurrencyManager.Refresh()
        End Sub

    End Class

End Namespace
