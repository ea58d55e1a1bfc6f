Imports System.IO

Namespace Common

    ''' <summary>
    ''' Saves and restores a form's position and size and the values of the listed controls (combo
    ''' index, check state, text), one line each, in a file under SerializationFolder\SerializationIndex.
    ''' </summary>
    Public NotInheritable Class Serialization

        Public Shared ReadOnly Property SerializationFolder As String
            Get
                Return Path.Combine(GetApplicationDataPath(), "Serialization")
            End Get
        End Property

        ''' <summary>
        ''' Keeps the files of one profile apart from another's; the host sets it.
        ''' </summary>
        Public Shared Property SerializationIndex As Integer

        Private Shared Function FilePath(ByVal fileName As String) As String
            Return Path.Combine(SerializationFolder, SerializationIndex.ToString(), fileName)
        End Function

        Public Shared Sub Save(ByVal fileName As String, ByVal ParamArray items() As Object)
            Dim lines As New List(Of String)
            For Each item As Object In items
                If TypeOf item Is Form Then
                    Dim bounds As Rectangle = CType(item, Form).Bounds
                    lines.Add(String.Join(";", bounds.X, bounds.Y, bounds.Width, bounds.Height))
                ElseIf TypeOf item Is ComboBox Then
                    lines.Add(CType(item, ComboBox).SelectedIndex.ToString())
                ElseIf TypeOf item Is CheckBox Then
                    lines.Add(CType(item, CheckBox).Checked.ToString())
                Else
                    lines.Add(CType(item, Control).Text)
                End If
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath(fileName)))
            File.WriteAllLines(FilePath(fileName), lines)
        End Sub

        ''' <summary>
        ''' A missing file, or a line that no longer fits its control, leaves the control as it is.
        ''' </summary>
        Public Shared Sub Restore(ByVal fileName As String, ByVal ParamArray items() As Object)
            If Not File.Exists(FilePath(fileName)) Then Return
            Dim lines As String() = File.ReadAllLines(FilePath(fileName))
            For i As Integer = 0 To Math.Min(items.Length, lines.Length) - 1
                Dim item As Object = items(i)
                If TypeOf item Is Form Then
                    Dim bounds As String() = lines(i).Split(";"c)
                    If bounds.Length = 4 Then
                        CType(item, Form).StartPosition = FormStartPosition.Manual
                        CType(item, Form).Bounds = New Rectangle(CInt(bounds(0)), CInt(bounds(1)), CInt(bounds(2)), CInt(bounds(3)))
                    End If
                ElseIf TypeOf item Is ComboBox Then
                    Dim index As Integer
                    If Integer.TryParse(lines(i), index) AndAlso index < CType(item, ComboBox).Items.Count Then
                        CType(item, ComboBox).SelectedIndex = index
                    End If
                ElseIf TypeOf item Is CheckBox Then
                    Dim checked As Boolean
                    If Boolean.TryParse(lines(i), checked) Then CType(item, CheckBox).Checked = checked
                Else
                    CType(item, Control).Text = lines(i)
                End If
            Next
        End Sub

    End Class

End Namespace
