' Presents a modal picker for print documents and external applications, and hands the user's
' choice back through SelectedDocument. On Load a cached DataTable of document descriptions is
' read. Its rows are filtered by a RowFilter string built from the type combo, the visual style
' combo, the search box, the configured database type and the active country. Each remaining row
' is translated and placed into tvDocuments by the recursive FillTree, either flat or nested by
' its backslash-separated group, while external applications come from local-machine registry
' values and fill a second, flat tree. The details the caller gives through the property setter
' supply the path preselected on open and the ID stamped onto whatever the user picks, and the
' filter controls are saved on Closing and restored on the next Load.
Imports Microsoft.Win32
Imports Telbebex.Controls
Imports System.ComponentModel
Imports Telbebex.Setup
Imports Telbebex.Common
Imports Telbebex.Common.CommonModule

Public Class DocumentSelectionForm
    Inherits MIForm

    Private Const DocumentDescriptionCacheFileName As String = _
        "DocumentDescriptionCache.xml"
    ''' <summary>
    ''' Details handed in by the caller through the SelectedDocument setter. Its ID is copied onto
    ''' the user's pick, and when that ID is above -1 its Path chooses the node selected on open.
    ''' </summary>
    Private m_originalDocumentDetails As PrintCenter.DocumentDetails
    ''' <summary>
    ''' The user's pick. It is written only when a document leaf is chosen by double-click or by the
    ''' Load button, and it is what the SelectedDocument getter returns.
    ''' </summary>
    Private m_documentDetails As PrintCenter.DocumentDetails
    Private m_firstLoadFlag As Boolean
    ''' <summary>
    ''' Last trimmed search text that triggered a rebuild, so tbSearch changes that differ only in
    ''' leading or trailing spaces are ignored.
    ''' </summary>
    Private m_filter As String
    Private m_config As Configuration
    ''' <summary>
    ''' Rows from the description cache. The filter string and the tree builder read the columns
    ''' Path, Name, Group, Description, NoFilters, DocumentType, VisualStyle, DatabaseType and
    ''' Country.
    ''' </summary>
    Private m_documentsTable As DataTable = Nothing
    Private m_cache As DocumentDetailsCache


#Region "Property"

    ''' <summary>
    ''' Set before showing the form to name the current document, and read afterwards for the user's
    ''' choice. The two directions use different fields, so reading it without a pick does not give
    ''' back the value that was set.
    ''' </summary>
    Public Property SelectedDocument() As PrintCenter.DocumentDetails
        Get
            Return m_documentDetails
        End Get

        Set(ByVal Value As PrintCenter.DocumentDetails)
            m_originalDocumentDetails = Value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal config As Configuration)

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' The filter controls' change events do not rebuild the tree until Load has filled it.
        m_firstLoadFlag = True

        m_filter = String.Empty

        m_config = config

        m_cache = New DocumentDetailsCache
    End Sub


#End Region

#Region "Methods"

    ''' <summary>
    ''' Rebuilds tvDocuments from the rows of m_documentsTable that pass the given RowFilter
    ''' expression. A single DocumentDetails instance is reused for every row, and its fields are
    ''' overwritten each time before it is translated and handed to FillTree.
    ''' </summary>
    Private Sub LoadDocumentsWithFilter(ByVal filter As String)

        ' Cleared first so that a filter with no matching rows leaves an empty tree.
        tvDocuments.Nodes.Clear()

        ' A DataView filters without changing the table, so the same rows can be filtered again on
        ' every control change.
        Dim documentsView As New DataView(m_documentsTable)
        Dim details As PrintCenter.DocumentDetails
        documentsView.RowFilter = filter
        If documentsView.Count > 0 Then
            ' Layout and painting are held off so that adding many nodes does not redraw the tree
            ' once per node.
            tvDocuments.SuspendLayout()
            tvDocuments.BeginUpdate()
            tvDocuments.Nodes.Clear()
            details = New PrintCenter.DocumentDetails
            For Each row As DataRowView In documentsView
                details.Path = CStr(row("Path"))
                ' A document without a name, group or description holds DBNull there.
                details.Name = row("Name").ToString()
                details.Group = row("Group").ToString()
                details.Description = row("Description").ToString()
                ' DBNull in NoFilters counts as False.
                details.NoFilters = Not IsDBNull(row("NoFilters")) AndAlso CBool(row("NoFilters"))
                Select Case CInt(row("DocumentType"))
                    Case PrintCenter.TExternalElementType.CrystalDocument
                        details.DocumentType = PrintCenter.TExternalElementType.CrystalDocument
                    Case PrintCenter.TExternalElementType.ExcelDocument
                        details.DocumentType = PrintCenter.TExternalElementType.ExcelDocument
                    Case PrintCenter.TExternalElementType.ExternalApplication
                        details.DocumentType = PrintCenter.TExternalElementType.ExternalApplication
                    Case PrintCenter.TExternalElementType.UserReportsDocument
                        details.DocumentType = PrintCenter.TExternalElementType.UserReportsDocument
                End Select
                details.VisualStyle = CType(CInt(row("VisualStyle")), TDocStyles)

                ' Rows whose style is Undefined are never shown.
                If details.VisualStyle <> TDocStyles.Undefined Then
                    ' TranslatedDetails runs per row, so FillTree receives the style suffix and
                    ' the translated group. The tree mode comes from chbTreeView at the time of
                    ' the rebuild.
                    FillTree(tvDocuments, Nothing, TranslatedDetails(details), chbTreeView.Checked)
                End If
            Next
            ' Sorting once after all inserts makes the order of folders and documents independent
            ' of the row order in the table.
            tvDocuments.Sort()
            tvDocuments.EndUpdate()
            tvDocuments.ResumeLayout()
        End If

    End Sub


    ''' <summary>
    ''' Produces the display form of a document. Name and Description values beginning with "str"
    ''' are replaced by their resource text, an empty Name falls back to Path, Group is translated
    ''' segment by segment, and Name gets the style caption in parentheses. For example, "Invoice"
    ''' with ForestGreen becomes "Invoice (" + strDocStyle02 text + ")". Any exception is reported
    ''' through ErrorReport, and whatever was translated up to that point is returned.
    ''' </summary>
    Private Function TranslatedDetails(ByVal details As PrintCenter.DocumentDetails) As _
        PrintCenter.DocumentDetails

        Dim translated As PrintCenter.DocumentDetails = details

        Try

            ' Only values beginning with "str" are treated as resource keys; other names are shown
            ' as stored.
            If translated.Name.StartsWith("str") Then _
                translated.Name = Telbebex.Resources.Dictionary.GetResource(translated.Name)

            ' Checked after translation so that a key resolving to blank text also falls back to
            ' Path.
            If translated.Name.Trim = String.Empty Then
                translated.Name = translated.Path
            End If

            If translated.Description.StartsWith("str") Then _
                translated.Description = Telbebex.Resources.Dictionary.GetResource(translated.Description)

            ' Returns type with (\) sufix
            translated.Group = TranslateReportType(translated.Group)

            ' Styles not listed here, including Undefined, add no suffix to the name.
            Select Case CType(translated.VisualStyle, TDocStyles)

                Case TDocStyles.DesertYellow
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle01") & ")"

                Case TDocStyles.ForestGreen
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle02") & ")"

                Case TDocStyles.VolcanoRed
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle03") & ")"

                Case TDocStyles.TurquoiseBlue
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle04") & ")"

                Case TDocStyles.NeutralGray
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle05") & ")"

                Case TDocStyles.Logo
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle06") & ")"

                Case TDocStyles.Matrix
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle07") & ")"

                Case TDocStyles.Special
                    translated.Name &= " (" & Telbebex.Resources.Dictionary.GetResource("strSpecial") & ")"

            End Select
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex.Documents.DocumentSelectionForm.TranslatedDetails()", "")
        End Try

        Return translated
    End Function

    ''' <summary>
    ''' Translates each backslash-separated segment of a group path. A segment beginning with "str"
    ''' is looked up, and it is kept as it is when the lookup returns an empty string. Every segment
    ''' is followed by a backslash, so "strSales\Monthly" yields the Sales text + "\Monthly\", and
    ''' an empty group yields "\", which FillTree treats as no group.
    ''' </summary>
    Private Function TranslateReportType(ByVal type As String) As String
        Dim translated As String = String.Empty
        Dim str As String = String.Empty

        ' An input that already ends in a backslash splits into an extra empty segment, so "A\"
        ' becomes "A\\". FillTree's check for a lone backslash still ends the descent there.
        For Each item As String In type.Split("\"c)
            If item.StartsWith("str") Then
                str = Telbebex.Resources.Dictionary.GetResource(item)
                If str = String.Empty Then
                    str = item
                End If
            Else
                str = item
            End If

            ' Adds sufix in order to have the same structure with LoadCrystalReportsGroup
            translated &= str & "\"
        Next

        Return translated

    End Function

    ''' <summary>
    ''' Places one document under tnBase, or at the root when tnBase is Nothing, using up one group
    ''' segment per call. With treeViewMode off, or once Group is empty or a lone backslash, the
    ''' document becomes a leaf. Otherwise the first segment names a folder: an existing child with
    ''' that Name is reused, or a new folder node is created, and the call recurses with the rest of
    ''' the group. For example, Group "Sales\Monthly\" descends root → Sales → Monthly, and the leaf
    ''' is added under Monthly.
    ''' </summary>
    Private Sub FillTree(ByRef tvControl As MITreeView, ByVal tnBase As TreeNode, ByVal documentDetails As PrintCenter.DocumentDetails, ByVal treeViewMode As Boolean)

        Dim tnNoCategory As New TreeNode

        If documentDetails.Group.Trim = "" Or documentDetails.Group.Trim = "\" Or treeViewMode = False Then
            tnNoCategory.Text = documentDetails.Name
            tnNoCategory.Name = documentDetails.Name

            Select Case documentDetails.DocumentType
                Case PrintCenter.TExternalElementType.CrystalDocument
                    tnNoCategory.ImageIndex = 3
                Case PrintCenter.TExternalElementType.ExcelDocument
                    tnNoCategory.ImageIndex = 2
                Case PrintCenter.TExternalElementType.ExternalApplication
                    tnNoCategory.ImageIndex = 4
                Case PrintCenter.TExternalElementType.UserReportsDocument
                    tnNoCategory.ImageIndex = 5
            End Select

            ' A non-Nothing Tag is what marks a leaf. Selection, double-click, the Load button and
            ' GetNode all test Tag to tell documents from folders.
            tnNoCategory.Tag = documentDetails

            If tnBase Is Nothing Then
                tvControl.Nodes.Add(tnNoCategory)
            Else
                tnBase.Nodes.Add(tnNoCategory)
            End If
            Exit Sub
        End If

        Dim i As Integer
        Dim strKey As String
        ' Splits on the first backslash. For "Sales\Monthly\", strKey is "Sales" and the remaining
        ' group is "Monthly\".
        i = documentDetails.Group.IndexOf("\")
        If i > -1 Then
            strKey = documentDetails.Group.Substring(0, i)
            documentDetails.Group = documentDetails.Group.Substring(i + 1)
        Else
            strKey = documentDetails.Group
            documentDetails.Group = ""
        End If

        Dim tnFound() As TreeNode
        If tnBase Is Nothing Then
            ' Find matches on Name among direct children only, so same-named folders at different
            ' depths stay separate. When there are duplicates, the first match is used.
            tnFound = CType(tvControl.Nodes.Find(strKey, False), TreeNode())
        Else
            tnFound = CType(tnBase.Nodes.Find(strKey, False), TreeNode())
        End If

        ' Reusing an existing folder keeps all documents of the same group under one node.
        If tnFound.Length > 0 Then
            FillTree(tvControl, tnFound(0), documentDetails, treeViewMode)
            Exit Sub
        End If

        tnNoCategory.Text = strKey
        tnNoCategory.Name = strKey
        ' Folder nodes use image 0 when collapsed and 1 when expanded, as switched by the collapse
        ' and expand handler.
        tnNoCategory.ImageIndex = 0
        tnNoCategory.Tag = Nothing

        If tnBase Is Nothing Then
            tvControl.Nodes.Add(tnNoCategory)
        Else
            tnBase.Nodes.Add(tnNoCategory)
        End If

        ' The new folder becomes the base for the next segment. The recursion ends when the leaf
        ' branch runs.
        FillTree(tvControl, tnNoCategory, documentDetails, treeViewMode)

    End Sub


    ''' <summary>
    ''' Loads documents table
    ''' </summary>
    Private Sub ShowDocuments()

        ' Builds the RowFilter from clauses joined by AND. For example, type index 1, search "inv"
        ' and style index 3 give DocumentType = the Crystal value AND [Name] LIKE '%inv%' AND the
        ' database clause AND the country clause AND [VisualStyle] = '2'.
        Dim filter As String = String.Empty
        ' Index order follows the items added in Load: 0 is All, 1 standard (Crystal), 2 Excel and
        ' 3 custom (user reports). Any other index throws.
        Select Case cmbDocumentsType.SelectedIndex
            Case -1, 0
                filter = String.Empty
            Case 1
                filter = "DocumentType = " & CType(PrintCenter.TExternalElementType.CrystalDocument, Integer)
            Case 2
                filter = "DocumentType = " & CType(PrintCenter.TExternalElementType.ExcelDocument, Integer)
            Case 3
                filter = "DocumentType = " & CType(PrintCenter.TExternalElementType.UserReportsDocument, Integer)
            Case Else
                Throw New Exception("Unhandled document type.")
        End Select

        ' The trimmed search text goes through QualifyRowFilter before it is placed inside the
        ' quoted LIKE pattern.
        If tbSearch.Text.Trim <> String.Empty Then
            If filter <> String.Empty Then
                filter += " AND "
            End If
            filter += _
                 "[Name] LIKE '%" & QualifyRowFilter(tbSearch.Text.Trim) & "%'"
        End If

        If filter <> String.Empty Then
            filter += " AND "
        End If
        ' Rows marked -1 match any database; other rows must equal the configured access type
        ' after ConvertDBType. This clause is always added, so the checks for an empty filter that
        ' follow it always find text already present.
        filter += _
            "([DatabaseType] = -1 OR [DatabaseType] = " & CInt(ConvertDBType(m_config.DatabaseType)) & ")"


        If filter <> String.Empty Then
            filter += " AND "
        End If
        ' An empty Country matches every country; otherwise the active abbreviation must appear
        ' within the Country text.
        filter += _
            "([Country] = '' OR [Country] LIKE '%" & m_config.ActiveCountryAbbreviation() & "%')"

        ' Index 0 is All and index 1 is strDocStyle00, so the stored style value is the index
        ' minus one.
        If cmbVisualStyle.SelectedIndex > 0 Then
            If filter <> String.Empty Then
                filter += " AND "
            End If
            filter += _
                "[VisualStyle] = '" & (cmbVisualStyle.SelectedIndex - 1) & "'"
        End If

        LoadDocumentsWithFilter(filter)

    End Sub


    ''' <summary>
    ''' Fills the external applications tree from the value names and data under the given
    ''' local-machine key, which is opened read-only. Each value name becomes the caption and its
    ''' data becomes the path. Groups are empty and tree mode is off, so the list is flat, and a
    ''' missing key leaves the tab empty.
    ''' </summary>
    Private Sub LoadExternalApps()
        Dim rkExtApps As RegistryKey

        Dim details As New PrintCenter.DocumentDetails

        tvExtApplications.Nodes.Clear()

        rkExtApps = Registry.LocalMachine.OpenSubKey("SOFTWARE\Telbebex\Warehouse Pro\Print Center", False)

        If Not rkExtApps Is Nothing Then
            For Each strValueName As String In rkExtApps.GetValueNames
                details.Name = strValueName
                details.Path = rkExtApps.GetValue(strValueName).ToString
                details.DocumentType = PrintCenter.TExternalElementType.ExternalApplication
                details.Description = String.Empty
                details.Group = String.Empty

                FillTree(tvExtApplications, Nothing, TranslatedDetails(details), False)
            Next

            'Close
            rkExtApps.Close()
        End If

    End Sub

    ''' <summary>
    ''' Maps an Excel description onto DocumentDetails with ID 0. The Crystal and external
    ''' application mappers below follow the same pattern, the latter without Country or
    ''' VisualStyle.
    ''' </summary>
    Private Function ExcelDocumentDetailsToDocumentDetails _
        (ByVal value As ExcelDocument.ExcelDocumentsDetails) As PrintCenter.DocumentDetails

        Return New PrintCenter.DocumentDetails() With _
        {
            .Name = value.Caption,
            .Path = value.FilePath,
            .Group = value.Type,
            .Description = value.Description,
            .DocumentType = PrintCenter.TExternalElementType.ExcelDocument,
            .Country = value.Country,
            .VisualStyle = value.VisualStyle,
            .ID = 0
        }

    End Function

    Private Function CrystalDocumentDetailsToDocumentDetails _
        (ByVal value As CrystalReportsDocument.CrystalDocumentsDetails) As PrintCenter.DocumentDetails

        Return New PrintCenter.DocumentDetails() With _
        {
            .Name = value.Caption,
            .Path = value.FilePath,
            .Group = value.Type,
            .Description = value.Description,
            .DocumentType = PrintCenter.TExternalElementType.CrystalDocument,
            .Country = value.Country,
            .VisualStyle = value.VisualStyle,
            .ID = 0
        }

    End Function

    Private Function ExternalApplicationDetailsToDocumentDetails _
        (ByVal value As ExternalApplication.ExternalExeDetails) As PrintCenter.DocumentDetails

        Return New PrintCenter.DocumentDetails() With _
        {
            .Name = value.Caption,
            .Path = value.FileName,
            .Group = value.Type,
            .Description = value.Description,
            .DocumentType = PrintCenter.TExternalElementType.ExternalApplication,
            .ID = 0
        }

    End Function

    ''' <summary>
    ''' Returns the picked details carrying the ID of the caller's original document, so the result
    ''' keeps the caller's ID whichever document was picked.
    ''' </summary>
    Private Function SetDocumentDetails _
        (ByVal docDetails As PrintCenter.DocumentDetails) As PrintCenter.DocumentDetails

        Dim value As PrintCenter.DocumentDetails = docDetails
        value.ID = m_originalDocumentDetails.ID
        Return value
    End Function

    Private Sub SetActiveDocument()

        ' An ID of -1 or less means there is nothing to preselect. Otherwise the tab is chosen by
        ' document type, and the node is found by Path.
        If m_originalDocumentDetails.ID > -1 Then

            If m_originalDocumentDetails.DocumentType = _
                PrintCenter.TExternalElementType.ExternalApplication Then

                ctrlTabDocuments.SelectedIndex = 1
                Dim node As TreeNode = GetNode(m_originalDocumentDetails.Path, _
                                               tvExtApplications.Nodes)
                ' GetNode returns Nothing when the path is not in the tree, for instance when
                ' filtered out, which leaves no node selected.
                tvExtApplications.SelectedNode = node
                tvExtApplications.Select()

            Else
                ctrlTabDocuments.SelectedIndex = 0
                Dim node As TreeNode = _
                    GetNode(m_originalDocumentDetails.Path, tvDocuments.Nodes)
                tvDocuments.SelectedNode = node
                tvDocuments.Select()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Depth-first search for the first leaf whose Tag path equals filePath. Nodes are descended
    ''' only when they have children, and the loop stops at the first hit, so a later duplicate path
    ''' is never returned.
    ''' </summary>
    Private Function GetNode(ByVal filePath As String, _
                             ByVal parentCollection As TreeNodeCollection) As TreeNode

        Dim node As TreeNode = Nothing

        For Each n As TreeNode In parentCollection
            If Not n.Tag Is Nothing AndAlso _
               CType(n.Tag, PrintCenter.DocumentDetails).Path = filePath Then
                node = n
            ElseIf n.GetNodeCount(False) > 0 Then
                node = GetNode(filePath, n.Nodes)
            End If
            If node IsNot Nothing Then
                Exit For
            End If
        Next

        Return node

    End Function

    Private Sub SetResources()
        tabDocuments.Text = Telbebex.Resources.Dictionary.GetResource("strDocument")
        tabEmulators.Text = Telbebex.Resources.Dictionary.GetResource("strExternalApplications")
    End Sub

    ''' <summary>
    ''' Moves and widens the filter controls with fixed pixel values for the listed languages. Every
    ''' other language keeps the designer layout.
    ''' </summary>
    Private Sub LocalizeControlsByLanguage()
        Select Case m_config.Language
            Case TLanguage.lgMacedonian
                tbSearch.Width = 495
                cmbDocumentsType.Location = New Point(150, 11)
                tbSearch.Location = New Point(150, 37)
                lblVisualStyle.Location = New Point(350, 13)
            Case TLanguage.lgItalian
                tbSearch.Width = 510
                cmbDocumentsType.Location = New Point(135, 11)
                tbSearch.Location = New Point(135, 37)
                lblVisualStyle.Location = New Point(378, 13)
            Case TLanguage.lgSpanish
                tbSearch.Width = 520
                cmbDocumentsType.Location = New Point(125, 11)
                tbSearch.Location = New Point(125, 37)
                lblVisualStyle.Location = New Point(403, 13)
            Case TLanguage.lgFrench
                tbSearch.Width = 525
                cmbDocumentsType.Location = New Point(120, 11)
                tbSearch.Location = New Point(120, 37)
                lblVisualStyle.Location = New Point(400, 13)
            Case TLanguage.lgPortuguese
                tbSearch.Width = 535
                cmbDocumentsType.Location = New Point(110, 11)
                tbSearch.Location = New Point(110, 37)
                lblVisualStyle.Location = New Point(383, 13)
            Case TLanguage.lgRussian, TLanguage.lgUkrainian
                lblVisualStyle.Location = New Point(373, 13)
            Case TLanguage.lgBulgarian, TLanguage.lgRomanian, TLanguage.lgGreek, TLanguage.lgArabic, _
                TLanguage.lgGeorgian, TLanguage.lgCzech, TLanguage.lgLatvian
                lblVisualStyle.Location = New Point(400, 13)
            Case TLanguage.lgPolish, TLanguage.lgSerbian
                lblVisualStyle.Location = New Point(413, 13)
            Case TLanguage.lgTurkish
                lblVisualStyle.Location = New Point(425, 13)
        End Select

    End Sub

    ''' <summary>
    ''' Client-side Firebird and InterBase both map to dbLocal. Any other value is cast by its
    ''' numeric value, so the two enums must keep matching numbers for the remaining members.
    ''' </summary>
    Private Function ConvertDBType(ByVal tdbType As TDBAccessType) As DatabaseType

        If tdbType = TDBAccessType.dbFirebirdClientSide OrElse _
            tdbType = TDBAccessType.dbInterbaseClientSide Then

            Return DatabaseType.dbLocal
        Else
            Return CType(tdbType, DatabaseType)

        End If

    End Function

#End Region

#Region "Event Handlers"

    Private Sub DocumentSelectionForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles MyBase.Load

        Busy(True)


        LocalizeControlsByLanguage()

        SetHelpKeyword(Me, Telbebex.Resources.Dictionary.GetResource("strHelpPrintController"))

        ' Filled while m_firstLoadFlag is still True, so setting SelectedIndex here does not
        ' rebuild the tree. The item order is what ShowDocuments maps its indexes onto.
        cmbDocumentsType.Items.Clear()
        cmbDocumentsType.Items.Add(Telbebex.Resources.Dictionary.GetResource("strAll"))
        cmbDocumentsType.Items.Add(Telbebex.Resources.Dictionary.GetResource("strStandartDocuments"))
        cmbDocumentsType.Items.Add(Telbebex.Resources.Dictionary.GetResource("tabExcelDocuments.Text"))
        cmbDocumentsType.Items.Add(Telbebex.Resources.Dictionary.GetResource("strCustomDocuments"))
        cmbDocumentsType.SelectedIndex = 0

        cmbVisualStyle.Items.Clear()
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strAll"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle00"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle01"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle02"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle03"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle04"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle05"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle06"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strDocStyle07"))
        cmbVisualStyle.Items.Add(Telbebex.Resources.Dictionary.GetResource("strSpecial"))

        cmbVisualStyle.SelectedIndex = 0

        SetResources()

        ' Must run before ShowDocuments, which filters m_documentsTable.
        LoadDocumentsTable()

        ShowDocuments()

        LoadExternalApps()

        m_firstLoadFlag = False
        ' Restores the filter controls saved on Closing in the same file. The four controls must
        ' match the list passed to Save. Their change events rebuild the tree, so the current
        ' document is selected after them.
        Serialization.Restore("DocumentSelectionForm.dat", Me, cmbDocumentsType, _
            cmbVisualStyle, chbTreeView, tbSearch)

        SetActiveDocument()

        Busy(False)
    End Sub


    ''' <summary>
    ''' Loads all four document types from the cache. Names that are resource keys are resolved in
    ''' the table itself, so the [Name] LIKE search in ShowDocuments matches the displayed text
    ''' rather than the key.
    ''' </summary>
    Private Sub LoadDocumentsTable()

        m_documentsTable = m_cache.CacheTable( _
            PrintCenter.TExternalElementType.CrystalDocument, _
            PrintCenter.TExternalElementType.ExcelDocument, _
            PrintCenter.TExternalElementType.UserReportsDocument, _
            PrintCenter.TExternalElementType.ExternalApplication)

        If m_documentsTable.Columns.Contains("Name") Then
            For Each row As DataRow In m_documentsTable.Rows
                If CStr(row("Name")).StartsWith("str") Then
                    row("Name") = Telbebex.Resources.Dictionary.GetResource(CStr(row("Name")))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Saves the same four controls, in the same order, that Load restores from this file.
    ''' </summary>
    Private Sub DocumentSelectionForm_Closing() Handles MyBase.Closing
        Serialization.Save("DocumentSelectionForm.dat", Me, cmbDocumentsType, _
            cmbVisualStyle, chbTreeView, tbSearch)
    End Sub

    Private Sub Combos_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
     cmbDocumentsType.SelectedIndexChanged, _
     cmbVisualStyle.SelectedIndexChanged

        ' Ignored until Load has finished filling the controls.
        If Not m_firstLoadFlag Then
            ShowDocuments()
        End If

    End Sub

    Private Sub tvDocuments_AfterCollapseExpand(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.TreeViewEventArgs) _
            Handles tvDocuments.AfterCollapse, tvDocuments.AfterExpand

        ' Keeps the node icon in step with expansion: 1 when open, 0 when closed.
        If e.Node.IsExpanded Then
            e.Node.ImageIndex = 1
        Else
            e.Node.ImageIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' For a leaf, shows its description and sets the selected image to the same per-type image
    ''' FillTree used, so the icon does not change on selection. For a folder, clears the
    ''' description and keeps its open or closed image.
    ''' </summary>
    Private Sub tvDocuments_AfterSelect(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDocuments.AfterSelect
        If Not e.Node.Tag Is Nothing Then
            Dim details As PrintCenter.DocumentDetails = CType(e.Node.Tag, _
                                                          PrintCenter.DocumentDetails)
            lblDescription.Text = details.Description
            Select Case details.DocumentType
                Case PrintCenter.TExternalElementType.CrystalDocument
                    e.Node.SelectedImageIndex = 3
                Case PrintCenter.TExternalElementType.ExcelDocument
                    e.Node.SelectedImageIndex = 2
                Case PrintCenter.TExternalElementType.ExternalApplication
                    e.Node.SelectedImageIndex = 4
                Case PrintCenter.TExternalElementType.UserReportsDocument
                    e.Node.SelectedImageIndex = 5
            End Select
        Else
            lblDescription.Text = String.Empty
            If e.Node.IsExpanded Then
                e.Node.SelectedImageIndex = 1
            Else
                e.Node.SelectedImageIndex = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only leaves set the result and close the dialog; double-clicking a folder leaves the dialog
    ''' open.
    ''' </summary>
    Private Sub tvDocuments_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As _
     System.Windows.Forms.TreeNodeMouseClickEventArgs) _
                Handles tvDocuments.NodeMouseDoubleClick

        If Not e.Node.Tag Is Nothing Then
            If Not tvDocuments.SelectedNode Is Nothing Then
                m_documentDetails = SetDocumentDetails(CType(e.Node.Tag, _
                 PrintCenter.DocumentDetails))
            End If
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub tvExtApplications_NodeMouseDoubleClick(ByVal sender As Object, _
       ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) _
            Handles tvExtApplications.NodeMouseDoubleClick

        If Not e.Node.Tag Is Nothing Then

            If Not tvExtApplications.SelectedNode Is Nothing Then
                m_documentDetails = SetDocumentDetails(CType(e.Node.Tag, _
                 PrintCenter.DocumentDetails))
            End If

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Reads the selection from whichever tab is showing. DialogResult becomes OK only when a leaf
    ''' is selected, and the form closes in every case.
    ''' </summary>
    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles btnLoad.Click

        If ctrlTabDocuments.SelectedIndex = 0 Then
            If Not tvDocuments.SelectedNode Is Nothing AndAlso _
               Not tvDocuments.SelectedNode.Tag Is Nothing Then
                m_documentDetails = SetDocumentDetails( _
                     CType(tvDocuments.SelectedNode.Tag, _
                     PrintCenter.DocumentDetails))
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If

        Else
            If Not tvExtApplications.SelectedNode Is Nothing AndAlso _
               Not tvExtApplications.SelectedNode.Tag Is Nothing Then
                m_documentDetails = _
                     SetDocumentDetails(CType(tvExtApplications.SelectedNode.Tag, _
                     PrintCenter.DocumentDetails))

                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If

        End If
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes without touching m_documentDetails or DialogResult.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles btnCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Switching between the flat and nested layouts needs a full rebuild, since FillTree reads the
    ''' mode only while adding nodes.
    ''' </summary>
    Private Sub chbTreeView_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles chbTreeView.CheckedChanged

        If Not m_firstLoadFlag Then
            ShowDocuments()
        End If

    End Sub

    ''' <summary>
    ''' Compared with the last trimmed text, so typing spaces at either end does not rebuild the
    ''' tree.
    ''' </summary>
    Private Sub tbSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbSearch.TextChanged
        If tbSearch.Text.Trim <> m_filter Then
            ShowDocuments()
            m_filter = tbSearch.Text.Trim
        End If
    End Sub

    ''' <summary>
    ''' Pressing Ctrl+Shift+F8 on the documents tab with a node selected shows that node's Path in a
    ''' message box.
    ''' </summary>
    Private Sub DocumentSelectionForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.F8 AndAlso ctrlTabDocuments.SelectedTab Is tabDocuments AndAlso tvDocuments.SelectedNode IsNot Nothing Then
            Dim doc As PrintCenter.DocumentDetails = CType(tvDocuments.SelectedNode.Tag, PrintCenter.DocumentDetails)
            MIMessageBox.Show(doc.Path, "Document file path:")

        End If
    End Sub

#End Region

End Class
