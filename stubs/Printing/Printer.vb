' Stand-in for the printing device: there is no printer here. Every printed copy is written as one
' file into the folder "Printed" under the program's application-data folder (the same folder as
' Telbebex.Common.CommonModule.GetApplicationDataPath), named after the printer and the document.
Imports System.IO

Namespace Stubs.Printing

    Public NotInheritable Class Printer

        Public Shared ReadOnly Property PrintedFolder As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Telbebex", "Warehouse Pro", "Printed")
            End Get
        End Property

        ''' <summary>
        ''' Writes one copy of the document to the printer and returns the file it went to.
        ''' </summary>
        Public Shared Function PrintCopy(ByVal printerName As String, ByVal documentName As String, ByVal content As Byte()) As String
            Directory.CreateDirectory(PrintedFolder)
            Dim baseName As String = String.Format("{0} - {1}", printerName, Path.GetFileNameWithoutExtension(documentName))
            For Each c As Char In Path.GetInvalidFileNameChars()
                baseName = baseName.Replace(c, "_"c)
            Next
            Dim number As Integer = Directory.GetFiles(PrintedFolder, baseName & " - *").Length + 1
            Dim filePath As String = Path.Combine(PrintedFolder, String.Format("{0} - {1:000}.txt", baseName, number))
            File.WriteAllBytes(filePath, content)
            Return filePath
        End Function

    End Class

End Namespace
