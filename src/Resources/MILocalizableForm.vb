Namespace Resources

    ''' <summary>
    ''' A window that remembers the culture its designer was localized for.
    ''' </summary>
    Public Class MILocalizableForm
        Inherits Form

        Public Enum SupportedCultures
            Windows
            bg
            bgBG
        End Enum

        Public Property Culture As SupportedCultures

    End Class

End Namespace
