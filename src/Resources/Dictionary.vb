Imports System.Resources

Namespace Resources

    ''' <summary>
    ''' The program's texts, read from the embedded string table (Strings.resx).
    ''' </summary>
    Public NotInheritable Class Dictionary

        Private Shared ReadOnly m_strings As New ResourceManager("Telbebex.Resources.Strings", GetType(Dictionary).Assembly)

        ''' <summary>
        ''' The text of the key; empty when the table has none.
        ''' </summary>
        Public Shared Function GetResource(ByVal key As String) As String
            Return If(m_strings.GetString(key), String.Empty)
        End Function

        ''' <summary>
        ''' Sets the Text of the form and of each of its controls from the key "name.Text" where the
        ''' table has it.
        ''' </summary>
        Public Shared Sub ApplyResources(ByVal form As Form)
            ApplyText(form)
        End Sub

        Private Shared Sub ApplyText(ByVal control As Control)
            Dim text As String = GetResource(control.Name & ".Text")
            If text <> String.Empty Then control.Text = text
            For Each child As Control In control.Controls
                ApplyText(child)
            Next
        End Sub

    End Class

End Namespace
