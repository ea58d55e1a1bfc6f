' Shows the rows of a caller-supplied document table whose Action is Choose as checkable tree
' nodes, lets the user pick some for print or preview, and writes the choice back into the table's
' Action column. The caller sets DocumentsTable and EntryID before the form loads. On load the
' nodes are built from the table and the details cache, then check states and window position are
' restored from an XML file kept per EntryID. Print and Preview mark the checked rows and reset
' the rest, Cancel resets every waiting row, and every close writes the current checks and
' position back to that file.
#Region " Imports "

Imports System.Xml
Imports System.IO

Imports Telbebex.Controls
Imports Telbebex.Common
Imports Telbebex.Common.Serialization
Imports Telbebex.Resources
Imports TDocumentAction = Telbebex.PrintCenter.TDocumentAction

#End Region

Namespace Warehouse.Documents.PrintCenter

Public Class ChooseDocumentForm

#Region " Methods "

#Region " Class Methods "

    ''' <summary>
    ''' Rows are read and rewritten in place, so the caller sees the chosen actions in its own table
    ''' after the dialog closes.
    ''' </summary>
    Private m_dtDocuments As DataTable

    Public Property DocumentsTable() As DataTable
        Get
            Return m_dtDocuments
        End Get
        Set(ByVal value As DataTable)
            m_dtDocuments = value
        End Set
    End Property

    ''' <summary>
    ''' Part of the settings file name, so each entry keeps its own saved checks and position. It
    ''' must be set before the form loads.
    ''' </summary>
    Private m_entryID As Integer

    Public WriteOnly Property EntryID() As Integer
        Set(ByVal value As Integer)
            m_entryID = value
        End Set
    End Property

    ' Try and find the document name in resources
    Private Sub LoadDocuments()
        ' Only rows whose Action is Choose become nodes. All other rows are left
        ' untouched, here and in SaveTable.
        For Each dr As DataRow In m_dtDocuments.Rows
            If CInt(dr("Action")) = TDocumentAction.Choose Then
                Dim sDocumentName As String = String.Empty
                Dim visualStyle As TDocStyles

                ' A DocumentName column supplies the display text directly and skips the cache
                ' lookup and the style suffix.
                If m_dtDocuments.Columns.Contains("DocumentName") Then
                    sDocumentName = CStr(dr("DocumentName"))
                Else
                    Dim path As String = CStr(dr("FilePath"))

                    ' A cache entry is used only when it has a non-empty name and a defined style.
                    If m_cache.DocumentDetails(path).Name IsNot Nothing AndAlso
                        m_cache.DocumentDetails(path).Name <> String.Empty AndAlso
                        m_cache.DocumentDetails(path).VisualStyle <> TDocStyles.Undefined Then
                        With m_cache.DocumentDetails(path)
                            sDocumentName = .Name
                            visualStyle = .VisualStyle
                        End With
                        If sDocumentName <> String.Empty Then
                            ' Names beginning with "str" are resource keys resolved through
                            ' Dictionary. Other names are shown as stored.
                            If sDocumentName.StartsWith("str") Then
                                sDocumentName = Dictionary.GetResource(sDocumentName)
                            End If
                        End If

                        ' The style label goes in parentheses after the name, so a ForestGreen
                        ' document named Invoice shows as Invoice followed by the strDocStyle02
                        ' text in parentheses. Styles not listed keep the bare name.
                        Select Case visualStyle
                            Case TDocStyles.DesertYellow
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle01") & ")"

                            Case TDocStyles.ForestGreen
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle02") & ")"

                            Case TDocStyles.VolcanoRed
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle03") & ")"

                            Case TDocStyles.TurquoiseBlue
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle04") & ")"

                            Case TDocStyles.NeutralGray
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle05") & ")"

                            Case TDocStyles.Logo
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle06") & ")"

                            Case TDocStyles.Matrix
                                sDocumentName &= " (" & Dictionary.GetResource("strDocStyle07") & ")"

                            Case TDocStyles.Special
                                sDocumentName &= " (" & Dictionary.GetResource("strSpecial") & ")"
                        End Select
                    End If
                End If

                If visualStyle <> TDocStyles.Undefined Then
                    ' Both image indexes come from the Type column. Name holds the Document_Id as
                    ' the key IsDocumentChecked looks up, and Tag holds the file path that the
                    ' saved settings are matched on.
                    Dim subNode As New TreeNode(sDocumentName, CInt(dr("Type")), CInt(dr("Type")))
                    subNode.Name = CStr(dr("Document_Id"))
                    subNode.Tag = CStr(dr("FilePath"))

                    tvDocuments.Nodes.Add(subNode)
                End If
            End If
        Next
    End Sub

    Private Function IsDocumentChecked(ByVal id As Integer) As Boolean
        Dim result As Boolean = False
        Dim strId As String = CStr(id)

        ' A row whose id has no node, such as one skipped while loading, counts as unchecked.
        If tvDocuments.Nodes.ContainsKey(strId) Then
            If tvDocuments.Nodes(strId).Checked Then
                result = True
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' A checked row gets value, and an unchecked row, or one with no node, gets -1. After this the
    ''' row no longer equals Choose, so a second call skips it.
    ''' </summary>
    Private Sub SaveTable(ByVal value As Integer)
        For Each dr As DataRow In m_dtDocuments.Rows
            If CInt(dr("Action")) = TDocumentAction.Choose Then
                If IsDocumentChecked(CInt(dr("Document_Id"))) Then
                    ' Action is written as a string and read back with CInt, which converts it.
                    dr("Action") = CStr(value)
                Else
                    dr("Action") = CStr(TDocumentAction.None)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Used on cancel: every row still waiting at Choose is set to None, so none of them is printed
    ''' or previewed.
    ''' </summary>
    Private Sub SaveTableWithEmptyDocs()
        For Each dr As DataRow In m_dtDocuments.Rows
            If CInt(dr("Action")) = TDocumentAction.Choose Then
                dr("Action") = CStr(TDocumentAction.None)
            End If
        Next
    End Sub

    Private Sub Serialize()
        Try
            ' The file is named by EntryID and placed under a subfolder named by
            ' SerializationIndex, so each entry has its own file.
            Dim strSerialId As String = "ChooseDocumentForm" & CStr(m_entryID)

            ' Both folders are created on demand, because XmlWriter.Create does not create missing
            ' directories.
            If Not Directory.Exists(SerializationFolder) Then
                Directory.CreateDirectory(SerializationFolder)
            End If
            Dim idx As String = CStr(SerializationIndex)
            If Not Directory.Exists(SerializationFolder & "\" & idx) Then
                Directory.CreateDirectory(SerializationFolder & "\" & idx)
            End If
            Dim strFile As String = SerializationFolder & "\" & idx & "\" & strSerialId
            Dim [set] As New XmlWriterSettings()
            [set].Indent = True
            [set].NewLineOnAttributes = True

            Using wr As XmlWriter = XmlWriter.Create(strFile, [set])
                wr.WriteStartDocument()
                ' The layout is a Form root holding one Location element with X and Y, then one
                ' Document element per node with Path and Checked attributes. Deserialize reads
                ' them in the same order.
                wr.WriteStartElement("Form")    'Save the form location
                wr.WriteStartElement("Location")
                wr.WriteStartAttribute("X")
                wr.WriteValue(CStr(Me.Location.X))
                wr.WriteEndAttribute()
                wr.WriteStartAttribute("Y")
                wr.WriteValue(CStr(Me.Location.Y))
                wr.WriteEndAttribute()
                wr.WriteEndElement()

                For Each subNode As TreeNode In tvDocuments.Nodes
                    wr.WriteStartElement("Document")
                    wr.WriteStartAttribute("Path")  'Save document path
                    wr.WriteValue(CStr(subNode.Tag))
                    wr.WriteEndAttribute()
                    wr.WriteStartAttribute("Checked")   'Save checked state
                    ' CStr of a Boolean gives True or False, which CBool accepts when the value is
                    ' read back.
                    wr.WriteValue(CStr(subNode.Checked))
                    wr.WriteEndAttribute()
                    wr.WriteEndElement()
                Next

                wr.WriteEndElement()
                wr.WriteEndDocument()
            End Using
        Catch ex As Exception
            ' Failures are reported to the user here rather than rethrown, so closing goes on
            ' after a write error.
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.ChooseDocumentForm.Serialize()", "")
        End Try
    End Sub

    Private Sub Deserialize()
        Try
            Dim strSerialId As String = "ChooseDocumentForm" & CStr(m_entryID)
            Dim idx As String = CStr(SerializationIndex)
            Dim strFile As String = SerializationFolder & "\" & idx & "\" & strSerialId
            Dim [set] As New XmlReaderSettings
            [set].ConformanceLevel = ConformanceLevel.Fragment
            [set].IgnoreWhitespace = True
            [set].IgnoreComments = True

            If File.Exists(strFile) Then
                Using rd As XmlReader = XmlReader.Create(strFile, [set])
                    ' ReadToFollowing leaves the reader on the Location element, so the indexer
                    ' reads that element's attributes.
                    rd.ReadToFollowing("Location")
                    Dim x As Integer = CInt(rd("X"))
                    Dim y As Integer = CInt(rd("Y"))
                    ' A saved position is applied only when both coordinates are positive. For
                    ' example, X = 0 and Y = 150 keep the form's current location.
                    If x > 0 AndAlso y > 0 Then
                        Me.Location = New System.Drawing.Point(x, y)
                    End If

                    ' Each saved entry is matched to a node by path. Paths no longer in the list
                    ' are ignored, and nodes without a saved entry keep their current check.
                    While rd.ReadToFollowing("Document")
                        SetNodeCheckedStateByTag(rd("Path"), CBool(rd("Checked")))
                    End While
                End Using
            End If
        Catch ex As Exception
            ErrorReport.ShowError(ex, "Telbebex Warehouse.Documents.PrintCenter.ChooseDocumentForm.Deserialize()", "")
        End Try
    End Sub

    Private Sub SetNodeCheckedStateByTag(ByVal path As String, ByVal value As Boolean)
        ' Only the first node with a matching path is changed.
        For Each subNode As TreeNode In tvDocuments.Nodes
            If CStr(subNode.Tag) = path Then
                subNode.Checked = value
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when no node is checked, including when the list is empty.
    ''' </summary>
    Private Function NoDocumentSelection() As Boolean
        Dim result As Boolean = True

        For Each subNode As TreeNode In tvDocuments.Nodes
            If subNode.Checked Then
                result = False
                Exit For
            End If
        Next

        Return result
    End Function

    Private m_cache As DocumentDetailsCache

#End Region

#End Region

#Region " Event Handlers "
    Private Sub ChooseDocumentForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The cache must exist before LoadDocuments reads it. Deserialize runs last because it
        ' checks nodes that LoadDocuments creates.
        m_cache = New DocumentDetailsCache
        LoadDocuments()
        Deserialize()
    End Sub

    Private Sub ChooseDocumentForm_Closing() Handles Me.Closing
        ' Runs on every close, including those from Print, Preview and Cancel, so checks and
        ' position are saved in each of these cases.
        Serialize()
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click
        ' With nothing checked, the form stays open and the table is left unchanged.
        If NoDocumentSelection() Then
            MIMessageBox.Show(Dictionary.GetResource("strNoSelectedDocumentsWarning"), Dictionary.GetResource("strWarning"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
        Else
            ' The table is updated before DialogResult is set, so a caller that reads it after OK
            ' sees the new actions.
            SaveTable(TDocumentAction.Print)
            Me.DialogResult = Windows.Forms.DialogResult.OK

            Me.Close()
        End If
    End Sub

    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPreview.Click
        If NoDocumentSelection() Then
            MIMessageBox.Show(Dictionary.GetResource("strNoSelectedDocumentsWarning"), Dictionary.GetResource("strWarning"), MIMessageBox.MIMessageBoxButtons.OK, MIMessageBox.MIMessageBoxIcon.Warning)
        Else
            ' Same as Print, but checked rows are marked for preview.
            SaveTable(TDocumentAction.Preview)
            Me.DialogResult = Windows.Forms.DialogResult.OK

            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Esc also reaches here through CancelButton. Closing from the title bar does not, and
        ' leaves the rows at Choose.
        SaveTableWithEmptyDocs()

        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Close()
    End Sub

#End Region

End Class

End Namespace
