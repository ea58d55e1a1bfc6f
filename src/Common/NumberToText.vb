Namespace Common

    Public NotInheritable Class NumberToText

        ''' <summary>
        ''' The amount in words with the country's currency.
        ''' </summary>
        Public Shared Function Convert(ByVal value As Double, ByVal language As CommonModule.TLanguage, ByVal country As CommonModule.TCountry) As String
            Throw New NotImplementedException("Amounts in words: issue 4")
        End Function

    End Class

End Namespace
