Imports System.IO
Imports Telbebex.Common.CommonModule
Imports Telbebex.Documents.PrintCenter
Imports Telbebex.PrintCenter

''' <summary>
''' User reports: their details in the document cache, and user report documents printed and
''' previewed by PrintCenter in print mode from the shipped Sales by Partner report.
''' </summary>
Public Class UserReportTests

    ''' <summary>
    ''' The cache reads Application.StartupPath\UsersReports, which under the test host is the
    ''' host's own folder (the .NET SDK's TestHostNetFramework), not this output folder. The shipped
    ''' files are copied there for the run under other names: rows of the shipped names would come
    ''' from the default cache without reading the files. Their details must be the default rows'.
    ''' </summary>
    <Fact>
    Public Sub CacheRecordsUserReportDocumentsAndPlainReportsWithTheShippedDetails()
        NewDatabase()
        Dim folder As String = Path.Combine(Application.StartupPath, "UsersReports")
        Dim created As Boolean = Not Directory.Exists(folder)
        Dim files As String() = {"SalesByPartner.xml", "SalesByPartner.rpt", "StockList.mur"}
        Directory.CreateDirectory(folder)
        Try
            For Each name As String In files
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UsersReports", name), Path.Combine(folder, "Test" & name), True)
            Next
            Dim shipped As New DataSet
            shipped.ReadXml(GetType(PrintCenter).Assembly.GetManifestResourceStream("DefaultDocumentDetailsCache.xml"))
            Using cache As New DocumentDetailsCache
                Dim table As DataTable = cache.CacheTable()
                For Each name As String In {"SalesByPartner.xml", "StockList.mur"}
                    Dim expected As DataRow = shipped.Tables("Documents").Select("Path = '" & name & "'").Single()
                    Dim read As DataRow = table.Rows.Find("Test" & name)
                    For Each column As String In {"Name", "Group", "Description", "DocumentType", "Country", "VisualStyle", "DatabaseType", "UserLevel", "NoFilters"}
                        Assert.Equal(expected(column).ToString(), read(column).ToString(), ignoreCase:=True)
                    Next
                Next
                Assert.Equal("Telbebex", table.Rows.Find("TestStockList.mur")("Author"))
                Assert.Equal(TExternalElementType.UsersReport, cache.DocumentDetails("TestStockList.mur").DocumentType)
            End Using
        Finally
            For Each name As String In files
                File.Delete(Path.Combine(folder, "Test" & name))
            Next
            If created Then Directory.Delete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' A plain user report without name, group and country, read again once changed, in a culture
    ''' whose calendar is not the Gregorian one.
    ''' </summary>
    <Fact>
    Public Sub CacheLooksUpAReportWithoutDetailsAndReadsItAgainOnceChanged()
        NewDatabase()
        Dim folder As String = Path.Combine(Application.StartupPath, "UsersReports")
        Dim created As Boolean = Not Directory.Exists(folder)
        Dim file As String = Path.Combine(Directory.CreateDirectory(folder).FullName, "TestPlain.mur")
        Dim write = Sub(name As String) IO.File.WriteAllText(file, "<UserReport>" & name & "<DatabaseType>-1</DatabaseType><UserLevel>0</UserLevel><NoFilters>false</NoFilters></UserReport>")
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            Dim looked As New List(Of String)
            Dim lookUp = Sub()
                             Using cache As New DocumentDetailsCache
                                 Dim details = cache.DocumentDetails("TestPlain.mur")
                                 looked.Add(details.Name & "|" & details.Group & "|" & details.Country)
                             End Using
                         End Sub
            write("")
            Assert.Empty(Answering(lookUp))
            write("<Name>Second</Name>")
            IO.File.SetLastWriteTime(file, Date.Now.AddMinutes(1))
            Assert.Empty(Answering(lookUp))
            Assert.Equal({"||", "Second||"}, looked)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            IO.File.Delete(file)
            If created Then Directory.Delete(folder)
        End Try
    End Sub

    <Fact>
    Public Sub PrintAsksThePeriodAndPrintsTheSalesOfItWithTheCopies()
        Using center = NewCenter(Document(TDocumentAction.Print, False, "Front*2"))
            ' Cancelling the filter dialog prints nothing.
            Assert.Equal({"Sales by Partner"}, Answering(Sub() center.Print(2)))
            Assert.Empty(CrystalDocumentTests.Printed("Front"))
            Answering(Sub() center.Print(2),
                      Function(dialog)
                          Dim inputs As TextBox() = dialog.Controls(0).Controls.OfType(Of TextBox)().ToArray()
                          Assert.Equal({"2000-01-01", "2099-12-31"}, inputs.Select(Function(i) i.Text).ToArray())
                          inputs(0).Text = "2026-03-01"
                          inputs(1).Text = "2026-03-31"
                          dialog.AcceptButton.PerformClick()
                          Return True
                      End Function)
        End Using
        Dim copies As String() = CrystalDocumentTests.Printed("Front")
        Assert.Equal(2, copies.Length)
        Assert.Equal(copies(0), copies(1))
        Assert.Contains("Alpha Ltd  4         10", copies(0))
        Assert.DoesNotContain("Beta Ltd", copies(0))
    End Sub

    <Fact>
    Public Sub PreviewSkipsTheFilterDialogOnlyForADocumentWithNoFilters()
        Using center = NewCenter(Document(TDocumentAction.Preview, True, "Front*1"), Document(TDocumentAction.Preview, False, "Front*1"))
            Dim windows As New List(Of String)
            Dim viewerText As String = Nothing
            Answering(Sub() center.Print(2),
                      Function(window)
                          windows.Add(window.GetType().Name)
                          If TypeOf window Is CrystalReportsForm Then viewerText = window.Controls.OfType(Of TextBox)().Single().Text
                          Return False
                      End Function)
            ' The viewer of the first document with the default period, then the second's dialog.
            Assert.Equal({"CrystalReportsForm", "Form"}, windows)
            Assert.Contains("Alpha Ltd", viewerText)
            Assert.Contains("Beta Ltd", viewerText)
        End Using
        Assert.Empty(CrystalDocumentTests.Printed("Front"))
    End Sub

    ''' <summary>
    ''' A print-mode center on a fresh database holding a few sales, whose saved configuration
    ''' holds these documents of the Sale entry (2).
    ''' </summary>
    Private Shared Function NewCenter(ParamArray documents As XElement()) As PrintCenter
        Dim db = NewDatabase()
        db.ExecuteScalar("INSERT INTO partners (ID, Company) VALUES (1, 'Alpha Ltd'), (2, 'Beta Ltd')")
        db.ExecuteScalar("INSERT INTO operations (OperType, Date, PartnerID, Qtty, PriceOut) VALUES (?, ?, 1, 3, 2.5), (?, ?, 1, 1, 2.5), (?, ?, 2, 7, 1), (?, ?, 2, 9, 1)",
                         TOperType.Sale, #3/5/2026 10:00#, TOperType.Sale, #3/31/2026 18:00#,
                         TOperType.Sale, #4/1/2026#, TOperType.ReceiptSupplier, #3/10/2026#)
        Dim config = NewConfiguration(db)
        config.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory
        Dim file = <PrintCenter><%= documents %><Properties><Version><%= Conversion.AssemblyVersion() %></Version></Properties></PrintCenter>
        file.Save(Path.Combine(GetApplicationDataPath(), "PrintCenterConfig" & config.ActiveCountryAbbreviation & ".xml"))
        Return New PrintCenter(New DataSet, db, config)
    End Function

    ''' <summary>
    ''' The Sales by Partner document of the Sale entry for all users; printers as "name*copies".
    ''' </summary>
    Private Shared Function Document(ByVal action As TDocumentAction, ByVal noFilters As Boolean, ParamArray printers As String()) As XElement
        Return <Document><EntryID>2</EntryID><UserID>0</UserID><FilePath>SalesByPartner.xml</FilePath><Type>3</Type><Action><%= CInt(action) %></Action><NoFilters><%= noFilters %></NoFilters>
                   <%= From p In printers Select <Printer><Path><%= p.Split("*"c)(0) %></Path><Copies><%= p.Split("*"c)(1) %></Copies></Printer> %>
               </Document>
    End Function

End Class
