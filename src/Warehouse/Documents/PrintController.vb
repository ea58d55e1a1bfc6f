' Edits which documents are printed for each warehouse operation, on which printers, and how many
' copies each gets. On load the form builds a PrintCenter and loads its configuration dataset.
' Three binding sources are chained master-detail: operations, then their documents, then each
' document's printers, each feeding one grid. Grid edits and the document selection dialog change
' the PrintCenter's data, and the Enabled state of btnApply serves as the unsaved-changes flag
' that Closing checks. suppressEvents mutes the grid handlers while defaults are rebound, and
' loadedFlag stops value changes made during binding from marking the form dirty.
Imports System.ComponentModel
Imports Telbebex.Controls
Imports Telbebex.Common
Imports Telbebex.Data
Imports Telbebex.Resources
Imports Telbebex.Setup

Namespace Warehouse.Documents
''' <summary>
''' Предоставя интерфейс за конфигурация на документите
''' </summary>
Partial Public Class PrintController
    Inherits MIForm

    ''' <summary>
    ''' Stays False until Load has finished without error. dataGrids_CellValueChanged ignores
    ''' changes until then, so filling the grids during binding does not enable Apply.
    ''' </summary>
    Private loadedFlag As Boolean
    ''' <summary>
    ''' Created only in Load; every handler that uses it relies on Load having reached that point.
    ''' </summary>
    Private printCenter As Global.Telbebex.PrintCenter
    Private m_config As Configuration
    Private m_dbApp As Database
    ''' <summary>
    ''' Root of the binding chain, bound to the "Entry" table. sourceDocuments and sourcePrinters
    ''' take their rows from it through dataset relations.
    ''' </summary>
    Private sourceOperations As New MIBindingSource
    Private WithEvents sourceDocuments As New MIBindingSource
    Private sourcePrinters As New MIBindingSource
    ''' <summary>
    ''' Set only by btnRestore_Click while it rebinds. Every grid event handler checks it first, so
    ''' handlers do not act on half-rebound rows.
    ''' </summary>
    Private suppressEvents As Boolean

    ''' <summary>
    ''' Създава нов екземпляр на "Диспечер на печата".
    ''' </summary>
    ''' <param name="dbApp">Обект Database.</param>
    ''' <param name="config">Обект Configuration.</param>
    Sub New(ByVal dbApp As Database, ByVal config As Configuration)
        ' Инициализация на съставни компоненти.
        InitializeComponent()
        ' The constructor only stores its dependencies. Loading is deferred to the Load event, so
        ' nothing is read until the form is shown.
        m_dbApp = dbApp
        m_config = config
        loadedFlag = False
    End Sub

    ''' <summary>
    ''' Order matters here: controls are localized, then the PrintCenter is loaded and checked for
    ''' missing documents and printers, then the grids are bound. The saved layout is restored next,
    ''' and the headers are set last. On any exception the error is reported and loadedFlag stays
    ''' False, so later cell value edits do not enable Apply.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            CommonModule.Busy(True)
            LocalizeControlsByLanguage()
            CommonModule.SetHelpKeyword(Me, Dictionary.GetResource("strHelpPrintController"))
            printCenter = New Global.Telbebex.PrintCenter(m_dbApp, m_config)
            printCenter.Load()
            printCenter.CheckForMissingDocuments()
            printCenter.CheckForMissingPrinters()
            ' The child DataMember values name relations in the dataset, not tables. Moving the
            ' current operation therefore refilters the documents, and moving the current document
            ' refilters the printers.
            sourceOperations.DataSource = printCenter.ConfigurationDataSet
            sourceOperations.DataMember = "Entry"
            sourceDocuments.DataSource = sourceOperations
            sourceDocuments.DataMember = "Entry_Document"
            sourcePrinters.DataSource = sourceDocuments
            sourcePrinters.DataMember = "Document_Printer"

            ' The combo columns store the row ID in the cell and show Name. Users come from
            ' ActiveUsersTable, actions from PossibleActions and printers from
            ' InstalledPrintersTable.
            CType(dgDocuments.Columns("clnUserName"), DataGridViewComboBoxColumn).DataSource = _
                    printCenter.ActiveUsersTable
            CType(dgDocuments.Columns("clnUserName"), DataGridViewComboBoxColumn).DisplayMember _
                    = "Name"
            CType(dgDocuments.Columns("clnUserName"), DataGridViewComboBoxColumn).ValueMember _
                     = "ID"

            CType(dgDocuments.Columns("clnAction"), DataGridViewComboBoxColumn).DataSource = _
                    printCenter.PossibleActions
            CType(dgDocuments.Columns("clnAction"), DataGridViewComboBoxColumn).DisplayMember _
                    = "Name"
            CType(dgDocuments.Columns("clnAction"), DataGridViewComboBoxColumn).ValueMember _
                     = "ID"

            CType(dgPrinters.Columns("clnPrinterName"), DataGridViewComboBoxColumn).DataSource = _
                    printCenter.InstalledPrintersTable
            CType(dgPrinters.Columns("clnPrinterName"), DataGridViewComboBoxColumn).DisplayMember _
                    = "Name"
            CType(dgPrinters.Columns("clnPrinterName"), DataGridViewComboBoxColumn).ValueMember _
                     = "ID"
            dgOperations.DataSource = sourceOperations
            dgDocuments.DataSource = sourceDocuments
            dgPrinters.DataSource = sourcePrinters

            ' Disabled means no unsaved changes. Closing and btnSave_Click depend on this meaning.
            btnApply.Enabled = False

            ' Reads back the form state that PrintCenterForm_Closing writes under the same file
            ' name.
            Serialization.Restore("PrintCenterForm.dat", _
                                  New Object() {Me})

            SetResources()
            ' Set only after every step above has succeeded.
            loadedFlag = True
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenterForm.frmMain_Load()", "")
        Finally
            ' In Finally so the busy indicator is cleared even when loading fails.
            CommonModule.Busy(False)
        End Try
    End Sub

    ''' <summary>
    ''' The shortcuts call the click handlers directly, bypassing button state. F2 saves even while
    ''' Apply is disabled, F3 runs the restore-defaults handler bound to btnDefault, and Enter saves
    ''' and closes.
    ''' </summary>
    Private Sub PrintCenterForm_KeyDown(ByVal sender As Object, _
                 ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.F2
                btnApply_Click(sender, e)
            Case Keys.F3
                btnRestore_Click(sender, e)
            Case Keys.Enter
                btnSave_Click(sender, e)
            Case Keys.Escape
                ' Closing prompts and stores the layout; the form closes unless it is cancelled.
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Проверка за незапазени промени.
    ''' </summary>
    ''' <param name="sender">Изпращач на съобщението.</param>
    ''' <param name="e">Параметър, указващ дали затварянето на прозореца е предотвратено.</param>
    Private Sub PrintCenterForm_Closing(ByVal sender As Object, _
                ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Apply enabled means unsaved changes. Any answer other than No, Yes included, cancels the
        ' close; only No closes and discards the changes.
        If btnApply.Enabled Then
            Dim response As [MIMessageBox].DialogResult
            response = [MIMessageBox]. _
                    Show(Dictionary.GetResource("strLoseSettings"), _
                         Dictionary.GetResource("strWarning"), _
                         [MIMessageBox].MIMessageBoxButtons.YesNoCancel, _
                         [MIMessageBox].MIMessageBoxIcon.Exclamation)
            If response <> [MIMessageBox].DialogResult.No Then
                e.Cancel = True
            End If
        End If
        ' Runs on every close attempt, including one that was just cancelled.
        Serialization.Save("PrintCenterForm.dat", New Object() {Me})
    End Sub

    ''' <summary>
    ''' Обработва полученото събитие от бутон, с което се отваря форма за избор на документ.
    ''' </summary>
    ''' <param name="sender">Изпращач на събитието.</param>
    ''' <param name="e">Съдържа информация за събитието.</param>
    Private Sub dgDocuments_KeyDown(ByVal sender As Object, _
                                    ByVal e As KeyEventArgs) Handles dgDocuments.KeyDown
        If Not suppressEvents Then
            ' F4 reuses the double-click path on the current cell; without one it does nothing.
            If e.KeyData = Keys.F4 AndAlso dgDocuments.CurrentCell IsNot Nothing Then
                dgDocuments_CellDoubleClick(sender, _
                    New DataGridViewCellEventArgs(dgDocuments.CurrentCell.ColumnIndex, _
                                                  dgDocuments.CurrentCell.RowIndex))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Иницира форма за избор на документ при двойно кликане.
    ''' </summary>
    ''' <param name="sender">Обект представляващ подписващия се.</param>
    ''' <param name="e">Обект с данни за събитието.</param>
    Private Sub dgDocuments_CellDoubleClick(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) _
                Handles dgDocuments.CellDoubleClick
        ' A RowIndex of -1 is the header row and is ignored. A row with no clnType value, or the
        ' grid's new row, starts adding a document; any other row edits the document it shows.
        If Not suppressEvents AndAlso e.RowIndex > -1 Then

            Dim form As New DocumentSelectionForm(m_config)
            Dim currentDocumentDetails As Global.Telbebex.PrintCenter.DocumentDetails

            ' A fresh DocumentDetails is the dialog's starting point when adding. In the edit
            ' branch it is replaced by the stored details.
            currentDocumentDetails = New Global.Telbebex.PrintCenter.DocumentDetails()
            CommonModule.Busy(True)

            'Определя дали структурата да бъде разширена
            If dgDocuments.Rows(e.RowIndex).Cells("clnType").Value Is DBNull.Value OrElse dgDocuments.Rows(e.RowIndex).IsNewRow Then
                'Разширяване
                form.SelectedDocument = currentDocumentDetails
                ' The new document is attached to the operation selected in dgOperations, so a
                ' selected operation row is required. ClearEmptyRow then drops document rows that
                ' still have no file path.
                If form.ShowDialog = DialogResult.OK Then
                    printCenter.AddDocument(form.SelectedDocument, _
                                            CInt(dgOperations.SelectedRows(0).Cells("clnEntryID") _
                                                    .Value))
                    ClearEmptyRow()
                End If
            Else
                'Промяна
                currentDocumentDetails = printCenter.GetCurrentDocumentDetails( _
                                         CInt(dgDocuments.Rows(e.RowIndex).Cells("clnDocument_Id") _
                                                    .Value))
                ' The row's current action is read before the dialog opens and passed to
                ' EditDocument along with the edited details.
                Dim mode As Integer = CInt(dgDocuments.Rows(e.RowIndex).Cells("clnAction").Value)
                form.SelectedDocument = currentDocumentDetails
                If form.ShowDialog = DialogResult.OK Then
                    printCenter.EditDocument(form.SelectedDocument, mode)
                End If
            End If
            CommonModule.Busy(False)
            ' Apply is enabled whether the dialog returned OK or was cancelled.
            btnApply.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Flags documents whose clnAvailable is false. The tooltip goes on the clnDocumentName cell,
    ''' but the column of the cell being formatted is not checked. As a result, every non-null cell
    ''' in that row is drawn in red.
    ''' </summary>
    Private Sub dgDocuments_CellFormatting(ByVal sender As System.Object, _
            ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) _
                Handles dgDocuments.CellFormatting
        If Not suppressEvents AndAlso dgDocuments.Columns.Contains("clnAvailable") _
            AndAlso e.RowIndex > -1 AndAlso e.Value IsNot DBNull.Value Then
            If Not CBool(dgDocuments.Rows(e.RowIndex).Cells("clnAvailable").Value) _
                AndAlso dgDocuments.Rows(e.RowIndex).Cells("clnDocumentName").Value IsNot Nothing Then

                dgDocuments.Rows(e.RowIndex).Cells("clnDocumentName").ToolTipText = _
                    Dictionary.GetResource("strNotAvalableDocument")
                e.CellStyle.ForeColor = Color.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the clnCopies editing control gets the digit filter. The DirectCast assumes that column
    ''' edits through a TextBox.
    ''' </summary>
    Private Sub dgPrinters_EditingControlShowing(ByVal sender As Object, _
                                                 ByVal e As DataGridViewEditingControlShowingEventArgs) _
            Handles dgPrinters.EditingControlShowing
        If Not suppressEvents AndAlso (dgPrinters.CurrentCell.ColumnIndex = _
                    dgPrinters.Columns("clnCopies").Index) AndAlso Not e.Control Is Nothing Then
            Dim txtBox As TextBox = DirectCast(e.Control, TextBox)
            AddHandler txtBox.KeyPress, AddressOf TextBox_KeyPress
            AddHandler txtBox.TextChanged, AddressOf TextBox_TextChanges
        End If
    End Sub

    ''' <summary>
    ''' Swallows every key except digits and Backspace. Typing "a" is discarded, while "3" is
    ''' accepted.
    ''' </summary>
    Private Sub TextBox_KeyPress(ByVal sender As Object, _
                                 ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not Char.IsDigit(e.KeyChar) And Not e.KeyChar = ControlChars.Back Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' An empty or blank copies field is reset to "1". For example, deleting "2" with Backspace
    ''' leaves "1", so the cell never holds an empty value.
    ''' </summary>
    Private Sub TextBox_TextChanges(ByVal sender As Object, ByVal e As EventArgs)
        If DirectCast(sender, TextBox).Text.Trim = String.Empty Then
            CType(sender, TextBox).Text = "1"
        End If
    End Sub

    ''' <summary>
    ''' Handles selection in both the documents and operations grids. The printer grid is usable
    ''' only when the selected document row has a type, that is, a real document. If no operation is
    ''' selected, btnPreview keeps its previous state.
    ''' </summary>
    Private Sub dgDocuments_SelectionChanged(ByVal sender As Object, _
                                             ByVal e As EventArgs) Handles dgDocuments.SelectionChanged, dgOperations.SelectionChanged
        If Not suppressEvents Then
            'Проверка дали е избран документ за докладване и ако е направи използваем
            'диспечера за принтер
            If dgDocuments.SelectedRows.Count > 0 AndAlso _
               dgDocuments.SelectedRows(0).Cells("clnType").Value IsNot DBNull.Value Then
                dgPrinters.Enabled = True
            Else
                dgPrinters.Enabled = False
            End If

            'настройка за бутонът за предварителен преглед на документ
            If dgOperations.SelectedRows.Count > 0 Then
                Dim key As String = _
                        CStr(dgOperations.SelectedRows(0).Cells("clnKey").Value)
                ' Preview is offered for every operation key except the three that
                ' IsSourceStandart excludes.
                btnPreview.Enabled = IsSourceStandart(key)
            End If
        End If
    End Sub

    Private Sub dataGrids_CellValueChanged(ByVal sender As Object, _
                      ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) _
               Handles dgDocuments.CellValueChanged, dgPrinters.CellValueChanged
        ' Before load completes, and during a restore, value changes are not treated as user
        ' edits.
        If Not suppressEvents AndAlso loadedFlag Then
            btnApply.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Copies stay read-only until the row has a printer. The check runs only when the current cell
    ''' moves, so choosing a printer unlocks copies once the user moves to another cell.
    ''' </summary>
    Private Sub dgPrinters_CurrentCellChanged(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles dgPrinters.CurrentCellChanged
        If Not suppressEvents AndAlso dgPrinters.CurrentCell IsNot Nothing Then
            If dgPrinters.Rows(dgPrinters.CurrentCell.RowIndex) _
                    .Cells(dgPrinters.Columns("clnPrinterName").Index).Value Is Nothing OrElse _
                String.IsNullOrEmpty _
                    (dgPrinters.Rows(dgPrinters.CurrentCell.RowIndex) _
                    .Cells(dgPrinters.Columns("clnPrinterName").Index).Value.ToString) Then
                dgPrinters.Rows(dgPrinters.CurrentCell.RowIndex) _
                        .Cells(dgPrinters.Columns("clnCopies").Index).ReadOnly = True
            Else
                dgPrinters.Rows(dgPrinters.CurrentCell.RowIndex) _
                        .Cells(dgPrinters.Columns("clnCopies").Index).ReadOnly = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same rule for documents: action and user stay locked until the row has a document name,
    ''' and the check is re-evaluated when the current cell moves.
    ''' </summary>
    Private Sub dgDocuments_CurrentCellChanged(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles dgDocuments.CurrentCellChanged
        If Not suppressEvents AndAlso dgDocuments.CurrentCell IsNot Nothing Then
            If dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                    .Cells(dgDocuments.Columns("clnDocumentName").Index).Value Is Nothing OrElse _
                String.IsNullOrEmpty _
                    (dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                    .Cells(dgDocuments.Columns("clnDocumentName").Index).Value.ToString) Then
                dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                        .Cells(dgDocuments.Columns("clnAction").Index).ReadOnly = True
                dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                        .Cells(dgDocuments.Columns("clnUserName").Index).ReadOnly = True
            Else
                dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                        .Cells(dgDocuments.Columns("clnAction").Index).ReadOnly = False
                dgDocuments.Rows(dgDocuments.CurrentCell.RowIndex) _
                        .Cells(dgDocuments.Columns("clnUserName").Index).ReadOnly = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Записване на конфигурацията.
    ''' </summary>
    ''' <param name="sender">Обект представляващ подписващия се.</param>
    ''' <param name="e">Обект с данни за събитието.</param>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Apply is disabled before Close, so Closing sees no unsaved changes and does not prompt.
        printCenter.Save()
        btnApply.Enabled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Затваря формата без да записва настройките на Центъра за печат.
    ''' </summary>
    ''' <param name="sender">Обект представляващ подписващия се.</param>
    ''' <param name="e">Обект с данни за събитието.</param>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Nothing is saved here. If Apply is enabled, Closing asks whether to discard the changes.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Иницира печат за дадената операцията от диспечера.
    ''' </summary>
    ''' <param name="sender">Обект представляващ подписващия се.</param>
    ''' <param name="e">Обект с данни за събитието.</param>
    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Prints using the entry ID of the selected operation, which requires a selected row in
        ' dgOperations.
        printCenter.Print(CInt(dgOperations.SelectedRows(0).Cells("clnEntryID").Value))
    End Sub

    ''' <summary>
    ''' Отваря предварителен преглед на избраният документ.
    ''' </summary>
    ''' <param name="sender">Обект, представляващ подписващия се.</param>
    ''' <param name="e">Обект с данни за събитието.</param>
    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreview.Click
        ' Runs only for a real document row. The file path comes from clnFilePath and the element
        ' type from clnTypeInv, cast to TExternalElementType.
        If dgDocuments.SelectedRows.Count > 0 AndAlso _
           dgDocuments.SelectedRows(0).Cells("clnType").Value IsNot Nothing AndAlso _
           dgDocuments.SelectedRows(0).Cells("clnType").Value IsNot DBNull.Value Then
            printCenter.Preview(CStr(dgDocuments.SelectedRows(0).Cells("clnFilePath").Value), _
                                CType(dgDocuments.SelectedRows(0).Cells("clnTypeInv").Value, Global.Telbebex.PrintCenter.TExternalElementType))
        End If
    End Sub

    ''' <summary>
    ''' Запазва настройките на диспечера за печат.
    ''' </summary>
    ''' <param name="sender">Изпращач на съобщението.</param>
    ''' <param name="e">Параметри на събитието.</param>
    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ' Same save as btnSave_Click, but the form stays open.
        printCenter.Save()
        btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' Възстановява настройките по подразбиране.
    ''' </summary>
    ''' <param name="sender">Изпращач на съобщението.</param>
    ''' <param name="e">Параметри на събитието.</param>
    Private Sub btnRestore_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles btnDefault.Click
        ' The sequence is: mute the handlers, suspend all three sources, reload the defaults,
        ' rebind the chain, resume, then reset. Grid events fired along the way are ignored
        ' because suppressEvents is True until the end.
        suppressEvents = True
        sourceOperations.SuspendBinding()
        sourceDocuments.SuspendBinding()
        sourcePrinters.SuspendBinding()

        printCenter.RestoreDefaultConfig()
        ' The chain is set again exactly as in Load, so the sources point at the dataset the
        ' PrintCenter holds after the restore.
        sourceOperations.DataSource = printCenter.ConfigurationDataSet
        sourceOperations.DataMember = "Entry"
        sourceDocuments.DataSource = sourceOperations
        sourceDocuments.DataMember = "Entry_Document"
        sourcePrinters.DataSource = sourceDocuments
        sourcePrinters.DataMember = "Document_Printer"

        sourceOperations.ResumeBinding()
        sourceDocuments.ResumeBinding()
        sourcePrinters.ResumeBinding()

        ' Passing True signals a metadata change, so the grids re-read both columns and rows.
        sourceOperations.ResetBindings(True)
        sourceDocuments.ResetBindings(True)
        sourcePrinters.ResetBindings(True)

        ' The defaults are only in memory until Apply or Save, so the form is marked dirty.
        btnApply.Enabled = True
        suppressEvents = False
    End Sub

    ''' <summary>
    ''' Header texts come from the dictionary. Load calls this after restoring the saved form state,
    ''' so the headers are always set by this method.
    ''' </summary>
    Private Sub SetResources()
        dgDocuments.Columns("clnDocumentName").HeaderText = Dictionary.GetResource("strDocument")
        dgDocuments.Columns("clnType").HeaderText = Dictionary.GetResource("strType")
        dgDocuments.Columns("clnAction").HeaderText = Dictionary.GetResource("strMode")
        dgDocuments.Columns("clnUserName").HeaderText = Dictionary.GetResource("strSortUser")
        dgPrinters.Columns("clnPrinterName").HeaderText = Dictionary.GetResource("strPrinter")
        dgPrinters.Columns("clnCopies").HeaderText = Dictionary.GetResource("strNumberOfCopies")
    End Sub

    ''' <summary>
    ''' Sizes and places the six buttons by language. Every case keeps the same vertical steps of 27
    ''' pixels, from 12 down to 147, and only width and X change. For example, Turkish buttons are
    ''' 90 wide at X 902, ending at 992, and the form is widened to 1010. The default buttons are 75
    ''' wide at 902, ending at 977.
    ''' </summary>
    Private Sub LocalizeControlsByLanguage()
        Select Case m_config.Language
            Case CommonModule.TLanguage.cnDutch
                btnSave.Width = 80
                btnCancel.Width = 80
                btnApply.Width = 80
                btnDefault.Width = 80
                btnPreview.Width = 80
                btnPrint.Width = 80

                btnSave.Location = New Point(900, 12)
                btnCancel.Location = New Point(900, 39)
                btnApply.Location = New Point(900, 66)
                btnDefault.Location = New Point(900, 93)
                btnPreview.Location = New Point(900, 120)
                btnPrint.Location = New Point(900, 147)

            Case CommonModule.TLanguage.lgGreek
                btnSave.Width = 83
                btnCancel.Width = 83
                btnApply.Width = 83
                btnDefault.Width = 83
                btnPreview.Width = 83
                btnPrint.Width = 83

                btnSave.Location = New Point(898, 12)
                btnCancel.Location = New Point(898, 39)
                btnApply.Location = New Point(898, 66)
                btnDefault.Location = New Point(898, 93)
                btnPreview.Location = New Point(898, 120)
                btnPrint.Location = New Point(898, 147)

            Case CommonModule.TLanguage.lgTurkish
                Me.Width = 1010
                btnSave.Width = 90
                btnCancel.Width = 90
                btnApply.Width = 90
                btnDefault.Width = 90
                btnPreview.Width = 90
                btnPrint.Width = 90

                btnSave.Location = New Point(902, 12)
                btnCancel.Location = New Point(902, 39)
                btnApply.Location = New Point(902, 66)
                btnDefault.Location = New Point(902, 93)
                btnPreview.Location = New Point(902, 120)
                btnPrint.Location = New Point(902, 147)

            Case Else
                btnSave.Width = 75
                btnCancel.Width = 75
                btnApply.Width = 75
                btnDefault.Width = 75
                btnPreview.Width = 75
                btnPrint.Width = 75

                btnSave.Location = New Point(902, 12)
                btnCancel.Location = New Point(902, 39)
                btnApply.Location = New Point(902, 66)
                btnDefault.Location = New Point(902, 93)
                btnPreview.Location = New Point(902, 120)
                btnPrint.Location = New Point(902, 147)
        End Select

    End Sub

    ''' <summary>
    ''' Starts True, so any key not listed, including Nothing, counts as standard. Only "Payment",
    ''' "AdvancePayment" and "ChangePrices" return False.
    ''' </summary>
    Private Function IsSourceStandart(ByVal key As String) As Boolean
        IsSourceStandart = True
        Select Case key
            Case "Payment", "AdvancePayment", "ChangePrices"
                IsSourceStandart = False
        End Select
    End Function

    ''' <summary>
    ''' Изчиства съдържанието на празните документи от диспечера.
    ''' </summary>
    Private Sub ClearEmptyRow()
        ' Walks backwards, so removing a row does not skip the one after it.
        For i As Integer = dgDocuments.Rows.Count - 1 To 0 Step -1
            ' The grid's new-row placeholder is skipped, because the grid does not allow it to be
            ' removed. Only real rows with a DBNull file path are dropped.
            Dim row As DataGridViewRow = dgDocuments.Rows(i)
            If Not row.IsNewRow AndAlso _
               row.Cells("clnFilePath").Value Is DBNull.Value Then
                dgDocuments.Rows.Remove(row)
            End If
        Next
    End Sub

End Class
End Namespace
