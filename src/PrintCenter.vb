' Prints, previews and emails the documents configured for each program entry point, and edits
' that configuration. A per-country XML file holds Document rows (file, type, entry, user, action)
' and the Printer rows linked to them. Load passes that file through Conversion, adds the embedded
' entry-point table and, in setup mode, display-only columns; ClearConfigDataSet strips these
' again before SaveAs writes the file. Print(entryKey) resolves the key to an entry ID and builds
' the email fields, then Print(entryID) selects the rows for that entry and user and hands each
' one to PrintDocument, which dispatches by element type and action. All of these calls share the
' m_printAndSendEmail mode: once an email-only send finishes it becomes Print, and the guards in
' this class treat that value as a signal to stop.
Imports Telbebex.Common
Imports Telbebex.Setup
Imports Telbebex.Controls
Imports Telbebex.Data
Imports Telbebex.Resources
Imports Telbebex.ExcelDocument
Imports Telbebex.Documents.PrintCenter
Imports Telbebex.Warehouse.Documents.PrintCenter
Imports System.IO

''' <summary>
''' Holds one configuration dataset and one source dataset for its whole lifetime. The two
''' constructors prepare it either for editing the configuration or for printing with real data.
''' </summary>
Public Class PrintCenter
    Implements IDisposable

#Region "Enums"
    ''' <summary>
    ''' Kinds of document that a Document row's Type column can hold, stored as a number
    ''' (CrystalDocument is 0). The print, preview and naming dispatchers here handle only the first
    ''' four; UsersReport and DirectDBLGridReport reach their exception branches.
    ''' </summary>
    Public Enum TExternalElementType
        CrystalDocument
        ExcelDocument
        ExternalApplication
        UserReportsDocument
        UsersReport
        DirectDBLGridReport
    End Enum

    ''' <summary>
    ''' How the first printable document of an entry is output. Original prints once with IsOriginal
    ''' 1 and Copy once with IsOriginal 0; the other two print the original and then one or two
    ''' copies.
    ''' </summary>
    Public Enum TDocumentCopies
        Original
        Copy
        OriginalAndCopy
        OriginalAndTwoCopies
    End Enum

    ''' <summary>
    ''' Values stored in a Document row's Action column. None is -1, so Print is 0, Preview 1 and
    ''' Choose 2. ActiveDocuments counts only 0 and 1 as output, and a Choose row opens the
    ''' selection dialog in Print(entryID).
    ''' </summary>
    Public Enum TDocumentAction
        None = -1
        Print
        Preview
        Choose
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Fields describing one configured document. AddDocument and EditDocument read Path,
    ''' DocumentType, NoFilters and, for edits, ID. GetDocumentName reads Name and VisualStyle from
    ''' cache entries of this type.
    ''' </summary>
    Public Structure DocumentDetails
        Public ID As Integer
        Public Name As String
        Public Path As String
        Public Description As String
        Public [Group] As String
        Public DocumentType As TExternalElementType
        Public Country As String
        Public VisualStyle As TDocStyles
        Public UserLevel As Integer
        Public DatabaseType As CommonModule.DatabaseType
        Public Author As String
        Public NoFilters As Boolean
    End Structure
#End Region

#Region "Constants"
    ''' <summary>
    ''' Prefix of the per-country configuration file name that ConfigFileName builds.
    ''' </summary>
    Private Const _configFileName As String = "PrintCenterConfig"
#End Region

#Region "Fields"
    ''' <summary>
    ''' Print-center configuration: Document, Printer, Entry and Properties tables, plus the
    ''' Entry_Document relation once customized. It starts with no tables; only Load or
    ''' RestoreDefaultConfig fill it.
    ''' </summary>
    Private m_dsConfig As DataSet
    ''' <summary>
    ''' Data the reports are bound to. In setup mode it is sample data from DummySourceStream. In
    ''' print mode it is the caller's dataset, and an IsOriginal column is written into its
    ''' Configuration table before each output.
    ''' </summary>
    Private m_dsSource As DataSet
    Private m_config As Configuration
    Private m_dbApp As Database
    Private m_usersTable As DataTable
    Private m_printersTable As DataTable
    Private m_possibleActions As DataTable
    ''' <summary>
    ''' True only for the constructor that takes a source dataset. When False,
    ''' CustomizeConfigDataSet adds the DocumentName, DocumentType, Available and NoFilters columns
    ''' that the setup screens use.
    ''' </summary>
    Private m_printMode As Boolean
    ''' <summary>
    ''' Controls how many outputs the first printable Document row of an entry produces; both
    ''' constructors set it to Original.
    ''' </summary>
    Private m_documentCopies As TDocumentCopies
    ''' <summary>
    ''' Name lookup used by GetDocumentName. It is Nothing in print mode, where loading never
    ''' reaches GetDocumentName because the display columns are skipped.
    ''' </summary>
    Private m_cache As DocumentDetailsCache
    ''' <summary>
    ''' Entry whose documents are being output. GetOperationAcct and SetEmailProperties use it to
    ''' choose the number column, the attachment name and the subject.
    ''' </summary>
    Private m_entryID As Integer
    ''' <summary>
    ''' Email mode for the current run. After a send, EmailHasBeenSent moves PrintAndEmail to No and
    ''' Email to Print. The value Print makes Print, the document loop and the Crystal and Excel
    ''' helpers return without output.
    ''' </summary>
    Private m_printAndSendEmail As PrintAndSendEmail = PrintAndSendEmail.No
    ''' <summary>
    ''' Whether the Zambian tax document being output was an original. SetDocTypeTextZambia captures
    ''' it, and it is written back to IsOriginal after the output.
    ''' </summary>
    Private m_isOriginalTaxDocument As Boolean
    ''' <summary>
    ''' Set by SetDocTypeTextZambia when a Zambian Crystal file name contains Invoice, Debit or
    ''' Credit. Nothing in this class sets it back to False.
    ''' </summary>
    Private m_isTaxDocument As Boolean
    ''' <summary>
    ''' NoFilters flag of the Document row that Print(entryID) is handling, passed on to user report
    ''' previews. It keeps its last value when the Document table has no NoFilters column.
    ''' </summary>
    Private m_NoFilters As Boolean
#End Region

#Region "Properties"
    Public Property ConfigurationDataSet() As DataSet
        Get
            Return m_dsConfig
        End Get
        Set(value As DataSet)
            m_dsConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the data the reports are bound to; the previous dataset is not disposed. Dispose
    ''' later disposes whichever dataset is current.
    ''' </summary>
    Public WriteOnly Property SourceDataSet() As DataSet
        Set(value As DataSet)
            m_dsSource = value
        End Set
    End Property

    Public ReadOnly Property ActiveUsersTable() As DataTable
        Get
            Return m_usersTable
        End Get
    End Property

    Public ReadOnly Property PossibleActions() As DataTable
        Get
            Return m_possibleActions
        End Get
    End Property

    Public ReadOnly Property InstalledPrintersTable() As DataTable
        Get
            Return m_printersTable
        End Get
    End Property

    ''' <summary>
    ''' Per-country file in the application data folder: prefix, country abbreviation and .xml, so
    ''' an abbreviation of BG yields PrintCenterConfigBG.xml. It reads m_config, so it works only
    ''' between construction and Dispose.
    ''' </summary>
    Public ReadOnly Property ConfigFileName() As String
        Get
            Dim fileName As String = Path.Combine(GetApplicationDataPath(), _configFileName + m_config.ActiveCountryAbbreviation + ".xml")
            Return fileName
        End Get
    End Property

    ''' <summary>
    ''' Embedded default configuration for the active country. When the assembly has no resource
    ''' named after the abbreviation, BG.xml is used instead, and Nothing is returned if that is
    ''' missing too. Each call opens a new stream.
    ''' </summary>
    Public ReadOnly Property DefaultConfigStream() As Stream
        Get
            Dim resourceStream As Stream = Nothing
            resourceStream = Me.GetType().Assembly.GetManifestResourceStream(m_config.ActiveCountryAbbreviation + ".xml")
            If resourceStream Is Nothing Then
                resourceStream = Me.GetType().Assembly.GetManifestResourceStream("BG.xml")
            End If
            Return resourceStream
        End Get
    End Property

    ''' <summary>
    ''' Embedded sample source data for setup mode. USA, Brasil and Colombia get DummySourceUS.xml;
    ''' every other country gets DummySource.xml.
    ''' </summary>
    Public ReadOnly Property DummySourceStream() As Stream
        Get
            Dim resourceStream As Stream = Nothing
            Select Case m_config.Country
                Case TCountry.USA, TCountry.Brasil, TCountry.Colombia
                    resourceStream = Me.GetType().Assembly.GetManifestResourceStream("DummySourceUS.xml")
                Case Else
                    resourceStream = Me.GetType().Assembly.GetManifestResourceStream("DummySource.xml")
            End Select
            Return resourceStream
        End Get
    End Property

    ''' <summary>
    ''' Read by Print(entryID) and GetDocumentStreamCollection for the first output document of an
    ''' entry; every later document is output once.
    ''' </summary>
    Public Property DocumentCopies() As TDocumentCopies
        Get
            Return m_documentCopies
        End Get
        Set(value As TDocumentCopies)
            m_documentCopies = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Setup mode: loads sample source data and fills the users, actions and printers lookup tables
    ''' for the editor. The configuration is not loaded here, so m_dsConfig has no tables until Load
    ''' or RestoreDefaultConfig runs.
    ''' </summary>
    Public Sub New(ByVal dbApp As Database, ByVal currentConfig As Configuration)
        m_printMode = False
        m_dsConfig = New DataSet
        m_dsSource = New DataSet
        m_cache = New DocumentDetailsCache
        m_config = currentConfig
        m_dbApp = dbApp
        ' DummySourceStream reads m_config, so this line must come after the assignment above.
        m_dsSource.ReadXml(Me.DummySourceStream)
        FillActiveUsersTable()
        FillPossibleActions()
        FillInstalledPrintersTable()
        m_documentCopies = TDocumentCopies.Original
    End Sub

    ''' <summary>
    ''' Print mode: binds to the caller's source data and loads the configuration at once. The
    ''' lookup tables are not filled, so ActiveUsersTable, PossibleActions and
    ''' InstalledPrintersTable stay Nothing on this path.
    ''' </summary>
    Public Sub New(ByVal sourceDataSet As DataSet, ByVal dbApp As Database, ByVal currentConfig As Configuration)
        m_printMode = True
        m_dsConfig = New DataSet
        m_dsSource = sourceDataSet
        m_cache = Nothing
        m_dbApp = dbApp
        m_config = currentConfig
        ' Load runs after m_printMode is True and m_config is set. That lets
        ' CustomizeConfigDataSet skip the setup-only columns and lets ConfigFileName be built.
        Load()
        m_documentCopies = TDocumentCopies.Original

        'Fix For Bug #97210
        If m_dsSource.Tables.Contains("partner") AndAlso m_dsSource.Tables("partner").Columns.Contains("Email") AndAlso m_dsSource.Tables("partner").Rows.Count > 0 Then
            ' The Email value from the partner table's first row becomes the default recipient.
            ' SetEmailProperties and the email dialog fall back to it.
            EmailTo = m_dsSource.Tables("partner").Rows(0)("Email").ToString
        End If
    End Sub
#Region " IDisposable Support "
    ' To detect redundant calls
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Standard dispose pattern. With disposing True, the lookup tables and both datasets are
    ''' disposed, including a source dataset the caller passed in. References are cleared either
    ''' way, and a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If m_usersTable IsNot Nothing Then m_usersTable.Dispose()
                If m_printersTable IsNot Nothing Then m_printersTable.Dispose()
                If m_possibleActions IsNot Nothing Then m_possibleActions.Dispose()
                If m_dsConfig IsNot Nothing Then m_dsConfig.Dispose()
                If m_dsSource IsNot Nothing Then m_dsSource.Dispose()
            End If
            If m_dsConfig IsNot Nothing Then
                m_dsConfig = Nothing
            End If
            If m_dsSource IsNot Nothing Then
                m_dsSource = Nothing
            End If
            If m_dbApp IsNot Nothing Then
                m_dbApp = Nothing
            End If
            If m_config IsNot Nothing Then
                m_config = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Advances an email mode after a send. PrintAndEmail becomes No, so later outputs only print;
    ''' Email becomes Print, which the guards treat as finished. Other values are left unchanged.
    ''' </summary>
    Public Shared Sub EmailHasBeenSent(ByRef printAndSendEmail As PrintAndSendEmail)
        If printAndSendEmail = PrintAndSendEmail.PrintAndEmail Then
            printAndSendEmail = PrintAndSendEmail.No
        ElseIf printAndSendEmail = PrintAndSendEmail.Email Then
            printAndSendEmail = PrintAndSendEmail.Print
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved configuration when the file exists; otherwise Nothing is handed to
    ''' Conversion. Conversion's ConfigDataset result replaces m_dsConfig before the entry table and
    ''' extra columns are added.
    ''' </summary>
    Public Sub Load()
        If Not File.Exists(ConfigFileName) Then
            m_dsConfig = Nothing
        Else
            LoadFrom(ConfigFileName)
        End If

        Dim conv As New Conversion(m_dsConfig, m_config)
        conv.Convert()
        m_dsConfig = conv.ConfigDataset
        CustomizeConfigDataSet()
        ' Or does not short-circuit, so the user check always runs and resets stale user IDs even
        ' when the conversion already forces a save.
        If conv.Changed Or ContainsInvalidUsers() Then
            Save()
        End If
        conv.Dispose()
    End Sub

    ''' <summary>
    ''' Every Document row whose UserID names a user no longer in the Users table is reassigned to
    ''' 0, meaning all users; the return value tells Load to save. One database query runs for each
    ''' row with a non-zero user.
    ''' </summary>
    Private Function ContainsInvalidUsers() As Boolean
        Dim found As Boolean = False
        Dim userID As Integer = 0

        For Each row As DataRow In m_dsConfig.Tables("Document").Rows
            userID = CInt(row("UserID"))
            If userID <> 0 AndAlso Not DoesUserExist(userID) Then
                row("UserID") = 0
                found = True
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Counts matching Users rows through a parameterized query; any count above zero means the
    ''' user exists.
    ''' </summary>
    Private Function DoesUserExist(ByVal userID As Integer) As Boolean
        Dim result As Boolean = False
        If CInt(m_dbApp.ExecuteScalar("SELECT COUNT(1) FROM Users WHERE ID = ?", userID)) > 0 Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes to the per-country file, going through ClearConfigDataSet so that setup-only data
    ''' does not reach the disk.
    ''' </summary>
    Public Sub Save()
        SaveAs(ConfigFileName)
    End Sub

    ''' <summary>
    ''' Merges the XML into the current dataset. A missing path leaves the dataset unchanged and
    ''' raises no error.
    ''' </summary>
    Public Sub LoadFrom(ByVal filePath As String)
        If File.Exists(filePath) Then
            m_dsConfig.ReadXml(filePath)
        End If
    End Sub

    Public Sub SaveAs(ByVal filePath As String)
        ClearConfigDataSet.WriteXml(filePath)
    End Sub

    ''' <summary>
    ''' Replaces the configuration with the embedded default and reapplies the entry table and extra
    ''' columns. Nothing is written until Save is called.
    ''' </summary>
    Public Sub RestoreDefaultConfig()
        m_dsConfig = New DataSet
        m_dsConfig.ReadXml(Me.DefaultConfigStream)
        CustomizeConfigDataSet()
    End Sub

    ''' <summary>
    ''' Entry point by key. It resolves the key to an entry ID (-1 when unknown, which matches no
    ''' Document rows), prepares the email fields for that entry, and then prints.
    ''' </summary>
    Public Sub Print(ByVal entryKey As String, Optional ByVal sendEmailMode As PrintAndSendEmail = PrintAndSendEmail.No)
        ' A finished email-only run leaves the mode at Print, so any further call on this instance
        ' returns here.
        If m_printAndSendEmail = PrintAndSendEmail.Print Then Return
        m_printAndSendEmail = sendEmailMode
        m_entryID = Me.GetEntryID(entryKey)

        ' This call must come before printing: it creates EmailProperties.Attachments(0), which
        ' the Excel helpers read.
        SetEmailProperties()

        Print(m_entryID)
    End Sub

    ''' <summary>
    ''' Handles every Document row of the entry for user 0 (all users) or the active user. A Choose
    ''' row (Action = 2) opens a dialog that may replace the list. Nothing prints unless a row is
    ''' Print or Preview. msgError is set when any PrintDocument call fails; one warning follows if
    ''' it is set.
    ''' </summary>
    Public Sub Print(ByVal entryID As Integer)
        Dim msgError As Boolean = False

        Try
            Me.m_entryID = entryID
            If m_dsSource IsNot Nothing Then
                Dim viewAllowedDocuments As New DataView(Me.m_dsConfig.Tables("Document"))
                ' Keeps both the rows for all users (UserID 0) and the rows for the active user,
                ' so one entry can produce output from each.
                viewAllowedDocuments.RowFilter = "EntryID = " & entryID & " AND (UserID = 0 OR UserID = " & m_config.ActiveUserID & ")"
                Dim allowedDocuments As DataTable = viewAllowedDocuments.ToTable
                viewAllowedDocuments.Dispose()

                Dim viewChooseDocumentsFilter As New DataView(allowedDocuments)
                viewChooseDocumentsFilter.RowFilter = "Action = " & CInt(TDocumentAction.Choose)
                ' When any row is Choose (2), the dialog receives the whole list, and its
                ' DocumentsTable, possibly changed, replaces that list.
                If viewChooseDocumentsFilter.Count > 0 Then
                    Dim chooseForm As New ChooseDocumentForm With {.DocumentsTable = allowedDocuments, .EntryID = entryID}
                    chooseForm.ShowDialog()
                    allowedDocuments = chooseForm.DocumentsTable
                    chooseForm.Dispose()
                End If
                viewChooseDocumentsFilter.Dispose()

                ' Output starts only if some row has action Print or Preview. Choose rows that
                ' remain still reach PrintDocument, but its Select Case has no branch for them, so
                ' they produce nothing.
                If allowedDocuments.Rows.Count > 0 AndAlso ActiveDocuments(allowedDocuments) Then
                    Dim viewInstalledAllowedPrinters As New DataView(m_dsConfig.Tables("Printer"))
                    Dim isDocumentPrinting As Boolean = False

                    For I As Integer = 0 To allowedDocuments.Rows.Count - 1
                        ' Stops once an email-only send has finished during an earlier row.
                        If m_printAndSendEmail = PrintAndSendEmail.Print Then
                            Exit For
                        End If
                        Dim elementType As TExternalElementType = CType(allowedDocuments.Rows(I)("Type"), TExternalElementType)
                        Dim filePath As String = FullPath(CStr(allowedDocuments.Rows(I)("FilePath")), elementType)
                        Dim documentAction As TDocumentAction = CType(allowedDocuments.Rows(I)("Action"), TDocumentAction)
                        ' Document_Id links a Document row to its Printer rows. ToTable later
                        ' gives PrintDocument a detached copy, so its default-printer substitution
                        ' leaves the configuration untouched.
                        viewInstalledAllowedPrinters.RowFilter = "Document_Id = " & CStr(allowedDocuments.Rows(I)("Document_Id"))
                        ' Each row starts as an original, so every document after the first is
                        ' output once with IsOriginal 1.
                        SetSourceDataSetIsOriginalValue(True)
                        If documentAction <> TDocumentAction.None Then
                            ' Only setup mode guarantees the NoFilters column; without it, the
                            ' previous row's value is kept.
                            If allowedDocuments.Columns.Contains("NoFilters") Then
                                m_NoFilters = Not IsDBNull(allowedDocuments.Rows(I)("NoFilters")) AndAlso CBool(allowedDocuments.Rows(I)("NoFilters"))
                            End If
                            If Not isDocumentPrinting Then
                                ' The first row whose action is not None applies DocumentCopies.
                                ' With OriginalAndTwoCopies, PrintDocument runs three times, with
                                ' IsOriginal 1, then 0, then 0. PrintDocument is evaluated before
                                ' the Or, so a failed earlier copy does not stop the later ones.
                                Select Case m_documentCopies
                                    Case TDocumentCopies.Original
                                        ' 1. print original
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                        SetSourceDataSetIsOriginalValue(False)
                                    Case TDocumentCopies.Copy
                                        ' 1. print copy
                                        SetSourceDataSetIsOriginalValue(False)
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                    Case TDocumentCopies.OriginalAndCopy
                                        ' 1. print original
                                        ' 2. print copy
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                        SetSourceDataSetIsOriginalValue(False)
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                    Case TDocumentCopies.OriginalAndTwoCopies
                                        ' 1. print original
                                        ' 2. print copy
                                        ' 3. print copy
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                        SetSourceDataSetIsOriginalValue(False)
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                        msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                                End Select
                                isDocumentPrinting = True
                            Else
                                ' Later documents print once, as originals, because of the reset
                                ' above.
                                msgError = PrintDocument(filePath, elementType, documentAction, viewInstalledAllowedPrinters.ToTable) Or msgError
                            End If
                        End If
                    Next
                    viewInstalledAllowedPrinters.Dispose()
                End If
            End If
        Catch ex As Exception
            ' Any unexpected failure is reported here and also triggers the summary warning below.
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.PrintCenter.Print(" & entryID & ")", "")
            msgError = True
        End Try

        Try
            If msgError Then
                MIMessageBox.Show(Dictionary.GetResource("strErrorPrintingDocument"), Dictionary.GetResource("strAttention"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.PrintCenter.Print(" & entryID & ")", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the Crystal report outputs for an entry as streams instead of printing them. Rows of
    ''' other types are skipped and no printers are involved. Choose rows are rendered like any
    ''' other action because no dialog is shown. The Collection is 1-based, follows the row order
    ''' and keeps the copies of the first Crystal row together.
    ''' </summary>
    Public Function GetDocumentStreamCollection(ByVal entryKey As String) As Collection
        Dim streamCollection As New Collection
        Dim entryID As Integer = Me.GetEntryID(entryKey)

        Dim isDocumentPrinting As Boolean = False
        Dim viewAllowedDocuments As New DataView(Me.m_dsConfig.Tables("Document"))
        viewAllowedDocuments.RowFilter = "EntryID = " & entryID & " AND (UserID = 0 OR UserID = " & m_config.ActiveUserID & ")"
        Dim allowedDocuments As DataTable = viewAllowedDocuments.ToTable
        viewAllowedDocuments.Dispose()

        For I As Integer = 0 To allowedDocuments.Rows.Count - 1
            Dim elementType As Integer = CInt(allowedDocuments.Rows(I)("Type"))
            Dim filePath As String = FullPath(CStr(allowedDocuments.Rows(I)("FilePath")), CType(elementType, TExternalElementType))
            Dim documentAction As TDocumentAction = CType(allowedDocuments.Rows(I)("Action"), TDocumentAction)

            ' isDocumentPrinting is set only inside this branch, so the copies rule applies to the
            ' first Crystal row with an action, even if rows of other types come before it.
            If elementType = TExternalElementType.CrystalDocument Then
                If documentAction <> TDocumentAction.None Then
                    SetSourceDataSetIsOriginalValue(True)
                    If Not isDocumentPrinting Then
                        Select Case m_documentCopies
                            Case TDocumentCopies.Original
                                ' 1. add original
                                Dim crystalDocument As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocument.ToStream)
                                If crystalDocument IsNot Nothing Then crystalDocument.Dispose()
                                SetSourceDataSetIsOriginalValue(False)
                            Case TDocumentCopies.Copy
                                ' 1. add copy
                                SetSourceDataSetIsOriginalValue(False)
                                Dim crystalDocument As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocument.ToStream)
                                If crystalDocument IsNot Nothing Then crystalDocument.Dispose()
                            Case TDocumentCopies.OriginalAndCopy
                                ' 1. add original
                                ' 2. add copy
                                Dim crystalDocument As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocument.ToStream)
                                If crystalDocument IsNot Nothing Then crystalDocument.Dispose()
                                SetSourceDataSetIsOriginalValue(False)
                                Dim crystalDocumentCopy As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocumentCopy.ToStream)
                                If crystalDocumentCopy IsNot Nothing Then crystalDocumentCopy.Dispose()
                            Case TDocumentCopies.OriginalAndTwoCopies
                                ' 1. add original
                                ' 2. add copy
                                ' 3. add copy
                                Dim crystalDocument As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocument.ToStream)
                                If crystalDocument IsNot Nothing Then crystalDocument.Dispose()
                                SetSourceDataSetIsOriginalValue(False)
                                ' Both copy streams come from one document object built after
                                ' IsOriginal was set to 0, so OriginalAndTwoCopies yields three
                                ' streams marked 1, 0 and 0.
                                Dim crystalDocumentCopy As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                                streamCollection.Add(crystalDocumentCopy.ToStream)
                                streamCollection.Add(crystalDocumentCopy.ToStream)
                                If crystalDocumentCopy IsNot Nothing Then crystalDocumentCopy.Dispose()
                        End Select
                        isDocumentPrinting = True
                    Else
                        Dim crystalDocument As New CrystalReportsDocument(filePath, Me.m_dsSource, Me.m_config)
                        streamCollection.Add(crystalDocument.ToStream)
                        If crystalDocument IsNot Nothing Then crystalDocument.Dispose()
                    End If
                End If
            End If
        Next
        Return streamCollection
    End Function

    ''' <summary>
    ''' Single preview from the setup screens, bound to m_dsSource. The path is resolved with
    ''' FullPath and must exist. A missing file or an unsupported type is reported and shown as an
    ''' unavailable-document message instead of being thrown.
    ''' </summary>
    Public Sub Preview(ByVal documentFilePath As String, ByVal type As TExternalElementType)
        Try
            Dim filePath As String = FullPath(documentFilePath, type)

            If File.Exists(filePath) Then
                Select Case type
                    Case TExternalElementType.CrystalDocument
                        PreviewCrystalDocument(filePath)
                    Case TExternalElementType.ExcelDocument
                        PrintPreviewExcelDocument(filePath)
                    Case TExternalElementType.ExternalApplication
                        ' External applications have no preview here; they print one copy to the
                        ' default printer.
                        Dim externalApp As New ExternalApplication(filePath, m_dsSource)
                        externalApp.Print(GetDefaultPrinter, 1)
                        Return
                    Case TExternalElementType.UserReportsDocument
                        PreviewUserReportsDocument(filePath)
                    Case Else
                        Throw New Exception("Unhandled document type.")
                End Select
            Else
                Throw New Exception("Document " & documentFilePath & " can't be found.")
            End If

        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.PrintCenter()", "")
            MIMessageBox.Show(Dictionary.GetResource("strNotAvalableDocument"), Dictionary.GetResource("strAttention"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a default DocumentDetails (ID 0, Path Nothing) when no row has the ID. The row must
    ''' have a NoFilters column, which setup mode adds when it is missing.
    ''' </summary>
    Public Function GetCurrentDocumentDetails(ByVal documentID As Integer) As DocumentDetails
        Dim details As New DocumentDetails
        Dim dvDocument As New DataView(m_dsConfig.Tables("Document"))
        dvDocument.RowFilter = "Document_Id = " & documentID
        If dvDocument.Count > 0 Then
            details.ID = documentID
            details.Path = CStr(dvDocument(0).Row("FilePath"))
            details.DocumentType = CType(dvDocument(0).Row("Type"), TExternalElementType)
            details.NoFilters = Not IsDBNull(dvDocument(0).Row("NoFilters")) AndAlso CBool(dvDocument(0).Row("NoFilters"))
        End If
        dvDocument.Dispose()
        Return details
    End Function

    ''' <summary>
    ''' Returns three lines (caption, type, description) for Excel, Crystal and external-application
    ''' files; other types get an empty string. The path is used as given, not resolved through
    ''' FullPath.
    ''' </summary>
    Public Function GetDocumentToolTipDescription(ByVal filePath As String, ByVal type As TExternalElementType) As String
        Dim toolTipText As String = String.Empty
        Select Case type
            Case TExternalElementType.ExcelDocument
                Dim excelDocumentDetails As ExcelDocumentsDetails = ExcelDocument.GetExcelDocumentDetails(filePath, DocumentTypeStruct.All)
                toolTipText = excelDocumentDetails.Caption & vbCrLf & excelDocumentDetails.Type & vbCrLf & excelDocumentDetails.Description
            Case TExternalElementType.CrystalDocument
                Dim crystalDocument As New CrystalReportsDocument(filePath)
                Dim crystalDocumentDetails As CrystalReportsDocument.CrystalDocumentsDetails = crystalDocument.GetCrystalDocumentDetails
                toolTipText = crystalDocumentDetails.Caption & vbCrLf & crystalDocumentDetails.Type & vbCrLf & crystalDocumentDetails.Description
                crystalDocument.Dispose()
            Case TExternalElementType.ExternalApplication
                Dim externalApp As New ExternalApplication(filePath)
                Dim externalExeDetails As ExternalApplication.ExternalExeDetails = externalApp.GetExternalExeDetails
                toolTipText = externalExeDetails.Caption & vbCrLf & externalExeDetails.Type & vbCrLf & externalExeDetails.Description
        End Select
        Return toolTipText
    End Function

    ''' <summary>
    ''' Adds a document for all users with action Preview and one Printer row that points at the
    ''' default printer ("0") with one copy. Type is stored as the enum's number, for example "0"
    ''' for a Crystal report, while Path keeps the name relative to the type's folder.
    ''' </summary>
    Public Sub AddDocument(ByVal details As DocumentDetails, ByVal entryID As Integer)
        Dim documentFullPath As String = FullPath(details.Path, details.DocumentType)

        Dim documentRow As DataRow = m_dsConfig.Tables("Document").NewRow
        documentRow("FilePath") = details.Path
        documentRow("DocumentName") = GetDocumentName(documentFullPath, details.DocumentType)
        documentRow("Type") = CStr(details.DocumentType)
        documentRow("DocumentType") = GetDocumentType(details.DocumentType)
        documentRow("EntryID") = entryID
        documentRow("UserID") = 0
        documentRow("Action") = CInt(TDocumentAction.Preview)
        documentRow("Available") = True
        documentRow("NoFilters") = details.NoFilters
        m_dsConfig.Tables("Document").Rows.Add(documentRow)

        Dim printRow As DataRow = m_dsConfig.Tables("Printer").NewRow
        ' Takes Document_Id from the last Document row, which relies on the row added just above
        ' being last and already carrying its Document_Id.
        printRow("Document_Id") = m_dsConfig.Tables("Document").Rows(m_dsConfig.Tables("Document").Rows.Count - 1)("Document_Id")
        printRow("Path") = "0"
        printRow("Copies") = 1
        m_dsConfig.Tables("Printer").Rows.Add(printRow)
    End Sub

    ''' <summary>
    ''' Updates an existing row in place. EntryID, UserID and the linked Printer rows are left
    ''' alone, and Action comes from previousAction, not from details.
    ''' </summary>
    Public Sub EditDocument(ByVal details As DocumentDetails, ByVal previousAction As Integer)
        Dim documentFullPath As String = FullPath(details.Path, details.DocumentType)
        ' Find searches the Document table's primary key, so details.ID must match an existing
        ' Document_Id. Otherwise Find returns Nothing and the next line fails.
        Dim documentRow As DataRow = m_dsConfig.Tables("Document").Rows.Find(details.ID)

        documentRow("FilePath") = details.Path
        documentRow("DocumentName") = GetDocumentName(documentFullPath, details.DocumentType)
        documentRow("Type") = CStr(details.DocumentType)
        documentRow("DocumentType") = GetDocumentType(details.DocumentType)
        documentRow("Action") = previousAction
        documentRow("Available") = True
        documentRow("NoFilters") = details.NoFilters
    End Sub

    ''' <summary>
    ''' Redirects every Printer row whose printer is no longer installed to the default printer
    ''' ("0"). One warning covers all of them, and the change is kept only if Save is called later.
    ''' </summary>
    Public Sub CheckForMissingPrinters()
        Dim missingPrinters As Boolean = False
        For Each row As DataRow In m_dsConfig.Tables("Printer").Rows
            If Not IsPrinterActive(CStr(row("Path"))) Then
                row("Path") = "0"
                missingPrinters = True
            End If
        Next
        If missingPrinters Then
            MIMessageBox.Show(Dictionary.GetResource("strMissingPrintersRedirection"), Dictionary.GetResource("strWarning"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' The warning shows once when any Document row is not available. Needs the Available column
    ''' from setup mode.
    ''' </summary>
    Public Sub CheckForMissingDocuments()
        Dim missingDocuments As Boolean = False
        For Each row As DataRow In m_dsConfig.Tables("Document").Rows
            If Not CBool(row("Available")) Then
                missingDocuments = True
                Exit For
            End If
        Next
        If missingDocuments Then
            MIMessageBox.Show(Dictionary.GetResource("strMissingDocuments"), Dictionary.GetResource("strWarning"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
        End If
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Returns True when an output failed. A document with no Printer rows is skipped and False is
    ''' returned. Print sends the document to every listed printer with its copy count; Preview
    ''' opens one preview that receives the whole printer list.
    ''' </summary>
    Private Function PrintDocument(ByVal documentFilePath As String, ByVal elementType As TExternalElementType, ByVal documentAction As TDocumentAction, ByVal printersTable As DataTable) As Boolean
        Dim msgError As Boolean = False
        If printersTable.Rows.Count > 0 Then
            Select Case documentAction
                Case TDocumentAction.None
                    Return False
                Case TDocumentAction.Print
                    For I As Integer = 0 To printersTable.Rows.Count - 1
                        Dim printerPath As String = CStr(printersTable.Rows(I)("Path"))
                        Dim copiesNumber As Integer = CInt(printersTable.Rows(I)("Copies"))
                        ' Path "0" stands for the system default printer, which is resolved at
                        ' print time.
                        If printerPath = "0" Then
                            printerPath = Me.GetDefaultPrinter()
                        End If
                        ' Rows with zero or negative copies are skipped, so a printer can stay
                        ' listed without printing.
                        If copiesNumber > 0 Then
                            Try
                                PrintDocumentAnyType(documentFilePath, elementType, printerPath, copiesNumber)
                            Catch ex As Exception
                                msgError = True
                                ErrorReport.ShowError(ex, "Telbebex.Documents.PrintCenter.PrintDocument()", "")
                            End Try
                        End If
                    Next
                Case TDocumentAction.Preview
                    ' temp printer change
                    Try
                        ' The table is a detached copy, so replacing "0" with the default
                        ' printer's name changes only what the preview receives.
                        For Each drTempPrinter As DataRow In printersTable.Rows
                            If CStr(drTempPrinter("Path")) = "0" Then
                                drTempPrinter("Path") = Me.GetDefaultPrinter()
                            End If
                        Next
                        PrintPreviewDocumentAnyType(documentFilePath, elementType, printersTable)
                    Catch ex As Exception
                        msgError = True
                        ErrorReport.ShowError(ex, "Telbebex.Documents.PrintCenter.PrintDocument()", "")
                    End Try
            End Select
        End If
        Return msgError
    End Function

    ''' <summary>
    ''' Writes the flag into row 0 of the source's Configuration table as an Integer:
    ''' Math.Abs(CInt(True)) is Math.Abs(-1) = 1, and False gives 0. The table and column are
    ''' created when missing; a first row is added only when the column had to be added.
    ''' </summary>
    Private Sub SetSourceDataSetIsOriginalValue(ByVal value As Boolean)
        If Not m_dsSource.Tables.Contains("Configuration") Then
            m_dsSource.Tables.Add("Configuration")
        End If
        If m_dsSource.Tables("Configuration").Columns.Contains("IsOriginal") Then
            m_dsSource.Tables("Configuration").Columns("IsOriginal").ReadOnly = False
            ' ReadOnly is cleared so the write below succeeds even if the column was marked
            ' read-only.
            m_dsSource.Tables("Configuration").Rows(0)("IsOriginal") = Math.Abs(CInt(value))
        Else
            m_dsSource.Tables("Configuration").Columns.Add(New DataColumn("IsOriginal", GetType(Integer)))
            If m_dsSource.Tables("Configuration").Rows.Count < 1 Then
                m_dsSource.Tables("Configuration").Rows.Add(m_dsSource.Tables("Configuration").NewRow)
            End If
            m_dsSource.Tables("Configuration").Rows(0)("IsOriginal") = Math.Abs(CInt(value))
        End If
    End Sub

    ''' <summary>
    ''' Sends one document to one printer according to its type. A thrown exception propagates to
    ''' PrintDocument, which records and reports it.
    ''' </summary>
    Private Sub PrintDocumentAnyType(ByVal filePath As String, ByVal elementType As TExternalElementType, ByVal printerPath As String, ByVal copiesNumber As Integer)
        Select Case elementType
            Case TExternalElementType.CrystalDocument
                PrintCrystalDocuments(filePath, printerPath, copiesNumber)
            Case TExternalElementType.ExcelDocument
                PrintExcelDocuments(filePath, printerPath, copiesNumber)
            Case TExternalElementType.ExternalApplication
                Dim externalApp As New ExternalApplication(filePath, Me.m_dsSource)
                externalApp.Print(printerPath, copiesNumber)
            Case TExternalElementType.UserReportsDocument
                PrintUserReportsDocument(filePath, printerPath, copiesNumber)
            Case Else
                Throw New Exception("Unknown document type.")
        End Select
    End Sub

    Private Sub PrintPreviewDocumentAnyType(ByVal documentFilePath As String, ByVal elementType As TExternalElementType, ByVal printTable As DataTable)
        Select Case elementType
            Case TExternalElementType.CrystalDocument
                PrintPreviewCrystalDocument(documentFilePath, printTable)
            Case TExternalElementType.ExcelDocument
                PrintPreviewExcelDocument(documentFilePath, printTable)
            ' In preview, external applications ignore the printer list and print one copy to the
            ' default printer.
            Case TExternalElementType.ExternalApplication
                Dim externalApp As New ExternalApplication(documentFilePath, Me.m_dsSource)
                externalApp.Print(GetDefaultPrinter, 1)
            Case TExternalElementType.UserReportsDocument
                PrintPreviewUserReportsDocument(documentFilePath, printTable)
            Case Else
                Throw New Exception("Unhandled document type.")
        End Select
    End Sub

    ''' <summary>
    ''' The first row, "0", stands for all users and matches UserID 0 in Document rows; IDs are kept
    ''' as strings for binding. Without a database the table stays Nothing. Read errors are
    ''' reported, not thrown, and the rows read so far remain.
    ''' </summary>
    Private Sub FillActiveUsersTable()
        Dim usersReader As IDataReader = Nothing
        Try
            If Me.m_dbApp IsNot Nothing Then
                Me.m_usersTable = New DataTable("ActiveUsers")
                Me.m_usersTable.Columns.Add(New DataColumn("ID", GetType(String)))
                Me.m_usersTable.Columns.Add(New DataColumn("Name", GetType(String)))
                Me.m_usersTable.Rows.Add("0", Dictionary.GetResource("strAll"))

                usersReader = Me.m_dbApp.ExecuteReader("SELECT ID,Name FROM users")
                While usersReader.Read
                    Me.m_usersTable.Rows.Add(CStr(usersReader("ID")), CStr(usersReader("Name")))
                End While
            End If
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.FillActiveUsersTable()", "")
        Finally
            If usersReader IsNot Nothing Then
                usersReader.Close()
                usersReader.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' IDs are the action numbers as strings ("-1", "1", "0", "2"), which match the Action column
    ''' values. They are listed in the order None, Preview, Print, Choose.
    ''' </summary>
    Private Sub FillPossibleActions()
        Me.m_possibleActions = New DataTable("PossibleActions")
        Me.m_possibleActions.Columns.Add(New DataColumn("ID", GetType(String)))
        Me.m_possibleActions.Columns.Add(New DataColumn("Name", GetType(String)))

        Me.m_possibleActions.Rows.Add(CStr(TDocumentAction.None), Dictionary.GetResource("strNoPrint"))
        Me.m_possibleActions.Rows.Add(CStr(TDocumentAction.Preview), Dictionary.GetResource("btnPreview.Text"))
        Me.m_possibleActions.Rows.Add(CStr(TDocumentAction.Print), Dictionary.GetResource("strAutoPrint"))
        Me.m_possibleActions.Rows.Add(CStr(TDocumentAction.Choose), Dictionary.GetResource("strUsersChoise"))
    End Sub

    ''' <summary>
    ''' Row "0" is the default-printer choice and matches Path "0" in Printer rows. Installed
    ''' printers use their name as both ID and text.
    ''' </summary>
    Private Sub FillInstalledPrintersTable()
        Me.m_printersTable = New DataTable("InstalledPrinters")
        Me.m_printersTable.Columns.Add(New DataColumn("ID", GetType(String)))
        Me.m_printersTable.Columns.Add(New DataColumn("Name", GetType(String)))

        Me.m_printersTable.Rows.Add("0", Dictionary.GetResource("mnuDefault.Text"))
        For Each printerName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            Me.m_printersTable.Rows.Add(printerName, printerName)
        Next
    End Sub

    ''' <summary>
    ''' Loads the embedded entry points, keeps the visible ones and applies country rules. Kenya
    ''' hides Proform and InputControl, Bulgaria keeps both, and every other country hides
    ''' InputControl. Names are resource keys and are replaced by their translations.
    ''' </summary>
    Private Function ReadEntryPointTable() As DataTable
        Dim entryPoints As DataTable = Nothing
        Dim resourceStream As Stream = Me.GetType().Assembly.GetManifestResourceStream("EntryPoints.xml")

        Dim entryDataset As New DataSet
        Dim rowFilter As String = "Visible = True"
        entryDataset.ReadXml(resourceStream)
        If m_config.Country = TCountry.Kenya Then
            rowFilter = rowFilter & " AND Key <> 'Proform' AND Key <> 'InputControl'"
        ElseIf m_config.Country <> TCountry.Bulgaria Then
            rowFilter = rowFilter & " AND Key <> 'InputControl'"
        End If
        Dim viewVisibleEntries As New DataView(entryDataset.Tables("Entry"))
        viewVisibleEntries.RowFilter = rowFilter
        entryPoints = viewVisibleEntries.ToTable
        viewVisibleEntries.Dispose()

        entryDataset.Clear()
        entryDataset.Dispose()
        resourceStream.Close()
        resourceStream.Dispose()

        For Each rowEntry As DataRow In entryPoints.Rows
            rowEntry("Name") = Dictionary.GetResource(rowEntry("Name").ToString)
        Next

        ' Accepting the changes keeps the translated rows in the unchanged state, so the
        ' translations are not treated as edits.
        entryPoints.AcceptChanges()
        Return entryPoints
    End Function

    ''' <summary>
    ''' Adds the entry table and the Entry_Document relation and stamps the assembly version into
    ''' Properties. In setup mode it also fills the display columns and the Available flag of each
    ''' Document row. Errors are reported, and the dataset may then be only partly customized.
    ''' </summary>
    Private Sub CustomizeConfigDataSet()
        Try
            Dim tableEntry As DataTable = ReadEntryPointTable()
            ' ClearConfigDataSet removes this table before saving, so it is rebuilt from resources
            ' on every load.
            Me.m_dsConfig.Tables.Add(tableEntry)

            If Not m_printMode Then
                Me.m_dsConfig.Tables("Document").Columns.Add(New DataColumn("DocumentName", GetType(String)))
                Me.m_dsConfig.Tables("Document").Columns.Add(New DataColumn("DocumentType", GetType(String)))
                Me.m_dsConfig.Tables("Document").Columns.Add(New DataColumn("Available", GetType(Boolean)))
                ' Unlike the other three columns, NoFilters is saved, so an older file may lack
                ' it; when added here it defaults to False.
                If Not m_dsConfig.Tables("Document").Columns.Contains("NoFilters") Then
                    Me.m_dsConfig.Tables("Document").Columns.Add(New DataColumn("NoFilters", GetType(Boolean)) With {.DefaultValue = False})
                End If
                Dim fullFilePath As String = String.Empty
                For Each rowDocument As DataRow In Me.m_dsConfig.Tables("Document").Rows
                    fullFilePath = Me.FullPath(CStr(rowDocument("FilePath")), CType(rowDocument("Type"), TExternalElementType))
                    ' Available records whether the resolved file exists; CheckForMissingDocuments
                    ' reads it.
                    If File.Exists(fullFilePath) Then
                        rowDocument("Available") = True
                    Else
                        rowDocument("Available") = False
                    End If
                    rowDocument("DocumentName") = GetDocumentName(fullFilePath, CType(rowDocument("Type"), TExternalElementType))
                    rowDocument("DocumentType") = GetDocumentType(CType(rowDocument("Type"), TExternalElementType))

                    Busy(True)
                Next
            End If

            ' Printer rows added without a copy count print once.
            Me.m_dsConfig.Tables("Printer").Columns("Copies").DefaultValue = 1

            ' The relation is created without constraints, so Document rows whose EntryID matches
            ' no visible entry, such as a hidden one, stay in place.
            Me.m_dsConfig.Relations.Add(New DataRelation("Entry_Document", Me.m_dsConfig.Tables("Entry").Columns("ID"), Me.m_dsConfig.Tables("Document").Columns("EntryID"), False))
            If Me.m_dsConfig.Tables.Contains("Properties") Then
                Me.m_dsConfig.Tables("Properties").Rows(0)("Version") = Conversion.AssemblyVersion
            Else
                Dim tableProperties As New DataTable("Properties")
                tableProperties.Columns.Add(New DataColumn("Version", GetType(String)))
                Dim rowProperty As DataRow = tableProperties.NewRow
                rowProperty("Version") = Conversion.AssemblyVersion
                tableProperties.Rows.Add(rowProperty)

                Me.m_dsConfig.Tables.Add(tableProperties)
            End If
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.CustomizeConfigDataSet()", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy without the relation, the Entry table and the DocumentName, DocumentType and
    ''' Available columns, all of which CustomizeConfigDataSet rebuilds on load. NoFilters and
    ''' Properties stay in the copy. m_dsConfig itself keeps everything.
    ''' </summary>
    Private Function ClearConfigDataSet() As DataSet
        Dim configCopy As DataSet = Me.m_dsConfig.Copy
        With configCopy
            If .Relations.Contains("Entry_Document") Then
                .Relations.Remove("Entry_Document")
            End If
            If .Tables.Contains("Entry") Then
                .Tables.Remove("Entry")
            End If
            If .Tables("Document").Columns.Contains("DocumentName") Then
                .Tables("Document").Columns.Remove("DocumentName")
            End If
            If .Tables("Document").Columns.Contains("DocumentType") Then
                .Tables("Document").Columns.Remove("DocumentType")
            End If
            If .Tables("Document").Columns.Contains("Available") Then
                .Tables("Document").Columns.Remove("Available")
            End If
        End With
        Return configCopy
    End Function

    ''' <summary>
    ''' Returns a document's display name, or the path unchanged when the file is missing. Crystal,
    ''' Excel and user report files are looked up in the cache by file name, and the full path is
    ''' shown when the cache has no name. External applications use their caption. A name starting
    ''' with str is translated as a resource key, and a known visual style appends its label, for
    ''' example "(" + strDocStyle02 text + ")" for ForestGreen.
    ''' </summary>
    Private Function GetDocumentName(ByVal filePath As String, ByVal elementType As TExternalElementType) As String
        Dim fileName As String = filePath
        Dim visualStyle As TDocStyles = Nothing
        If File.Exists(fileName) Then
            Dim docDetails As DocumentDetails
            Select Case elementType
                Case TExternalElementType.CrystalDocument,
                        TExternalElementType.ExcelDocument,
                        TExternalElementType.UserReportsDocument
                    Dim shortFileName As String = Path.GetFileName(filePath)
                    ' The lookup uses only the file name, so files with the same name in different
                    ' folders share one cache entry.
                    docDetails = m_cache.DocumentDetails(shortFileName)
                    If docDetails.Name IsNot Nothing AndAlso Not docDetails.Name = String.Empty Then
                        fileName = docDetails.Name
                        visualStyle = docDetails.VisualStyle
                    Else
                        fileName = filePath
                    End If
                Case TExternalElementType.ExternalApplication
                    Dim externalApp As New ExternalApplication(fileName)
                    fileName = externalApp.GetExternalExeDetails.Caption
                Case Else
                    Throw New Exception("Unknown document type.")
            End Select

            If fileName.StartsWith("str") Then
                fileName = Dictionary.GetResource(fileName)
            End If
            Select Case visualStyle
                Case TDocStyles.DesertYellow
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle01") & ")"
                Case TDocStyles.ForestGreen
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle02") & ")"
                Case TDocStyles.VolcanoRed
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle03") & ")"
                Case TDocStyles.TurquoiseBlue
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle04") & ")"
                Case TDocStyles.NeutralGray
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle05") & ")"
                Case TDocStyles.Logo
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle06") & ")"
                Case TDocStyles.Matrix
                    fileName = fileName & " (" & Dictionary.GetResource("strDocStyle07") & ")"
                Case TDocStyles.Special
                    fileName = fileName & " (" & Dictionary.GetResource("strSpecial") & ")"
            End Select
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Shared; maps a type to its translated category label and throws for UsersReport and
    ''' DirectDBLGridReport.
    ''' </summary>
    Shared Function GetDocumentType(ByVal type As TExternalElementType) As String
        Dim documentTypeName As String = String.Empty
        Select Case type
            Case TExternalElementType.CrystalDocument
                documentTypeName = Dictionary.GetResource("strStandartDocument")
            Case TExternalElementType.ExcelDocument
                documentTypeName = Dictionary.GetResource("strExcelDocument")
            Case TExternalElementType.ExternalApplication
                documentTypeName = Dictionary.GetResource("strExternalApplication")
            Case TExternalElementType.UserReportsDocument
                documentTypeName = Dictionary.GetResource("tabUsersDocuments.Text")
            Case Else
                Throw New Exception("Unknown document type.")
        End Select
        Return documentTypeName
    End Function

    ''' <summary>
    ''' A new PrinterSettings starts on the system default printer, so its name is the default
    ''' printer's name.
    ''' </summary>
    Friend Function GetDefaultPrinter() As String
        Dim defaultPrinterSettings As New System.Drawing.Printing.PrinterSettings
        Return defaultPrinterSettings.PrinterName
    End Function

    ''' <summary>
    ''' Looks the key up in the embedded entry points, hidden ones included, and returns -1 when the
    ''' key is absent. The key is placed inside single quotes in the filter.
    ''' </summary>
    Private Function GetEntryID(ByVal key As String) As Integer
        Dim entryID As Integer = -1
        Dim resourceStream As Stream = Me.GetType().Assembly.GetManifestResourceStream("EntryPoints.xml")
        Dim entriesDataset As New DataSet
        entriesDataset.ReadXml(resourceStream)
        resourceStream.Close()
        Dim viewFindEntryID As New DataView(entriesDataset.Tables("Entry"))
        viewFindEntryID.RowFilter = "Key = '" & key & "'"
        If viewFindEntryID.Count > 0 Then
            entryID = CInt(viewFindEntryID(0).Row("ID"))
        End If
        entriesDataset.Dispose()
        Return entryID
    End Function

    ''' <summary>
    ''' True when some row's action is 0 or 1, that is Print or Preview; None (-1) and Choose (2)
    ''' fall outside that range.
    ''' </summary>
    Private Function ActiveDocuments(ByVal documentsTable As DataTable) As Boolean
        Dim active As Boolean = False
        For Each row As DataRow In documentsTable.Rows
            If CInt(row("Action")) >= TDocumentAction.Print AndAlso CInt(row("Action")) <= TDocumentAction.Preview Then
                active = True
                Exit For
            End If
        Next
        Return active
    End Function

    ''' <summary>
    ''' Shared; "0" (the default printer) always counts as active, and any other name must exactly
    ''' equal an installed printer's name.
    ''' </summary>
    Public Shared Function IsPrinterActive(ByVal printerName As String) As Boolean
        Dim isActive As Boolean = False
        If printerName = "0" Then
            isActive = True
        Else
            For Each activePrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If activePrinterName = printerName Then
                    isActive = True
                    Exit For
                End If
            Next
        End If
        Return isActive
    End Function

    ''' <summary>
    ''' Crystal, Excel and user report files live in Documents, Templates and UsersReports under the
    ''' application path. Any other type keeps its name as given, because Path.Combine of an empty
    ''' string and a name returns the name. For example, a Crystal file Sale.rpt resolves to
    ''' ApplicationPath\Documents\Sale.rpt.
    ''' </summary>
    Private Function FullPath(ByVal fileName As String, ByVal elementType As TExternalElementType) As String
        Dim result As String = String.Empty
        Dim applicationPath As String = m_config.ApplicationPath
        Select Case elementType
            Case TExternalElementType.CrystalDocument
                result = Path.Combine(applicationPath, "Documents")
            Case TExternalElementType.ExcelDocument
                result = Path.Combine(applicationPath, "Templates")
            Case TExternalElementType.UserReportsDocument
                result = Path.Combine(applicationPath, "UsersReports")
        End Select
        result = Path.Combine(result, fileName)
        Return result
    End Function

    ''' <summary>
    ''' Prints an Excel template with the operation number. When email is requested, the attachment
    ''' path is the application data folder plus the file name SetEmailProperties chose, so
    ''' SetEmailProperties must run first.
    ''' </summary>
    Private Sub PrintExcelDocuments(ByVal filePath As String, ByVal printerPath As String, ByVal copiesNumber As Integer)
        If m_printAndSendEmail = PrintAndSendEmail.Print Then
            Return
        End If
        Dim operationAcct As String = GetOperationAcct()
        Dim excelDoc As New ExcelDocument(filePath, m_printAndSendEmail)
        Dim attachFilePath As String = String.Empty
        If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
            attachFilePath = Path.Combine(GetApplicationDataPath, EmailProperties.Attachments(0).FileName)
        End If
        excelDoc.PrintDocument(operationAcct, printerPath, copiesNumber, attachFilePath, m_printAndSendEmail)
        If excelDoc IsNot Nothing Then excelDoc.Dispose()
    End Sub

    ''' <summary>
    ''' Same preparation as PrintExcelDocuments, but it shows a preview; Preview calls it with no
    ''' printer list.
    ''' </summary>
    Private Sub PrintPreviewExcelDocument(ByVal filePath As String, Optional ByVal printTable As DataTable = Nothing)
        If m_printAndSendEmail = PrintAndSendEmail.Print Then
            Return
        End If
        Dim operationAcct As String = GetOperationAcct()
        Dim excelDoc As New ExcelDocument(filePath, m_printAndSendEmail)
        Dim attachFilePath As String = String.Empty
        If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
            attachFilePath = Path.Combine(GetApplicationDataPath, EmailProperties.Attachments(0).FileName)
        End If
        excelDoc.PrintPreviewExcelDocument(operationAcct, printTable, attachFilePath, m_printAndSendEmail)
    End Sub

    ''' <summary>
    ''' Invoices, issued debit and credit notes and received invoices use OperationHeader.InvoiceNo;
    ''' every other entry uses ReceiptNo, trimmed. The result is empty when the column, the row or
    ''' the value is missing, but the OperationHeader table itself must exist.
    ''' </summary>
    Private Function GetOperationAcct() As String
        Dim operationAcct As String = String.Empty

        Select Case m_entryID
            Case TDocumentsTag.Invoice, TDocumentsTag.IssuedDebitNote, TDocumentsTag.IssuedCreditNote, TDocumentsTag.ReceivedInvoice, TDocumentsTag.PurchaseAndReceivedInvoice
                If m_dsSource.Tables("OperationHeader").Columns.Contains("InvoiceNo") Then
                    If m_dsSource.Tables("OperationHeader").Rows.Count > 0 AndAlso m_dsSource.Tables("OperationHeader").Rows(0)("InvoiceNo").ToString.Trim <> String.Empty Then
                        operationAcct = m_dsSource.Tables("OperationHeader").Rows(0)("InvoiceNo").ToString.Trim
                    End If
                End If
            Case Else
                If m_dsSource.Tables("OperationHeader").Columns.Contains("ReceiptNo") Then
                    If m_dsSource.Tables("OperationHeader").Rows.Count > 0 AndAlso m_dsSource.Tables("OperationHeader").Rows(0)("ReceiptNo").ToString.Trim <> String.Empty Then
                        operationAcct = m_dsSource.Tables("OperationHeader").Rows(0)("ReceiptNo").ToString.Trim
                    End If
                End If
        End Select

        Return operationAcct
    End Function

    ''' <summary>
    ''' Fills EmailProperties for the current entry: recipient, attachment file name, and a subject
    ''' built from the entry label, the operation number and the company name. For entries not
    ''' listed, the attachment and subject are not named here.
    ''' </summary>
    Private Sub SetEmailProperties()
        Dim operationAcct As String = String.Empty
        Dim sql As String
        Dim dr As IDataReader
        Dim companyData As New TObjectRegistration

        If m_dsSource.Tables.Contains("OperationHeader") Then
            operationAcct = GetOperationAcct()
            ' A numeric number is padded to ten digits after a leading space, so "123" becomes "
            ' 0000000123" and a sale attachment becomes "Sale 0000000123.pdf". A non-numeric value
            ' such as "A-12" stays as is, giving "SaleA-12.pdf".
            If IsNumeric(GetOperationAcct()) Then
                operationAcct = " " & Format(CLng(GetOperationAcct()), "0000000000")
            End If
        End If
        Dim whereUser As String
        ' The company comes from the registration linked to the active user, or from the default
        ' registration when the user has none.
        If Me.m_config.GetObjectRegID(Me.m_config.ActiveUserID) > 0 Then
            whereUser = String.Format("ID = {0}", Me.m_config.GetObjectRegID(Me.m_config.ActiveUserID))
        Else
            whereUser = "IsDefault = -1"
        End If

        sql = String.Format("SELECT Company FROM Registration WHERE {0}", whereUser)
        dr = Me.m_dbApp.ExecuteReader(sql)

        ' With several rows the last one wins; with none, Company keeps the value
        ' TObjectRegistration starts with.
        While dr.Read
            companyData.Company = CStr(dr("Company"))
        End While

        dr.Close()
        dr.Dispose()

        ' A new EmailFields replaces the earlier one, so the recipient, subject and attachments
        ' are rebuilt for this entry.
        EmailProperties = New EmailFields

        'Fix For Bug #97206
        If Not String.IsNullOrEmpty(EmailTo) Then
            EmailProperties.To = EmailTo
        End If
        'End Fix
        EmailProperties.IsMessageBox = True
        ' Attachments(0) must exist for the file names below and for the Excel and Crystal
        ' helpers.
        If EmailProperties.Attachments.Count = 0 Then
            EmailProperties.Attachments.Add(New EmailFields.Attachment)
        End If

        ' Each case sets the attachment name to an English label plus the operation number. The
        ' subject comes from the strEmailSubject format filled with the entry label, the number
        ' and the company. ReceivedInvoice and PurchaseAndReceivedInvoice share one case.
        Select Case m_entryID
            Case TDocumentsTag.Purchase
                EmailProperties.Attachments(0).FileName = String.Format("Purchase{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strDeliveryOp"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Sale
                EmailProperties.Attachments(0).FileName = String.Format("Sale{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strSaleOp"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.StockTaking
                EmailProperties.Attachments(0).FileName = String.Format("Stock Taking{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strRevisionTooltip"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Waste
                EmailProperties.Attachments(0).FileName = String.Format("Waste{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strWasteOp"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ManufacturingProduction
                EmailProperties.Attachments(0).FileName = String.Format("Production{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("ProductionCustomForm.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ComplexProduction
                EmailProperties.Attachments(0).FileName = String.Format("Complex Production{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strComplexProductionTooltip"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.AutoProduction
                EmailProperties.Attachments(0).FileName = String.Format("Total Production{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuEditAdminAutoProduce.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Transfer
                EmailProperties.Attachments(0).FileName = String.Format("Transfer{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strTransferTooltip"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Writeoff
                EmailProperties.Attachments(0).FileName = String.Format("Write-Off{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strWriteoff"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.RequestForPurchase
                EmailProperties.Attachments(0).FileName = String.Format("Request for Purchase{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strRPTRequest"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Offer
                EmailProperties.Attachments(0).FileName = String.Format("Offer{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strRPTOffer"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Proforma
                EmailProperties.Attachments(0).FileName = String.Format("Proforma Invoice{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strProform"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.ConsignationGiving
                EmailProperties.Attachments(0).FileName = String.Format("Consignment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strConsigGivingTooltip"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.SalesOnConsignment
                EmailProperties.Attachments(0).FileName = String.Format("Sales on Consignment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strHelpConsigAcct"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.ConsignmentReturn
                EmailProperties.Attachments(0).FileName = String.Format("Consignment return{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strConsignmentReturn"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Order
                EmailProperties.Attachments(0).FileName = String.Format("Order{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strOrderOp"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.WarrantyCard
                EmailProperties.Attachments(0).FileName = String.Format("Warranty Card{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strWarrantyCard"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.RefundReceipt
                EmailProperties.Attachments(0).FileName = String.Format("Refund{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperRefund.Text"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.Invoice
                EmailProperties.Attachments(0).FileName = String.Format("Invoice{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strInvoice"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.IssuedDebitNote
                EmailProperties.Attachments(0).FileName = String.Format("Issued Debit Note{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperDebitNote.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.IssuedCreditNote
                EmailProperties.Attachments(0).FileName = String.Format("Issued Credit Note{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strCreditNote"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ChangePrices
                EmailProperties.Attachments(0).FileName = String.Format("Change Prices{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strChangePricesTooltip"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.LotList
                EmailProperties.Attachments(0).FileName = String.Format("Lot list{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strLotList"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Pay
                EmailProperties.Attachments(0).FileName = String.Format("Payment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("btnPay.Text"),
                                  operationAcct,
                                  companyData.Company)

            Case TDocumentsTag.AdvancePayment
                EmailProperties.Attachments(0).FileName = String.Format("Аdvance payment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("AdvancePaymentForm.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ReceivedInvoice, TDocumentsTag.PurchaseAndReceivedInvoice
                EmailProperties.Attachments(0).FileName = String.Format("Receive invoice{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strHelpReceiveInvoice"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.CashOrderCredit
                EmailProperties.Attachments(0).FileName = String.Format("Credit cash order{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strRPTCreditOrder"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.CashOrderDebit
                EmailProperties.Attachments(0).FileName = String.Format("Debit cash order{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strRPTExpenseOrder"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.Revaluation
                EmailProperties.Attachments(0).FileName = String.Format("Revaluation{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strHelpRevaluation"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.PriceChangeAfterPurchase
                EmailProperties.Attachments(0).FileName = String.Format("Price change after purchase{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strPurchasePriceChange"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ReceivedCreditNote
                EmailProperties.Attachments(0).FileName = String.Format("Received Credit Note{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strReceivedCreditNote"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ReceivedDebitNote
                EmailProperties.Attachments(0).FileName = String.Format("Received Debit Note{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strReceivedDebitNote"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.GroupPayments
                EmailProperties.Attachments(0).FileName = String.Format("Group payment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("strGroupPayments"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.InputControl
                EmailProperties.Attachments(0).FileName = String.Format("Input control{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperManagementInputControl.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ReceivedConsignment
                EmailProperties.Attachments(0).FileName = String.Format("Recieved consignment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperReceiveConsignationGive.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.DeliveryOnReceivedConsignment
                EmailProperties.Attachments(0).FileName = String.Format("Deliveries on received consignment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperReceiveConsignationAccounting.Text"),
                                  operationAcct,
                                  companyData.Company)
            Case TDocumentsTag.ReturnReceivedConsignment
                EmailProperties.Attachments(0).FileName = String.Format("Return received consignment{0}.pdf", operationAcct)
                EmailProperties.Subject = String.Format(Dictionary.GetResource("strEmailSubject"),
                                  Dictionary.GetResource("mnuOperReceiveConsignationReturn.Text"),
                                  operationAcct,
                                  companyData.Company)
        End Select
        ' Both bodies are left empty, so only the subject and the attachment describe the
        ' document.
        EmailProperties.Body = ""
        EmailProperties.HtmlBody = ""
    End Sub

    ''' <summary>
    ''' Outputs one Crystal document to a printer according to the email mode: No prints,
    ''' PrintAndEmail prints and emails, and Email only emails. The email path exports a PDF into
    ''' Attachments(0), queues a clone of the fields, calls Email.SendMailTask, advances the mode,
    ''' and then starts a fresh EmailFields.
    ''' </summary>
    Private Sub PrintCrystalDocuments(ByVal filePath As String, ByVal printerPath As String, ByVal copiesNumber As Integer)
        If m_printAndSendEmail = PrintAndSendEmail.Print Then
            Return
        End If
        Dim crDocument As New CrystalReportsDocument(filePath, m_dsSource, m_config)
        ' For Zambian tax documents this may switch the report's Original label to Copy, and it
        ' sets IsOriginal to 1 until the restore below.
        SetDocTypeTextZambia(crDocument)
        Try
            If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.No Then
                crDocument.PrintDocument(printerPath, copiesNumber)
            End If
            If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
                ' Reports with parameter fields are shown in the viewer before they are exported.
                If crDocument.ReportDocument.ParameterFields.Count > 0 Then
                    Dim frmDocument As New CrystalReportsForm(crDocument, "")
                    frmDocument.ShowDialog()
                    frmDocument.Dispose()
                End If

                If EmailProperties.Attachments.Count = 0 Then
                    EmailProperties.Attachments.Add(New EmailFields.Attachment)
                End If

                EmailProperties.Attachments(0).Stream = ExportCrystalReport(crDocument.ReportDocument, CrystalDecisions.Shared.ExportFormatType.PortableDocFormat)
                EmailQueue.Enqueue(EmailProperties.Clone)
                Email.SendMailTask()
                ' With PrintAndEmail, later copies in the same run print without emailing again.
                ' With Email, the mode becomes Print and the remaining outputs are skipped.
                EmailHasBeenSent(m_printAndSendEmail)
                EmailProperties = New EmailFields
            End If
            ' Restores the IsOriginal value that SetDocTypeTextZambia recorded, so the next copy
            ' in Print(entryID) still sees the 0 or 1 set there.
            If m_config.Country = TCountry.Zambia AndAlso m_isTaxDocument Then
                SetSourceDataSetIsOriginalValue(m_isOriginalTaxDocument)
            End If
        Catch ex As Exception
            If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
                Delegates.SetMDITempStatusWithColor(Dictionary.GetResource("strEmailSendingError"), Color.Red)
            Else
                ' A failed print goes on to PrintDocument, which reports it.
                Throw
            End If
        Finally
            If crDocument IsNot Nothing Then crDocument.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Setup-mode preview: adds the company logo to the operation header, then shows the report
    ''' viewer modally with no printers or email.
    ''' </summary>
    Private Sub PreviewCrystalDocument(ByVal filePath As String)
        If m_dsSource.Tables.Contains("OperationHeader") Then
            AddLogoColumn(m_dsSource.Tables("OperationHeader"))
        End If

        Dim crDocument As New CrystalReportsDocument(filePath, m_dsSource, m_config)
        Dim frmDocument As New CrystalReportsForm(crDocument, "")
        frmDocument.ShowDialog()
        frmDocument.Dispose()
        If crDocument IsNot Nothing Then crDocument.Dispose()

    End Sub

    ''' <summary>
    ''' Makes sure a byte-array Picture column exists and loads the configured logo file into the
    ''' first row. With no logo name the column stays empty. Read errors, or a table without rows,
    ''' are reported, not thrown.
    ''' </summary>
    Private Sub AddLogoColumn(ByRef table As DataTable)
        Try
            If Not table.Columns.Contains("Picture") Then
                table.Columns.Add("Picture", System.Type.GetType("System.Byte[]"))
            End If
            Dim logoFileName As String = m_config.LogoName
            If logoFileName = String.Empty Then
                Return
            End If

            Dim fs As New System.IO.FileStream(logoFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim br As New BinaryReader(fs)
            Dim imageBytes As Byte() = br.ReadBytes(Convert.ToInt32(br.BaseStream.Length))
            br.Close()
            table.Rows(0)("Picture") = imageBytes
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.AddLogoColumn()", "")
        End Try
    End Sub

    ''' <summary>
    ''' Preview path for Print(entryID). The viewer gets the configured printers unless only email
    ''' is wanted. In email modes, a dialog then collects the recipient, subject and format before
    ''' the report is exported and queued. Cancelling the dialog sends nothing and leaves the mode
    ''' unchanged, so in Email mode each copy asks again.
    ''' </summary>
    Private Sub PrintPreviewCrystalDocument(ByVal filePath As String, ByVal printTable As DataTable)
        If m_printAndSendEmail = PrintAndSendEmail.Print Then
            Return
        End If
        Dim crDocument As New CrystalReportsDocument(filePath, m_dsSource, m_config)
        SetDocTypeTextZambia(crDocument)
        If m_printAndSendEmail <> PrintAndSendEmail.Email Then
            Dim frmDocument As New CrystalReportsForm(crDocument, printTable)
            frmDocument.ShowDialog()
            frmDocument.Dispose()
        End If
        Try
            If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
                Dim exportFormat As CrystalDecisions.Shared.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                If EmailProperties.Attachments.Count = 0 Then
                    EmailProperties.Attachments.Add(New EmailFields.Attachment)
                End If
                Dim emailDialog As New EmailBox With {.EmailFieldText = EmailProperties.To}


                ' The recipient falls back to EmailTo, which the print-mode constructor may have
                ' taken from the partner table.
                If String.IsNullOrEmpty(emailDialog.EmailFieldText) Then
                    emailDialog.EmailFieldText = EmailTo
                End If

                emailDialog.SubjectFieldText = EmailProperties.Subject

                emailDialog.ShowDialog()
                If emailDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                    EmailProperties.To = emailDialog.ValidatedEmail
                    EmailProperties.Subject = emailDialog.SubjectFieldText
                    ' Choosing the Excel format swaps the extension after the last dot, so "Sale
                    ' 0000000123.pdf" becomes "Sale 0000000123.xls" with an Excel content type.
                    ' Any other choice forces .pdf.
                    If emailDialog.ExportFileFormat = "Excel Workbook (*.xls)" Then
                        EmailProperties.Attachments(0).FileName =
                            EmailProperties.Attachments(0).FileName.Substring(0, EmailProperties.Attachments(0).FileName.LastIndexOf(".")) & ".xls"
                        EmailProperties.Attachments(0).Type =
                            New System.Net.Mime.ContentType("application/vnd.ms-excel")
                        exportFormat = CrystalDecisions.Shared.ExportFormatType.Excel
                    Else
                        EmailProperties.Attachments(0).FileName =
                            EmailProperties.Attachments(0).FileName.Substring(0, EmailProperties.Attachments(0).FileName.LastIndexOf(".")) & ".pdf"
                        EmailProperties.Attachments(0).Type =
                            New System.Net.Mime.ContentType("application/pdf")
                        exportFormat = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                    End If
                    ' The optional special-offer PDF in the application data folder is read fully
                    ' into memory and added as the second attachment.
                    If emailDialog.AddSpecialOffer Then
                        If File.Exists(Path.Combine(GetApplicationDataPath, "SpecialOffer.pdf")) Then
                            EmailProperties.Attachments.Add(New EmailFields.Attachment)
                            EmailProperties.Attachments(1).FileName = "SpecialOffer.pdf"
                            EmailProperties.Attachments(1).Type =
                            New System.Net.Mime.ContentType("application/pdf")
                            Dim fs As New FileStream(Path.Combine(GetApplicationDataPath, "SpecialOffer.pdf"), FileMode.Open)
                            Dim bytes As Byte() = New Byte(CInt(fs.Length) - 1) {}
                            fs.Read(bytes, 0, bytes.Length)
                            fs.Close()
                            Dim ms As New MemoryStream(bytes)
                            ms.Read(bytes, 0, bytes.Length)
                            ms.Position = 0
                            EmailProperties.Attachments(1).Stream = ms
                        End If
                    End If
                    EmailProperties.Attachments(0).Stream = ExportCrystalReport(crDocument.ReportDocument, exportFormat)
                    EmailQueue.Enqueue(EmailProperties.Clone)
                    Email.SendMailTask()
                    Application.DoEvents()
                    ' The mode advances after a send, so later copies follow the rules in
                    ' EmailHasBeenSent.
                    EmailHasBeenSent(m_printAndSendEmail)
                End If
            End If
            ' Restores the IsOriginal value that SetDocTypeTextZambia recorded, as in
            ' PrintCrystalDocuments.
            If m_config.Country = TCountry.Zambia AndAlso m_isTaxDocument Then
                SetSourceDataSetIsOriginalValue(m_isOriginalTaxDocument)
            End If
        Catch ex As Exception
            ' Failures inside this block are swallowed, and in email modes a red status message is
            ' shown, so they never set PrintDocument's error flag. The viewer call above is
            ' outside the block.
            If m_printAndSendEmail = PrintAndSendEmail.PrintAndEmail OrElse m_printAndSendEmail = PrintAndSendEmail.Email Then
                Delegates.SetMDITempStatusWithColor(Dictionary.GetResource("strEmailSendingError"), Color.Red)
            End If
        Finally
            If crDocument IsNot Nothing Then crDocument.Dispose()
        End Try
    End Sub
#End Region

#Region "CrystalReports document name in Zambia."

    ''' <summary>
    ''' Applies only in Zambia, to Crystal files whose name contains Invoice, Debit or Credit. It
    ''' records the current IsOriginal, sets it to 1 so the data reads as an original, and, for a
    ''' copy, replaces the first text object equal to the translated original label with the copy
    ''' label. With OriginalAndCopy, the first pass reads 1 and changes nothing; the second reads 0,
    ''' rewrites the label, and the caller later restores 0.
    ''' </summary>
    Private Sub SetDocTypeTextZambia(ByRef crDoc As CrystalReportsDocument)
        If m_config.Country <> TCountry.Zambia Then Return
        Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(crDoc.GetFullFilePath)
        If Not (fileName.Contains("Invoice") OrElse fileName.Contains("Debit") OrElse fileName.Contains("Credit")) Then Return
        m_isTaxDocument = True
        m_isOriginalTaxDocument = True 'for Zambia
        ' Without the IsOriginal column, the document is treated as an original.
        If m_dsSource.Tables.Contains("Configuration") AndAlso m_dsSource.Tables("Configuration").Columns.Contains("IsOriginal") Then
            m_isOriginalTaxDocument = CBool(m_dsSource.Tables("Configuration").Rows(0)("IsOriginal"))
        End If
        SetSourceDataSetIsOriginalValue(True)
        If m_isOriginalTaxDocument Then Return
        'change doc name to copy
        For Each reportObject As CrystalDecisions.CrystalReports.Engine.ReportObject In crDoc.ReportDocument.ReportDefinition.ReportObjects
            If TypeOf reportObject Is CrystalDecisions.CrystalReports.Engine.TextObject Then
                Dim objText As CrystalDecisions.CrystalReports.Engine.TextObject = CType(reportObject, CrystalDecisions.CrystalReports.Engine.TextObject)
                If objText.Text = Dictionary.GetResource("strRPTOriginal") Then
                    objText.Text = Dictionary.GetResource("strCopy")
                    Return
                End If
            End If
        Next

    End Sub

#End Region

#Region "Telbebex Users Reports"

    ''' <summary>
    ''' User reports receive the current email mode and handle it themselves; they have no Print
    ''' guard like the Crystal and Excel helpers.
    ''' </summary>
    Private Sub PrintUserReportsDocument(ByVal filePath As String, ByVal printerPath As String, ByVal copiesNumber As Integer)
        Dim documentPrinter As New UserReportsDocument(filePath, m_config, m_dbApp)
        documentPrinter.Print(printerPath, copiesNumber, m_printAndSendEmail)
        If documentPrinter IsNot Nothing Then documentPrinter.Dispose()
    End Sub

    ''' <summary>
    ''' Setup preview: no printers, no email, and NoFilters False.
    ''' </summary>
    Private Sub PreviewUserReportsDocument(ByVal filePath As String)
        Dim documentPrinter As New UserReportsDocument(filePath, m_config, m_dbApp)
        documentPrinter.Preview(Nothing, PrintAndSendEmail.No, False)
        If documentPrinter IsNot Nothing Then documentPrinter.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the configured printers, the current email mode and the NoFilters flag of the row
    ''' Print(entryID) is handling.
    ''' </summary>
    Private Sub PrintPreviewUserReportsDocument(ByVal filePath As String, ByVal printTable As DataTable)
        Dim documentPrinter As New UserReportsDocument(filePath, m_config, m_dbApp)
        documentPrinter.Preview(printTable, m_printAndSendEmail, m_NoFilters)
        If documentPrinter IsNot Nothing Then documentPrinter.Dispose()
    End Sub

#End Region


End Class
