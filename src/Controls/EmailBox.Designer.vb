Namespace Controls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmailBox
    Inherits Telbebex.Controls.MIForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblEmailTo = New Telbebex.Controls.MILabel()
        Me.txtEmail = New Telbebex.Controls.MITextBox(Me.components)
        Me.lblEmailSubject = New Telbebex.Controls.MILabel()
        Me.txtSubject = New Telbebex.Controls.MITextBox(Me.components)
        Me.lblEmailFormat = New Telbebex.Controls.MILabel()
        Me.cmbEmailFormat = New Telbebex.Controls.MIComboBox()
        Me.chkSpecialOffer = New Telbebex.Controls.MICheckBox()
        Me.btnEmailOK = New Telbebex.Controls.MIButton()
        Me.btnEmailCancel = New Telbebex.Controls.MIButton()
        Me.SuspendLayout()
        '
        'lblEmailTo
        '
        Me.lblEmailTo.AutoSize = True
        Me.lblEmailTo.Location = New System.Drawing.Point(12, 15)
        Me.lblEmailTo.Name = "lblEmailTo"
        Me.lblEmailTo.TabIndex = 0
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(90, 12)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(322, 20)
        Me.txtEmail.TabIndex = 1
        '
        'lblEmailSubject
        '
        Me.lblEmailSubject.AutoSize = True
        Me.lblEmailSubject.Location = New System.Drawing.Point(12, 41)
        Me.lblEmailSubject.Name = "lblEmailSubject"
        Me.lblEmailSubject.TabIndex = 2
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(90, 38)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(322, 20)
        Me.txtSubject.TabIndex = 3
        '
        'lblEmailFormat
        '
        Me.lblEmailFormat.AutoSize = True
        Me.lblEmailFormat.Location = New System.Drawing.Point(12, 67)
        Me.lblEmailFormat.Name = "lblEmailFormat"
        Me.lblEmailFormat.TabIndex = 4
        '
        'cmbEmailFormat
        '
        Me.cmbEmailFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmailFormat.Items.AddRange(New Object() {"Adobe Acrobat (*.pdf)", "Excel Workbook (*.xls)"})
        Me.cmbEmailFormat.Location = New System.Drawing.Point(90, 64)
        Me.cmbEmailFormat.Name = "cmbEmailFormat"
        Me.cmbEmailFormat.Size = New System.Drawing.Size(200, 21)
        Me.cmbEmailFormat.TabIndex = 5
        '
        'chkSpecialOffer
        '
        Me.chkSpecialOffer.AutoSize = True
        Me.chkSpecialOffer.Location = New System.Drawing.Point(90, 93)
        Me.chkSpecialOffer.Name = "chkSpecialOffer"
        Me.chkSpecialOffer.TabIndex = 6
        '
        'btnEmailOK
        '
        Me.btnEmailOK.Location = New System.Drawing.Point(234, 124)
        Me.btnEmailOK.Name = "btnEmailOK"
        Me.btnEmailOK.Size = New System.Drawing.Size(86, 23)
        Me.btnEmailOK.TabIndex = 7
        '
        'btnEmailCancel
        '
        Me.btnEmailCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnEmailCancel.Location = New System.Drawing.Point(326, 124)
        Me.btnEmailCancel.Name = "btnEmailCancel"
        Me.btnEmailCancel.Size = New System.Drawing.Size(86, 23)
        Me.btnEmailCancel.TabIndex = 8
        '
        'EmailBox
        '
        Me.AcceptButton = Me.btnEmailOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnEmailCancel
        Me.ClientSize = New System.Drawing.Size(424, 159)
        Me.Controls.Add(Me.lblEmailTo)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.lblEmailSubject)
        Me.Controls.Add(Me.txtSubject)
        Me.Controls.Add(Me.lblEmailFormat)
        Me.Controls.Add(Me.cmbEmailFormat)
        Me.Controls.Add(Me.chkSpecialOffer)
        Me.Controls.Add(Me.btnEmailOK)
        Me.Controls.Add(Me.btnEmailCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EmailBox"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Telbebex.Resources.Dictionary.ApplyResources(Me)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblEmailTo As Telbebex.Controls.MILabel
    Friend WithEvents txtEmail As Telbebex.Controls.MITextBox
    Friend WithEvents lblEmailSubject As Telbebex.Controls.MILabel
    Friend WithEvents txtSubject As Telbebex.Controls.MITextBox
    Friend WithEvents lblEmailFormat As Telbebex.Controls.MILabel
    Friend WithEvents cmbEmailFormat As Telbebex.Controls.MIComboBox
    Friend WithEvents chkSpecialOffer As Telbebex.Controls.MICheckBox
    Friend WithEvents btnEmailOK As Telbebex.Controls.MIButton
    Friend WithEvents btnEmailCancel As Telbebex.Controls.MIButton
End Class
End Namespace
