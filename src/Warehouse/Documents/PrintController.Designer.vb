Namespace Warehouse.Documents
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrintController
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrintController))
        Me.btnDefault = New Telbebex.Controls.MIButton
        Me.btnSave = New Telbebex.Controls.MIButton
        Me.btnApply = New Telbebex.Controls.MIButton
        Me.btnCancel = New Telbebex.Controls.MIButton
        Me.btnPrint = New Telbebex.Controls.MIButton
        Me.btnPreview = New Telbebex.Controls.MIButton
        Me.dgOperations = New Telbebex.Controls.MIDataGridView
        Me.clnEntryID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnOperationName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnKey = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnVisible = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lblOperations = New Telbebex.Controls.MILabel
        Me.lblDocuments = New Telbebex.Controls.MILabel
        Me.dgDocuments = New Telbebex.Controls.MIDataGridView
        Me.clnDocumentName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnAction = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.clnUserName = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.clnDocument_Id = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnFilePath = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnTypeInv = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnEntryIDInv = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnUserID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.clnAvailable = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.clnNoFilters = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.dgPrinters = New Telbebex.Controls.MIDataGridView
        Me.clnPrinterName = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.clnCopies = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lblToOutputDevice = New Telbebex.Controls.MILabel
        CType(Me.dgOperations, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgDocuments, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgPrinters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnDefault
        '
        Me.btnDefault.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDefault.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnDefault.IsComboButton = False
        Me.btnDefault.Location = New System.Drawing.Point(902, 93)
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.Size = New System.Drawing.Size(75, 23)
        Me.btnDefault.TabIndex = 13
        Me.btnDefault.Text = "Класик"
        '
        'btnSave
        '
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSave.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnSave.IsComboButton = False
        Me.btnSave.Location = New System.Drawing.Point(902, 12)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "Запис"
        '
        'btnApply
        '
        Me.btnApply.Enabled = False
        Me.btnApply.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnApply.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnApply.IsComboButton = False
        Me.btnApply.Location = New System.Drawing.Point(902, 66)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 12
        Me.btnApply.Text = "Приложи"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnCancel.IsComboButton = False
        Me.btnCancel.Location = New System.Drawing.Point(902, 39)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Отказ"
        '
        'btnPrint
        '
        Me.btnPrint.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnPrint.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnPrint.IsComboButton = False
        Me.btnPrint.Location = New System.Drawing.Point(902, 147)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(75, 23)
        Me.btnPrint.TabIndex = 14
        Me.btnPrint.Text = "Печат"
        Me.btnPrint.Visible = False
        '
        'btnPreview
        '
        Me.btnPreview.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnPreview.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnPreview.IsComboButton = False
        Me.btnPreview.Location = New System.Drawing.Point(902, 120)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(75, 23)
        Me.btnPreview.TabIndex = 15
        Me.btnPreview.Text = "Преглед"
        '
        'dgOperations
        '
        Me.dgOperations.AllowUserToAddRows = False
        Me.dgOperations.AllowUserToDeleteRows = False
        Me.dgOperations.AllowUserToResizeColumns = False
        Me.dgOperations.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.dgOperations.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgOperations.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgOperations.ColumnHeadersHeight = 20
        Me.dgOperations.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgOperations.ColumnHeadersVisible = False
        Me.dgOperations.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clnEntryID, Me.clnOperationName, Me.clnKey, Me.clnVisible})
        Me.dgOperations.EnableHeadersVisualStyles = False
        Me.dgOperations.GridColor = System.Drawing.Color.FromArgb(CType(CType(212, Byte), Integer), CType(CType(208, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.dgOperations.Location = New System.Drawing.Point(12, 29)
        Me.dgOperations.MultiSelect = False
        Me.dgOperations.Name = "dgOperations"
        Me.dgOperations.ReadOnly = True
        Me.dgOperations.RowHeadersVisible = False
        Me.dgOperations.RowHeadersWidth = 16
        Me.dgOperations.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgOperations.RowTemplate.Height = 17
        Me.dgOperations.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgOperations.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgOperations.ShowCellErrors = False
        Me.dgOperations.ShowCellToolTips = False
        Me.dgOperations.ShowEditingIcon = False
        Me.dgOperations.ShowRowErrors = False
        Me.dgOperations.Size = New System.Drawing.Size(212, 530)
        Me.dgOperations.StandardTab = True
        Me.dgOperations.TabIndex = 0
        Me.dgOperations.Type = Telbebex.Controls.MIDataGridView.DataGridViewType.InnersWindow
        '
        'clnEntryID
        '
        Me.clnEntryID.DataPropertyName = "ID"
        Me.clnEntryID.HeaderText = "EntryID"
        Me.clnEntryID.Name = "clnEntryID"
        Me.clnEntryID.ReadOnly = True
        Me.clnEntryID.Visible = False
        '
        'clnOperationName
        '
        Me.clnOperationName.DataPropertyName = "Name"
        Me.clnOperationName.HeaderText = "Операция"
        Me.clnOperationName.Name = "clnOperationName"
        Me.clnOperationName.ReadOnly = True
        '
        'clnKey
        '
        Me.clnKey.DataPropertyName = "Key"
        Me.clnKey.HeaderText = "Key"
        Me.clnKey.Name = "clnKey"
        Me.clnKey.ReadOnly = True
        Me.clnKey.Visible = False
        '
        'clnVisible
        '
        Me.clnVisible.DataPropertyName = "Visible"
        Me.clnVisible.HeaderText = "Visible"
        Me.clnVisible.Name = "clnVisible"
        Me.clnVisible.ReadOnly = True
        Me.clnVisible.Visible = False
        '
        'lblOperations
        '
        Me.lblOperations.AutoSize = True
        Me.lblOperations.Location = New System.Drawing.Point(12, 9)
        Me.lblOperations.Name = "lblOperations"
        Me.lblOperations.Size = New System.Drawing.Size(57, 13)
        Me.lblOperations.TabIndex = 22
        Me.lblOperations.Text = "Операции"
        '
        'lblDocuments
        '
        Me.lblDocuments.AutoSize = True
        Me.lblDocuments.Location = New System.Drawing.Point(227, 9)
        Me.lblDocuments.Name = "lblDocuments"
        Me.lblDocuments.Size = New System.Drawing.Size(64, 13)
        Me.lblDocuments.TabIndex = 23
        Me.lblDocuments.Text = "Документи"
        '
        'dgDocuments
        '
        Me.dgDocuments.AllowUserToOrderColumns = True
        Me.dgDocuments.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.dgDocuments.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.dgDocuments.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgDocuments.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgDocuments.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgDocuments.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clnDocumentName, Me.clnType, Me.clnAction, Me.clnUserName, Me.clnDocument_Id, Me.clnFilePath, Me.clnTypeInv, Me.clnEntryIDInv, Me.clnUserID, Me.clnAvailable, Me.clnNoFilters})
        Me.dgDocuments.GridColor = System.Drawing.Color.FromArgb(CType(CType(212, Byte), Integer), CType(CType(208, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.dgDocuments.Location = New System.Drawing.Point(230, 29)
        Me.dgDocuments.MultiSelect = False
        Me.dgDocuments.Name = "dgDocuments"
        Me.dgDocuments.RowHeadersVisible = False
        Me.dgDocuments.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgDocuments.ShowCellErrors = False
        Me.dgDocuments.ShowEditingIcon = False
        Me.dgDocuments.ShowRowErrors = False
        Me.dgDocuments.Size = New System.Drawing.Size(660, 389)
        Me.dgDocuments.TabIndex = 1
        Me.dgDocuments.TabStop = False
        Me.dgDocuments.Type = Telbebex.Controls.MIDataGridView.DataGridViewType.NormalWindow
        '
        'clnDocumentName
        '
        Me.clnDocumentName.DataPropertyName = "DocumentName"
        Me.clnDocumentName.HeaderText = "Документ"
        Me.clnDocumentName.Name = "clnDocumentName"
        Me.clnDocumentName.ReadOnly = True
        '
        'clnType
        '
        Me.clnType.DataPropertyName = "DocumentType"
        Me.clnType.FillWeight = 50.0!
        Me.clnType.HeaderText = "Тип"
        Me.clnType.Name = "clnType"
        Me.clnType.ReadOnly = True
        '
        'clnAction
        '
        Me.clnAction.DataPropertyName = "Action"
        Me.clnAction.FillWeight = 50.0!
        Me.clnAction.HeaderText = "Действие"
        Me.clnAction.Name = "clnAction"
        Me.clnAction.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clnAction.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'clnUserName
        '
        Me.clnUserName.DataPropertyName = "UserID"
        Me.clnUserName.FillWeight = 50.0!
        Me.clnUserName.HeaderText = "Потребител"
        Me.clnUserName.Name = "clnUserName"
        Me.clnUserName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clnUserName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'clnDocument_Id
        '
        Me.clnDocument_Id.DataPropertyName = "Document_Id"
        Me.clnDocument_Id.HeaderText = "Document_Id"
        Me.clnDocument_Id.Name = "clnDocument_Id"
        Me.clnDocument_Id.Visible = False
        '
        'clnFilePath
        '
        Me.clnFilePath.DataPropertyName = "FilePath"
        Me.clnFilePath.HeaderText = "FilePath"
        Me.clnFilePath.Name = "clnFilePath"
        Me.clnFilePath.Visible = False
        '
        'clnTypeInv
        '
        Me.clnTypeInv.DataPropertyName = "Type"
        Me.clnTypeInv.HeaderText = "Type"
        Me.clnTypeInv.Name = "clnTypeInv"
        Me.clnTypeInv.Visible = False
        '
        'clnEntryIDInv
        '
        Me.clnEntryIDInv.DataPropertyName = "EntryID"
        Me.clnEntryIDInv.HeaderText = "EntryID"
        Me.clnEntryIDInv.Name = "clnEntryIDInv"
        Me.clnEntryIDInv.Visible = False
        '
        'clnUserID
        '
        Me.clnUserID.DataPropertyName = "UserID"
        Me.clnUserID.HeaderText = "UserID"
        Me.clnUserID.Name = "clnUserID"
        Me.clnUserID.Visible = False
        '
        'clnAvailable
        '
        Me.clnAvailable.DataPropertyName = "Available"
        Me.clnAvailable.HeaderText = "Available"
        Me.clnAvailable.Name = "clnAvailable"
        Me.clnAvailable.Visible = False
        '
        'clnNoFilters
        '
        Me.clnNoFilters.DataPropertyName = "NoFilters"
        Me.clnNoFilters.HeaderText = "NoFilters"
        Me.clnNoFilters.Name = "clnNoFilters"
        Me.clnNoFilters.Visible = False
        '
        'dgPrinters
        '
        Me.dgPrinters.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.dgPrinters.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.dgPrinters.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgPrinters.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.dgPrinters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgPrinters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clnPrinterName, Me.clnCopies})
        Me.dgPrinters.GridColor = System.Drawing.Color.FromArgb(CType(CType(212, Byte), Integer), CType(CType(208, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.dgPrinters.Location = New System.Drawing.Point(230, 441)
        Me.dgPrinters.MultiSelect = False
        Me.dgPrinters.Name = "dgPrinters"
        Me.dgPrinters.RowHeadersVisible = False
        Me.dgPrinters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgPrinters.ShowCellErrors = False
        Me.dgPrinters.ShowEditingIcon = False
        Me.dgPrinters.ShowRowErrors = False
        Me.dgPrinters.Size = New System.Drawing.Size(660, 118)
        Me.dgPrinters.TabIndex = 2
        Me.dgPrinters.TabStop = False
        Me.dgPrinters.Type = Telbebex.Controls.MIDataGridView.DataGridViewType.NormalWindow
        '
        'clnPrinterName
        '
        Me.clnPrinterName.DataPropertyName = "Path"
        Me.clnPrinterName.FillWeight = 250.0!
        Me.clnPrinterName.HeaderText = "Принтер"
        Me.clnPrinterName.Name = "clnPrinterName"
        Me.clnPrinterName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clnPrinterName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'clnCopies
        '
        Me.clnCopies.DataPropertyName = "Copies"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle6.Format = "N0"
        DataGridViewCellStyle6.NullValue = Nothing
        Me.clnCopies.DefaultCellStyle = DataGridViewCellStyle6
        Me.clnCopies.HeaderText = "Брой копия"
        Me.clnCopies.Name = "clnCopies"
        '
        'lblToOutputDevice
        '
        Me.lblToOutputDevice.AutoSize = True
        Me.lblToOutputDevice.Location = New System.Drawing.Point(227, 421)
        Me.lblToOutputDevice.Name = "lblToOutputDevice"
        Me.lblToOutputDevice.Size = New System.Drawing.Size(89, 13)
        Me.lblToOutputDevice.TabIndex = 26
        Me.lblToOutputDevice.Text = "Към устройство"
        '
        'PrintController
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(989, 571)
        Me.Controls.Add(Me.lblToOutputDevice)
        Me.Controls.Add(Me.dgPrinters)
        Me.Controls.Add(Me.dgDocuments)
        Me.Controls.Add(Me.lblDocuments)
        Me.Controls.Add(Me.lblOperations)
        Me.Controls.Add(Me.dgOperations)
        Me.Controls.Add(Me.btnPreview)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.btnDefault)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Culture = Telbebex.Resources.MILocalizableForm.SupportedCultures.bg
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrintController"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Диспечер на печата"
        Telbebex.Resources.Dictionary.ApplyResources(Me)
        CType(Me.dgOperations, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgDocuments, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgPrinters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnDefault As Telbebex.Controls.MIButton
    Friend WithEvents btnSave As Telbebex.Controls.MIButton
    Friend WithEvents btnApply As Telbebex.Controls.MIButton
    Friend WithEvents btnCancel As Telbebex.Controls.MIButton
    Friend WithEvents btnPrint As Telbebex.Controls.MIButton
    Friend WithEvents btnPreview As Telbebex.Controls.MIButton
    Friend WithEvents dgOperations As Telbebex.Controls.MIDataGridView
    Friend WithEvents lblOperations As Telbebex.Controls.MILabel
    Friend WithEvents lblDocuments As Telbebex.Controls.MILabel
    Friend WithEvents dgDocuments As Telbebex.Controls.MIDataGridView
    Friend WithEvents dgPrinters As Telbebex.Controls.MIDataGridView
    Friend WithEvents lblToOutputDevice As Telbebex.Controls.MILabel
    Friend WithEvents clnEntryID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnOperationName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnKey As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnVisible As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnDocumentName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnAction As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clnUserName As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clnDocument_Id As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnFilePath As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnTypeInv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnEntryIDInv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnUserID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clnAvailable As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clnNoFilters As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents clnPrinterName As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clnCopies As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
