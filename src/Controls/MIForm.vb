Namespace Controls

    ''' <summary>
    ''' Base of the program's windows.
    ''' </summary>
    Public Class MIForm
        Inherits Resources.MILocalizableForm

        ''' <summary>
        ''' The windows are laid out for a font measuring 6 x 13 (AutoScaleDimensions). Mono's default
        ''' font measures 7 x 14 at 8.25 points, which enlarges every control except those the code
        ''' places itself, and its 17-pixel grid rows then show no text; at 7.5 points it measures
        ''' as designed.
        ''' </summary>
        Public Sub New()
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Font = New Font(Font.FontFamily, 7.5F)
        End Sub

    End Class

End Namespace
