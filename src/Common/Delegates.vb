Namespace Common

    ''' <summary>
    ''' Hooks the host program sets.
    ''' </summary>
    Public NotInheritable Class Delegates

        ''' <summary>
        ''' Shows a temporary status text in the host's main window. Until a host sets it, the text
        ''' goes to the trace.
        ''' </summary>
        Public Shared SetMDITempStatusWithColor As Action(Of String, Color) =
            Sub(text As String, color As Color) Trace.WriteLine(text)

    End Class

End Namespace
