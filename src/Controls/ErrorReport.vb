Imports System.IO
Imports Telbebex.Common

Namespace Controls

    Public NotInheritable Class ErrorReport

        ''' <summary>
        ''' Appends the error to ErrorLog.txt in the application-data folder and shows it.
        ''' </summary>
        Public Shared Sub ShowError(ByVal ex As Exception, ByVal source As String, Optional ByVal details As String = "")
            Dim text As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{3}{2}{4}{2}", Now, source, Environment.NewLine, details, ex)
            File.AppendAllText(Path.Combine(GetApplicationDataPath(), "ErrorLog.txt"), text)
            MIMessageBox.Show(ex.Message, source, MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Error)
        End Sub

    End Class

End Namespace
