' Brings the print-center configuration DataSet up to the current assembly version. Convert does
' one of two things. With no DataSet, it builds one from the embedded default XML for the active
' country and moves the legacy printer and report settings from the PrintController string into
' Document and Printer rows. With an existing DataSet, it walks a chain of version steps, each of
' which adds or renames Document rows for particular countries. Document and Printer rows are
' linked through Document_Id. Changed reports whether anything was modified, and messages from the
' initial migration collect in ConversionLog.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports Telbebex.Common.CommonModule
Imports TDocumentAction = Telbebex.PrintCenter.TDocumentAction
Imports TExternalElementType = Telbebex.PrintCenter.TExternalElementType

Namespace Documents.PrintCenter

    ''' <summary>
    ''' Construct with an existing DataSet or Nothing, call Convert, then read ConfigDataset and
    ''' Changed; this object owns the DataSet and disposes it.
    ''' </summary>
    Public Class Conversion
        Implements IDisposable

        ''' <summary>
        ''' Messages are appended with vbCrLf and never cleared, so a second Convert call adds to
        ''' the log of the first.
        ''' </summary>
        Private m_log As String
        ''' <summary>
        ''' Cleared at the start of Convert and set by every step that modifies the DataSet.
        ''' </summary>
        Private m_changeFlag As Boolean
        Private m_config As Setup.Configuration
        ''' <summary>
        ''' Nothing means there is no configuration yet; InitialConversion then replaces this field
        ''' with a new DataSet.
        ''' </summary>
        Private m_dsConfig As DataSet

        Private Structure PrinterCopiesPair
            Private printerName As String
            Private copies As Integer
        End Structure

#Region "Public Properties"
        Public ReadOnly Property ConversionLog As String
            Get
                Return m_log
            End Get
        End Property

        Public ReadOnly Property Changed As Boolean
            Get
                Return m_changeFlag
            End Get
        End Property

        Public ReadOnly Property ConfigDataset As DataSet
            Get
                Return m_dsConfig
            End Get
        End Property
#End Region

#Region "Public Methods"

        ''' <summary>
        ''' dsConfig may be Nothing. config supplies the country, application path, document style,
        ''' preview flag and legacy printer string used by the steps below.
        ''' </summary>
        Public Sub New(dsConfig As DataSet, config As Setup.Configuration)
            m_config = config
            m_dsConfig = dsConfig
        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The dataset is disposed even when it came from the constructor. Do not use
                    ' ConfigDataset after Dispose. There is none when Convert did not build one.
                    If m_dsConfig IsNot Nothing Then m_dsConfig.Dispose()
                End If
            End If
            ' Set outside the If, so later calls do nothing.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

        ''' <summary>
        ''' The version steps are separate Ifs, not ElseIf, so one call carries the data through
        ''' every later step. For example, a stored "3.07.031" becomes 3.07.032 with no change, then
        ''' runs ConvertTo_3_07_033, skips to 3.07.034, runs the 035 and 036 steps and ends with the
        ''' version stamped. A version matching no step changes nothing.
        ''' </summary>
        Public Sub Convert()
            m_changeFlag = False
            Try
                If m_dsConfig Is Nothing Then

                    ' Builds the DataSet from scratch, so the version chain below is skipped and
                    ' the result is stamped with the current version directly.
                    InitialConversion()
                    m_changeFlag = True

                    SetConfigVersion(AssemblyVersion)

                Else
                    ' A DataSet without a Properties table is treated as the oldest known version,
                    ' so every step applies to it.
                    Dim sConfigVersion As String = "3.07.028"

                    If m_dsConfig.Tables.Contains("Properties") Then
                        ' Only the first row is read; a Properties table with no rows throws here
                        ' and lands in the handler below.
                        sConfigVersion = CStr(m_dsConfig.Tables("Properties").Rows(0)("Version"))
                    End If

                    If sConfigVersion = "3.07.028" Then
                        ConvertTo_3_07_029()
                        sConfigVersion = "3.07.029"
                        m_changeFlag = True
                    End If


                    If sConfigVersion = "3.07.029" Then
                        ConvertTo_3_07_030()
                        sConfigVersion = "3.07.030"
                        m_changeFlag = True
                    End If


                    If sConfigVersion = "3.07.030" Then
                        ConvertTo_3_07_031()
                        sConfigVersion = "3.07.031"
                        m_changeFlag = True
                    End If

                    ' These steps carry no data change and do not set the flag; they only let the
                    ' chain continue to the next real step.
                    If sConfigVersion = "3.07.031" Then
                        sConfigVersion = "3.07.032"
                    End If

                    If sConfigVersion = "3.07.032" Then
                        ConvertTo_3_07_033()
                        sConfigVersion = "3.07.033"
                        m_changeFlag = True
                    End If

                    If sConfigVersion = "3.07.033" Then
                        sConfigVersion = "3.07.034"
                    End If

                    If sConfigVersion = "3.07.034" Then
                        ConvertTo_3_07_035()
                        sConfigVersion = "3.07.035"
                        m_changeFlag = True
                    End If

                    If sConfigVersion = "3.07.035" Then
                        ConvertTo_3_07_036()
                        sConfigVersion = "3.07.036"
                        m_changeFlag = True
                    End If

                    ' The version is rewritten only when some step changed data. A DataSet that
                    ' only passed no-op steps keeps its old version string and takes the same path
                    ' on the next call.
                    If m_changeFlag Then
                        SetConfigVersion(AssemblyVersion)
                    End If
                End If
            Catch ex As Exception
                ' Any exception is reported and swallowed. Rows changed by earlier steps stay in
                ' the DataSet, the flag keeps its current value and the version is not stamped.
                Controls.ErrorReport.ShowError(ex,
                                                  "Telbebex.Documents.PrintCenter.Conversion.Convert(ByRef dsX As DataSet)", "")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Pads Minor to two digits and Build to three, so assembly version 3.7.36 gives
        ''' "3.07.036", the same form as the strings compared in Convert.
        ''' </summary>
        Public Shared Function AssemblyVersion() As String
            Dim ver As Version = Assembly.GetExecutingAssembly().GetName().Version
            Return ver.Major & "." & Format(ver.Minor, "00") & "." & Format(ver.Build, "000")
        End Function

        ''' <summary>
        ''' Requires m_dsConfig to be set. When the Properties table is missing, it creates one with
        ''' a single Version row, which is the row Convert later reads.
        ''' </summary>
        Private Sub SetConfigVersion(version As String)
            If m_dsConfig.Tables.Contains("Properties") Then
                m_dsConfig.Tables("Properties").Rows(0)("Version") = version
            Else
                Dim xTable As New DataTable("Properties")
                xTable.Columns.Add(New DataColumn("Version", GetType(String)))

                Dim xRow As DataRow = xTable.NewRow()
                xRow("Version") = version
                xTable.Rows.Add(xRow)

                m_dsConfig.Tables.Add(xTable)
            End If
        End Sub

        ''' <summary>
        ''' Migrates the legacy per-operation printer string into Document and Printer rows on top
        ''' of the country's default document list.
        ''' </summary>
        Private Sub InitialConversion()
            ' Maps each entry ID to the node name looked up in the legacy printer string; a value
            ' of 0 means the entry has no legacy settings.
            Dim entryIdToOperType As Dictionary(Of Integer, Integer) = GetEntryIDToOperTypeDictionary()
            Dim dsTemplate As New DataSet()
            dsTemplate.ReadXml(DefaultConfigStream())
            m_dsConfig = dsTemplate.Copy()
            ' The template's Printer rows are dropped so that printer assignments come only from
            ' the legacy settings through AddPrinter and AddDocument.
            If m_dsConfig.Tables.Contains("Printer") Then
                m_dsConfig.Tables("Printer").Clear()
            End If

            ' The configured preview flag chooses the action given to default documents in the
            ' loop below.
            Dim action As Integer = TDocumentAction.Print
            If m_config.PrintPreview Then
                action = TDocumentAction.Preview
            End If

            Dim docStyle As TDocStyles = m_config.DocStyle

            Dim row As DataRow
            For Each row In m_dsConfig.Tables("Document").Rows()
                ' Only documents whose default action is Preview follow the print preview setting.
                ' Other action values are kept.
                If CInt(row("Action")) = TDocumentAction.Preview Then
                    row("Action") = action
                End If
                ' Swaps a "Classic" report for the configured style's variant when that file
                ' exists.
                row("FilePath") = GetStyledDocumentName(CStr(row("FilePath")), docStyle)
            Next

            ''конверсия от настройките използващи ntable към нов таблици
            Dim def_copies As Integer = 1
            Dim allPrinters As String = m_config.PrintController
            Dim curPrinter As String = String.Empty
            Dim rptPath As String = String.Empty
            Dim posStart As Integer = 0
            Dim kvp As KeyValuePair(Of Integer, Integer)

            ' Each entry is handled in its own Try, so bad settings for one entry are logged and
            ' the loop moves on to the next.
            For Each kvp In entryIdToOperType
                Try

                    ' Entries without legacy settings get printer "0" with one copy on their first
                    ' document.
                    If kvp.Value = 0 Then
                        AddPrinter(kvp.Key, "0", 1)
                        Continue For
                    End If


                    ' Takes the text between <N> and </N> for the entry's oper type N in the whole
                    ' PrintController string.
                    Dim entrySettings As String = GetNodeValue(allPrinters, CStr(kvp.Value))

                    If entrySettings = String.Empty Then
                        AddPrinter(kvp.Key, "0", 1)
                        Continue For
                    End If

                    posStart = 0
                    Dim NodeName As String

                    ' Walks the sibling nodes inside the entry's node. It reads the name up to the
                    ' first ">", handles the node, then jumps past its own closing tag, so a name
                    ' that comes twice gives each node its value. It stops at blank text or text
                    ' that does not start with "<".
                    Do While entrySettings.Substring(posStart).Trim <> String.Empty And entrySettings.Substring(posStart).StartsWith("<")
                        ' Takes the text between "<" and the first ">". For
                        ' "<Sum>x</Sum><HP>2</HP>" at posStart 0, IndexOf(">") is 4, so
                        ' Substring(1, 3) gives "Sum".
                        NodeName = entrySettings.Substring(posStart + 1, entrySettings.Substring(posStart).IndexOf(">") - 1)

                        Select Case NodeName
                            Case "Sum"
                                ' A Sum node adds neither a document nor a printer.
                                curPrinter = String.Empty

                            Case "Value"
                                ' GetNodeValue searches from posStart, so it reads the node now
                                ' being visited, not an earlier one with the same name.
                                rptPath = GetNodeValue(entrySettings.Substring(posStart), NodeName).Trim
                                If rptPath = String.Empty Then Exit Select
                                ' Value nodes become ExcelDocument rows and CustomRpt nodes become
                                ' CrystalDocument rows, each only if the file exists. Each gets
                                ' its own default Printer row.
                                AddDocument(kvp.Key, rptPath, TExternalElementType.ExcelDocument)

                            Case "CustomRpt"
                                rptPath = GetNodeValue(entrySettings.Substring(posStart), NodeName).Trim
                                If rptPath = String.Empty Then Exit Select
                                AddDocument(kvp.Key, rptPath, TExternalElementType.CrystalDocument)
                            Case Else
                                ' Any other node name is taken as a printer name whose value is
                                ' the copy count.
                                curPrinter = NodeName
                                ' Non-numeric text makes CInt throw, which logs the message and
                                ' skips the rest of this entry's nodes. A count of zero or less
                                ' adds no printer.
                                def_copies = CInt(GetNodeValue(entrySettings.Substring(posStart), NodeName).Trim)
                                ' AddPrinter attaches only to documents present at this moment, so
                                ' node order decides which documents receive this printer.
                                If def_copies > 0 Then AddPrinter(kvp.Key, curPrinter, def_copies)
                        End Select
                        ' With "<Sum>x</Sum><HP>2</HP>", "</Sum>" is found at 6 and its length is
                        ' 6, so posStart becomes 12, the start of "<HP>".
                        posStart = entrySettings.IndexOf("</" & NodeName & ">", posStart) + ("</" & NodeName & ">").Length
                    Loop

                Catch ex As Exception
                    ' Only the message is kept; the entry's remaining nodes are not processed.
                    m_log &= ex.Message & vbCrLf
                End Try

            Next

        End Sub

        ''' <summary>
        ''' Looks up the resource named by the country abbreviation plus ".xml" and falls back to
        ''' "BG.xml". It returns Nothing if neither exists or the lookup failed and was reported.
        ''' </summary>
        Public Function DefaultConfigStream() As Stream
            Dim result As Stream = Nothing

            Try
                result = [GetType]().Assembly.GetManifestResourceStream(m_config.ActiveCountryAbbreviation() & ".xml")

                If result Is Nothing Then
                    result = [GetType]().Assembly.GetManifestResourceStream("BG.xml")
                End If
            Catch ex As Exception
                Controls.ErrorReport.ShowError(ex, "Telbebex.Documents.PrintCenter.Conversion.DefaultConfigStream()", "")
            End Try

            Return result
        End Function


#Region "ConvertTo_3_07_0xx"

        ''' <summary>
        ''' Russia and Belarus get a PurchasePriceChange report; other countries are left unchanged.
        ''' </summary>
        Private Sub ConvertTo_3_07_029()
            Select Case m_config.Country
                Case TCountry.Russia
                    AddDocument("PurchasePriceChange", "PurchasePriceChange.rpt", TExternalElementType.CrystalDocument)
                Case TCountry.Belarus
                    AddDocument("PurchasePriceChange", "PurchasePriceChange.rpt", TExternalElementType.CrystalDocument)
            End Select
        End Sub

        ''' <summary>
        ''' Replaces any style variant of the Offer (Kazakhstan) or Delivery (Belarus) report with
        ''' the country's own report. Rows whose path is not in the list are untouched.
        ''' </summary>
        Private Sub ConvertTo_3_07_030()
            Select Case m_config.Country
                Case TCountry.Kazakhstan
                    ChangeDocument("Offer", _
                                   New String() {"OfferClassic.rpt", "OfferDesertYellow.rpt", "OfferForestGreen.rpt", "OfferLogo.rpt", "OfferMatrix.rpt", "OfferNeutralGray.rpt", "OfferSpecial.rpt", "OfferTurquoiseBlue.rpt", "OfferVolcanoRed.rpt"}, _
                                   "OfferKazakhstan.rpt", _
                                   TExternalElementType.CrystalDocument)
                Case TCountry.Belarus
                    ChangeDocument("Delivery", _
                                   New String() {"PurchaseReceiptClassic.rpt", "PurchaseReceiptDesertYellow.rpt", "PurchaseReceiptForestGreen.rpt", "PurchaseReceiptLogo.rpt", "PurchaseReceiptMatrix.rpt", "PurchaseReceiptNeutralGray.rpt", "PurchaseReceiptSpecial.rpt", "PurchaseReceiptTurquoiseBlue.rpt", "PurchaseReceiptVolcanoRed.rpt"}, _
                                   "PurchaseReceiptBelarus.rpt", _
                                   TExternalElementType.CrystalDocument)
            End Select
        End Sub

        ''' <summary>
        ''' Armenia gets its own credit and expense order reports in place of the generic ones.
        ''' </summary>
        Private Sub ConvertTo_3_07_031()
            Select Case m_config.Country
                Case TCountry.Armenia
                    ChangeDocument("CashBookCreditOrder", _
                                   New String() {"CreditOrder.rpt"}, _
                                   "CreditOrderArmenia.rpt", _
                                   TExternalElementType.CrystalDocument)
                    ChangeDocument("CashBookExpenseOrder", _
                                   New String() {"ExpenseOrder.rpt"}, _
                                   "ExpenseOrderArmenia.rpt", _
                                   TExternalElementType.CrystalDocument)
            End Select
        End Sub

        ''' <summary>
        ''' Every country gets both received-note entries: Moldova with its own reports, all others
        ''' with the classic report used for both.
        ''' </summary>
        Private Sub ConvertTo_3_07_033()
            Select Case m_config.Country
                Case TCountry.Moldova
                    AddDocument("ReceivedCreditNote", _
                                   "InvoiceNIR3ReturnToSupplier.rpt", _
                                   TExternalElementType.CrystalDocument)
                    AddDocument("ReceivedDebitNote", _
                                   "InvoiceNIR3ver2.rpt", _
                                   TExternalElementType.CrystalDocument)
                Case Else
                    AddDocument("ReceivedCreditNote", _
                                   "ReceivedDebitCreditNoteClassic.rpt", _
                                   TExternalElementType.CrystalDocument)
                    AddDocument("ReceivedDebitNote", _
                                   "ReceivedDebitCreditNoteClassic.rpt", _
                                   TExternalElementType.CrystalDocument)
            End Select

        End Sub

        ''' <summary>
        ''' Russia gets new Order and Invoice reports and Armenia a new Invoice report; each
        ''' replaces only the listed old file name.
        ''' </summary>
        Private Sub ConvertTo_3_07_035()
            Select Case m_config.Country
                Case TCountry.Russia
                    ChangeDocument("Order", _
                                   New String() {"OrderClassic.rpt"}, _
                                   "OrderRussia.rpt", _
                                   TExternalElementType.CrystalDocument)
                    ChangeDocument("Invoice", _
                                   New String() {"InvoiceRussia.rpt"}, _
                                   "InvoiceRussia_v3.rpt", _
                                   TExternalElementType.CrystalDocument)
                Case TCountry.Armenia
                    ChangeDocument("Invoice", _
                                   New String() {"InvoiceClassic.rpt"}, _
                                   "InvoiceArmenia.rpt", _
                                   TExternalElementType.CrystalDocument)
            End Select
        End Sub

        ''' <summary>
        ''' For Moldova, Delivery rows pointing at the Romanian sale receipt are moved to the
        ''' Romanian invoice report.
        ''' </summary>
        Private Sub ConvertTo_3_07_036()
            Select Case m_config.Country
                Case TCountry.Moldova
                    ChangeDocument("Delivery", _
                                   New String() {"SaleReceiptRomania.rpt"}, _
                                   "InvoiceNIRRomania.rpt", _
                                   TExternalElementType.CrystalDocument)
            End Select
        End Sub

#End Region


#Region "Private Methods"

        ''' <summary>
        ''' Resolves the key through the embedded entry list and adds a Preview document with one
        ''' default Printer row. Unlike the Integer overload, it does not check that the file
        ''' exists. An unknown key stores EntryID -1.
        ''' </summary>
        Private Sub AddDocument(ByVal entryKey As String, _
                                ByVal documentName As String, _
                                ByVal documentType As TExternalElementType)

            Dim entryID As Integer = GetEntryID(entryKey)

            Dim dRow As DataRow
            dRow = m_dsConfig.Tables("Document").NewRow
            dRow("FilePath") = documentName
            dRow("Type") = CStr(documentType)
            dRow("EntryID") = entryID
            dRow("UserID") = 0
            dRow("Action") = CInt(TDocumentAction.Preview)
            m_dsConfig.Tables("Document").Rows.Add(dRow)

            dRow = m_dsConfig.Tables("Printer").NewRow
            ' Takes Document_Id from the last Document row, which is the one just added, once the
            ' table has given it its value on Rows.Add.
            dRow("Document_Id") = m_dsConfig.Tables("Document").Rows( _
                                         m_dsConfig.Tables("Document").Rows.Count - 1)("Document_Id")
            dRow("Path") = "0"
            dRow("Copies") = 1
            m_dsConfig.Tables("Printer").Rows.Add(dRow)
        End Sub

        ''' <summary>
        ''' Changes the document File Path
        ''' </summary>
        Private Sub ChangeDocument(ByVal entryKey As String, _
                                ByVal documentNameOld As String, _
                                ByVal documentNameNew As String, _
                                 ByVal documentTypeNew As TExternalElementType)


            ' FilePath must match exactly, including case. Every row of the entry with that path
            ' changes, whatever its UserID.
            Dim entryID As Integer = GetEntryID(entryKey)

            For Each dRow As DataRow In m_dsConfig.Tables("Document").Rows
                If CInt(dRow("EntryID")) = entryID AndAlso _
                    CStr(dRow("FilePath")) = documentNameOld Then

                    dRow("FilePath") = documentNameNew
                    dRow("Type") = CInt(documentTypeNew)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Changes the document File Path
        ''' </summary>
        Private Sub ChangeDocument(ByVal entryKey As String, _
                                   ByVal documentsOld As String(), _
                                   ByVal documentNameNew As String, _
                                   ByVal documentTypeNew As TExternalElementType)


            ' Each row is compared against every old name. For Kazakhstan's Offer, a row holding
            ' "OfferLogo.rpt" becomes "OfferKazakhstan.rpt".
            Dim entryID As Integer = GetEntryID(entryKey)
            Dim i As Integer
            For Each dRow As DataRow In m_dsConfig.Tables("Document").Rows
                For i = 0 To documentsOld.Length - 1
                    If CInt(dRow("EntryID")) = entryID AndAlso
                    CStr(dRow("FilePath")) = documentsOld(i) Then
                        dRow("FilePath") = documentNameNew
                        dRow("Type") = CInt(documentTypeNew)
                    End If
                Next
            Next
        End Sub

        Private Sub DeleteDocument(ByVal entryKey As String, ByVal documentName As String)
            For i As Integer = 0 To m_dsConfig.Tables("Documents").Rows.Count - 1
                If CBool(m_dsConfig.Tables("Documents").Rows(i)("FilePath")) Then
                    m_dsConfig.Tables("Documents").Rows(i).Delete()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads the embedded entry list again on every call, filters its Entry table by Key and
        ''' returns the first match's ID, or -1 when none matches.
        ''' </summary>
        Private Function GetEntryID(ByVal key As String) As Integer
            Dim entryID As Integer = -1
            Dim dt As DataTable
            Dim dv As DataView
            Dim xmlStream As Stream
            Dim ds As New DataSet()

            xmlStream = [GetType]().Assembly.GetManifestResourceStream("EntryPoints.xml")
            ds.ReadXml(xmlStream)
            dt = ds.Tables("Entry")
            dv = New DataView(dt)
            dv.RowFilter = "Key = '" & key & "'"
            If dv.Count > 0 Then
                entryID = CInt(dv(0).Row("ID"))
            End If
            xmlStream.Close()
            ds.Dispose()

            Return entryID
        End Function

        ''' <summary>
        ''' Example: "InvoiceClassic.rpt" with ForestGreen loses ".rpt", then "Classic", becomes
        ''' "InvoiceForestGreen.rpt", and is used only if that file exists in the Documents folder;
        ''' otherwise the original name is returned.
        ''' </summary>
        Private Function GetStyledDocumentName(ByVal documentName As String, ByVal documentStyle As TDocStyles) As String
            Dim resultName As String = documentName

            ' Acts only when the style is not Classic and the name contains "classic" in any case.
            If Not (documentStyle = TDocStyles.Classic OrElse Not documentName.ToLower.Contains("classic")) Then
                Dim sName As String = String.Empty

                Select Case documentStyle
                    Case TDocStyles.DesertYellow
                        sName = "DesertYellow"
                    Case TDocStyles.ForestGreen
                        sName = "ForestGreen"
                    Case TDocStyles.VolcanoRed
                        sName = "VolcanoRed"
                    Case TDocStyles.TurquoiseBlue
                        sName = "TurquoiseBlue"
                    Case TDocStyles.NeutralGray
                        sName = "NeutralGray"
                    Case TDocStyles.Logo
                        sName = "Logo"
                    Case TDocStyles.Matrix
                        sName = "Matrix"
                    Case TDocStyles.Special
                        sName = "Special"
                End Select

                ' Assumes a four-character extension such as ".rpt".
                documentName = documentName.Substring(0, documentName.Length - 4)
                ' A name with "classic" elsewhere than just before the extension comes back
                ' unchanged. A style missing from the Select leaves sName empty, giving for
                ' example "Invoice.rpt".
                If documentName.ToLower.EndsWith("classic") Then
                    documentName = documentName.Substring(0, documentName.Length - 7)
                    documentName = documentName & sName
                End If
                documentName = documentName & ".rpt"

                If (File.Exists(FullPath(documentName, TExternalElementType.CrystalDocument))) Then
                    resultName = documentName
                End If
            End If

            Return resultName
        End Function

        ''' <summary>
        ''' Copies the default configuration's Document rows whose OperType equals operType,
        ''' together with their Printer rows, into the current DataSet.
        ''' </summary>
        Private Sub CopyEntrySettingsFromDefault(ByVal operType As Integer)
            Dim xDS As New DataSet()
            xDS.ReadXml(DefaultConfigStream)

            Dim xVDoc As New DataView(xDS.Tables("Document"))
            Dim xVPrinter As New DataView(xDS.Tables("Printer"))
            Dim xRowDoc As DataRow = Nothing
            Dim xRowPrinter As DataRow = Nothing

            xVDoc.RowFilter = "OperType = " & CStr(operType)
            If xVDoc.Count > 0 Then
                For i As Integer = 0 To xVDoc.Count - 1
                    xRowDoc = m_dsConfig.Tables("Document").NewRow
                    xRowDoc("EntryID") = xVDoc(i)("EntryID")
                    xRowDoc("FilePath") = xVDoc(i)("FilePath")
                    xRowDoc("Type") = xVDoc(i)("Type")
                    xRowDoc("Action") = xVDoc(i)("Action")
                    xRowDoc("UserID") = xVDoc(i)("UserID")
                    m_dsConfig.Tables("Document").Rows.Add(xRowDoc)

                    ' The filter uses the template's Document_Id, while the copies below point to
                    ' the Document_Id of the new row.
                    xVPrinter.RowFilter = "Document_Id = " & CStr(xVDoc(i)("Document_Id"))
                    For j As Integer = 0 To xVPrinter.Count - 1
                        xRowPrinter = m_dsConfig.Tables("Printer").NewRow
                        xRowPrinter("Path") = xVPrinter(j)("Path")
                        xRowPrinter("Copies") = xVPrinter(j)("Copies")
                        xRowPrinter("Document_Id") = xRowDoc("Document_Id")
                        m_dsConfig.Tables("Printer").Rows.Add(xRowPrinter)
                    Next
                Next
            End If

            xVDoc.Dispose()
            xVPrinter.Dispose()

            xDS.Clear()
            xDS.Dispose()
        End Sub

        ''' <summary>
        ''' Returns the text between the first "&lt;nodeName&gt;" and the first "&lt;/nodeName&gt;"
        ''' in source. For "&lt;Sum&gt;5&lt;/Sum&gt;", posStart is 5 and posEnd is 6, giving "5".
        ''' </summary>
        Private Function GetNodeValue(ByVal source As String, ByVal nodeName As String) As String
            Dim result As String = String.Empty

            Dim posStart As Integer = 0
            Dim posEnd As Integer = 0

            ' The Contains test looks for the bare name, not the tag. When the opening tag comes
            ' after the closing tag, posStart exceeds posEnd and the result stays empty.
            If source.Contains(nodeName) Then
                posStart = source.IndexOf("<" & nodeName & ">") + ("<" & nodeName & ">").Length
                posEnd = source.IndexOf("</" & nodeName & ">")


                If posStart <= posEnd Then
                    result = source.Substring(posStart, posEnd - posStart)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Adds a Preview document with printer "0" and one copy, but only if the file exists in
        ''' the folder for its type. Otherwise the missing path goes to the log.
        ''' </summary>
        Private Sub AddDocument(ByVal entryID As Integer, ByVal documentPath As String, ByVal type As TExternalElementType)
            If File.Exists(FullPath(documentPath, type)) Then
                Dim xRowDoc As DataRow = Nothing
                Dim xRowPrinter As DataRow = Nothing
                Dim xAction As Integer = TDocumentAction.Preview

                xRowDoc = m_dsConfig.Tables("Document").NewRow
                xRowDoc("EntryID") = CStr(entryID)
                xRowDoc("FilePath") = documentPath
                xRowDoc("Type") = CInt(type)
                xRowDoc("Action") = CStr(xAction)
                xRowDoc("UserID") = CStr(0)
                m_dsConfig.Tables("Document").Rows.Add(xRowDoc)

                xRowPrinter = m_dsConfig.Tables("Printer").NewRow
                xRowPrinter("Path") = "0"
                xRowPrinter("Copies") = 1
                ' Document_Id is read after the row is added, so the Printer row points at the
                ' value the table gave the new document.
                xRowPrinter("Document_Id") = xRowDoc("Document_Id")
                m_dsConfig.Tables("Printer").Rows.Add(xRowPrinter)
            Else
                m_log &= "Can't find document : " & documentPath & vbCrLf
            End If
        End Sub

        ''' <summary>
        ''' The first document of the entry, in DataView order, gets the given printer and copies;
        ''' every other document of that entry gets "0" and one copy. If the entry has no documents,
        ''' the setting is dropped.
        ''' </summary>
        Private Sub AddPrinter(ByVal entryID As Integer, ByVal printerName As String, ByVal copies As Integer)
            Dim xDoc As New DataView(m_dsConfig.Tables("Document"))
            Dim xRowPrinter As DataRow = Nothing
            xDoc.RowFilter = "EntryID = " & CStr(entryID)
            If xDoc.Count > 0 Then
                For i As Integer = 0 To xDoc.Count - 1
                    xRowPrinter = m_dsConfig.Tables("Printer").NewRow
                    xRowPrinter("Document_Id") = xDoc(i)("Document_Id")
                    If i = 0 Then
                        xRowPrinter("Path") = printerName
                        xRowPrinter("Copies") = copies
                    Else
                        xRowPrinter("Path") = "0"
                        xRowPrinter("Copies") = 1
                    End If

                    m_dsConfig.Tables("Printer").Rows.Add(xRowPrinter)
                Next
            End If
            xDoc.Dispose()

        End Sub

        ''' <summary>
        ''' "0" is accepted without lookup. Any other name must equal an installed printer name
        ''' exactly.
        ''' </summary>
        Private Function ContainsPrinter(ByVal printerName As String) As Boolean
            Dim result As Boolean = False

            If printerName = "0" Then
                result = True
            Else
                For Each s As String In PrinterSettings.InstalledPrinters
                    If s = printerName Then
                        result = True
                        Exit For
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' A fixed table from entry ID to legacy oper type. Several IDs share one value, and 0
        ''' marks entries without legacy settings.
        ''' </summary>
        Private Function GetEntryIDToOperTypeDictionary() As Dictionary(Of Integer, Integer)
            Dim res As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
            res.Add(1, 1)
            res.Add(2, 2)
            res.Add(3, 3)
            res.Add(4, 4)
            res.Add(5, 5)
            res.Add(6, 5)
            res.Add(7, 0)
            res.Add(8, 7)
            res.Add(9, 11)
            res.Add(10, 12)
            res.Add(11, 13)
            res.Add(12, 14)
            res.Add(13, 15)
            res.Add(14, 2)
            res.Add(15, 17)
            res.Add(16, 19)
            res.Add(17, 28)
            res.Add(18, 34)
            res.Add(19, 101)
            res.Add(20, 0)
            res.Add(21, 0)
            res.Add(22, 0)
            res.Add(23, 0)
            res.Add(24, 0)
            res.Add(25, 0)
            res.Add(26, 0)
            res.Add(27, 0)
            res.Add(28, 0)
            res.Add(29, 0)
            res.Add(30, 0)
            res.Add(31, 0)
            res.Add(32, 0)
            res.Add(33, 0)
            res.Add(34, 0)
            res.Add(35, 0)
            res.Add(36, 0)
            res.Add(37, 0)
            res.Add(38, 0)
            Return res
        End Function

        ''' <summary>
        ''' Picks the Documents, Templates or UsersReports folder under ApplicationPath by type. For
        ''' any other type, result stays empty and the file name is returned alone.
        ''' </summary>
        Private Function FullPath(ByVal fileName As String, ByVal type As TExternalElementType) As String
            Dim result As String = String.Empty
            Dim sPath As String = m_config.ApplicationPath

            Select Case type
                Case TExternalElementType.CrystalDocument
                    result = Path.Combine(sPath, "Documents")
                Case TExternalElementType.ExcelDocument
                    result = Path.Combine(sPath, "Templates")
                Case TExternalElementType.UserReportsDocument
                    result = Path.Combine(sPath, "UsersReports")
            End Select
            result = Path.Combine(result, fileName)

            Return result
        End Function

#End Region

    End Class
End Namespace
