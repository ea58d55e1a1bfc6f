Namespace Controls

    ''' <summary>
    ''' The program's message box, with its own button, icon and result enums over MessageBox.
    ''' </summary>
    Public NotInheritable Class MIMessageBox

        ''' <summary>
        ''' Each member holds the number of its MessageBoxButtons counterpart, so Show converts with
        ''' a plain cast.
        ''' </summary>
        Public Enum MIMessageBoxButtons
            OK = MessageBoxButtons.OK
            OKCancel = MessageBoxButtons.OKCancel
            YesNo = MessageBoxButtons.YesNo
            YesNoCancel = MessageBoxButtons.YesNoCancel
        End Enum

        ''' <summary>
        ''' Values match MessageBoxIcon's; Warning and Exclamation share one number there, so both
        ''' show the same icon.
        ''' </summary>
        Public Enum MIMessageBoxIcon
            None = MessageBoxIcon.None
            Information = MessageBoxIcon.Information
            Warning = MessageBoxIcon.Warning
            Exclamation = MessageBoxIcon.Exclamation
            [Error] = MessageBoxIcon.Error
        End Enum

        ''' <summary>
        ''' Inside this class DialogResult means this enum, so the originals are named in full;
        ''' values match them for casting.
        ''' </summary>
        Public Enum DialogResult
            None = Windows.Forms.DialogResult.None
            OK = Windows.Forms.DialogResult.OK
            Cancel = Windows.Forms.DialogResult.Cancel
            Yes = Windows.Forms.DialogResult.Yes
            No = Windows.Forms.DialogResult.No
        End Enum

        ''' <summary>
        ''' One OK button and no icon.
        ''' </summary>
        Public Shared Function Show(ByVal text As String, ByVal caption As String) As DialogResult
            Return Show(text, caption, MIMessageBoxButtons.OK, MIMessageBoxIcon.None)
        End Function

        ''' <summary>
        ''' Converts both ways by casting through the shared numbers, so the enums must keep
        ''' matching the library's values.
        ''' </summary>
        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MIMessageBoxButtons, ByVal icon As MIMessageBoxIcon) As DialogResult
            Return CType(MessageBox.Show(text, caption, CType(buttons, MessageBoxButtons), CType(icon, MessageBoxIcon)), DialogResult)
        End Function

    End Class

End Namespace
