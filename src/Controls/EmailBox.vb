Imports System.Net.Mail
Imports Telbebex.Resources

Namespace Controls

    ''' <summary>
    ''' The mail dialog: address, subject, export format and special offer. OK closes it only with
    ''' a well-formed address.
    ''' </summary>
    Public Class EmailBox

        Public Sub New()
            InitializeComponent()
            cmbEmailFormat.SelectedIndex = 0
        End Sub

        Public Property EmailFieldText As String
            Get
                Return txtEmail.Text
            End Get
            Set(ByVal value As String)
                txtEmail.Text = value
            End Set
        End Property

        Public Property SubjectFieldText As String
            Get
                Return txtSubject.Text
            End Get
            Set(ByVal value As String)
                txtSubject.Text = value
            End Set
        End Property

        ''' <summary>
        ''' The address typed, when it is well-formed; empty otherwise.
        ''' </summary>
        Public ReadOnly Property ValidatedEmail As String
            Get
                If txtEmail.Text.Trim() = String.Empty Then Return String.Empty
                Try
                    Return New MailAddress(txtEmail.Text.Trim()).Address
                Catch ex As FormatException
                    Return String.Empty
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The text of the chosen format, e.g. "Excel Workbook (*.xls)".
        ''' </summary>
        Public ReadOnly Property ExportFileFormat As String
            Get
                Return cmbEmailFormat.Text
            End Get
        End Property

        Public ReadOnly Property AddSpecialOffer As Boolean
            Get
                Return chkSpecialOffer.Checked
            End Get
        End Property

        Private Sub btnEmailOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEmailOK.Click
            If ValidatedEmail = String.Empty Then
                MIMessageBox.Show(Dictionary.GetResource("strInvalidEmail"), Dictionary.GetResource("strWarning"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
                txtEmail.Focus()
                Return
            End If
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
