Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Telbebex.Common
Imports Telbebex.Common.CommonModule
Imports Telbebex.Documents.PrintCenter
Imports Telbebex.Warehouse.Documents

''' <summary>
''' The print-settings window, the document pickers, external programs, the cache and the conversion.
''' </summary>
Public Class PrintSettingsTests

    ''' <summary>
    ''' External programs are listed under this key, each value named by its display name and
    ''' holding the program's path.
    ''' </summary>
    Private Const ProgramsKey As String = "SOFTWARE\Telbebex\Warehouse Pro\Print Center"

    ''' <summary>
    ''' Runs once before the class is first used, so the variable is set before any test touches the
    ''' registry.
    ''' </summary>
    Shared Sub New()
        ' Mono keeps the machine registry in files; the tests' keys go to a folder of their own.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            ' Set only when the variable is unset, so a path given from outside wins.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "telbebex-tests", "registry"))
        End If
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Writes a program that records its arguments, one a line, registers it under the name and
    ''' runs the action; the registration is removed afterwards.
    ''' </summary>
    Private Shared Sub WithRecorder(ByVal name As String, ByVal action As Action(Of String, String))
        ' Both the recorder script and its output file go in the folder named by XDG_CONFIG_HOME.
        Dim folder As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim program As String = Path.Combine(folder, "recorder.sh")
        Dim record As String = Path.Combine(folder, "arguments.txt")
        ' The script writes each argument in brackets on its own line, which makes empty arguments
        ' and embedded spaces visible. It writes to ".part" first and then renames with mv, so the
        ' final file only ever appears complete.
        File.WriteAllText(program, "#!/bin/sh" & vbLf & "for a in ""$@""; do echo ""[$a]""; done > """ & record & ".part""; mv """ & record & ".part"" """ & record & """" & vbLf)
        ' The script must be executable before the program under test can launch it; WaitForExit
        ' makes sure chmod has finished.
        Process.Start("chmod", "+x """ & program & """").WaitForExit()
        ' Remembers whether the parent key was missing. Cleanup then removes the whole tree only
        ' if this call created it, and otherwise removes only its own value.
        Dim created As Boolean = Registry.LocalMachine.OpenSubKey("SOFTWARE\Telbebex") Is Nothing
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ProgramsKey)
            key.SetValue(name, program)
            ' Flushing writes the value to the registry store before the code under test reads it.
            key.Flush()
        End Using
        Try
            action(program, record)
        Finally
            If created Then
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Telbebex")
            Else
                Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ProgramsKey, True)
                    key.DeleteValue(name)
                    key.Flush()
                End Using
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Polls up to 100 times, 100 ms apart. Because of the rename in the script, a file that exists
    ''' is complete. If the file never appears, an empty array is returned, so the later comparison
    ''' fails instead of hanging.
    ''' </summary>
    Private Shared Function Recorded(ByVal record As String) As String()
        For i As Integer = 1 To 100
            If File.Exists(record) Then Return File.ReadAllLines(record)
            Threading.Thread.Sleep(100)
        Next
        Return New String() {}
    End Function

    ''' <summary>
    ''' Creates the files beside the test host (the program's folder for the cache) that are
    ''' missing, runs the action and deletes the files and folders it created.
    ''' </summary>
    Private Shared Sub WithFiles(ByVal files As String(), ByVal action As Action)
        ' Folders are appended and files are inserted at the front. For "Documents/a.rpt" and then
        ' "Documents/b.rpt" in a new folder, the list becomes b.rpt, a.rpt, Documents, so files
        ' are deleted before their folder, which is then empty.
        Dim created As New List(Of String)
        For Each file As String In files.Select(Function(name) Path.Combine(Application.StartupPath, name))
            ' Only missing folders and files are recorded, so files that were already there
            ' survive the cleanup.
            If Not Directory.Exists(Path.GetDirectoryName(file)) Then created.Add(Directory.CreateDirectory(Path.GetDirectoryName(file)).FullName)
            If Not IO.File.Exists(file) Then
                IO.File.WriteAllText(file, "test")
                created.Insert(0, file)
            End If
        Next
        Try
            action()
        Finally
            ' Anything that is not an existing file is taken to be a created folder; the
            ' non-recursive Directory.Delete needs it to be empty by then.
            created.ForEach(Sub(item) If IO.File.Exists(item) Then IO.File.Delete(item) Else Directory.Delete(item))
        End Try
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' The search goes through nested controls; the index throws if no control has the name.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Shows the window, its messages answered, and selects the operation of the key.
    ''' </summary>
    Private Shared Function ShowOnOperation(ByVal form As PrintController, ByVal key As String) As DataGridView
        ' The window is shown through Answering so that any message raised while it loads is
        ' answered.
        Answering(AddressOf form.Show)
        Dim operations = Find(Of DataGridView)(form, "dgOperations")
        ' Single throws unless exactly one row has the key. Moving the current cell to the row
        ' makes the other grids show that operation.
        operations.CurrentCell = operations.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("clnKey").Value) = key).Cells("clnOperationName")
        Return operations
    End Function

    ''' <summary>
    ''' OnCellDoubleClick is protected, so it is called by reflection. This raises CellDoubleClick
    ''' on column 0 of the row as a user's double-click would.
    ''' </summary>
    Private Shared Sub DoubleClick(ByVal grid As DataGridView, ByVal rowIndex As Integer)
        GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(grid, New Object() {New DataGridViewCellEventArgs(0, rowIndex)})
    End Sub

    Private Shared Function DocumentsOf(ByVal config As DataSet, ByVal entryID As Integer) As DataRow()
        ' EntryID is compared as text, for example "EntryID = '3'".
        Return config.Tables("Document").Select("EntryID = '" & entryID & "'")
    End Function

    ''' <summary>
    ''' A row of the document cache for a file beside the test host, stamped age minutes before the
    ''' file's last change.
    ''' </summary>
    Private Shared Function CacheRow(ByVal file As String, ByVal name As String, ByVal type As Integer, Optional ByVal country As String = "",
                                     Optional ByVal style As Integer = 0, Optional ByVal database As Integer = -1, Optional ByVal age As Integer = 0) As Object()
        ' The stamp is the file's last write time minus age minutes. With age 0 it matches the
        ' file; with age 1 it lies a minute before the change, for example 10:04 for a file
        ' written at 10:05, and the cache counts as out of date.
        Dim changed As Date = IO.File.GetLastWriteTime(Path.Combine(Application.StartupPath, file)).AddMinutes(-age)
        ' The values follow the column order of the embedded cache's Documents table. Only the
        ' file name goes in the first column, and the group and description start empty.
        Return {Path.GetFileName(file), name, "", "", type, country, style, database, 0, changed.ToString("dd.MM.yyyy HH:mm:ss"), "", "false"}
    End Function

    ''' <summary>
    ''' Writes the document cache with a row for each template beside the test host, replaced or
    ''' joined by the given rows.
    ''' </summary>
    Private Shared Sub WriteCache(ByVal version As String, ByVal ParamArray rows As Object()())
        ' Starting from the embedded default keeps its schema and its single properties row, whose
        ' version is then overwritten.
        Dim cache As New DataSet
        cache.ReadXml(GetType(DocumentDetailsCache).Assembly.GetManifestResourceStream("DefaultDocumentDetailsCache.xml"))
        cache.Tables("CacheProperties").Rows(0)("Version") = version
        Dim documents As DataTable = cache.Tables("Documents")
        documents.Clear()
        ' The folder decides the type: Documents gives 0 and takes only .rpt files, Templates
        ' gives 1 and UsersReports gives 3, both taking the four listed extensions. A missing
        ' folder is skipped.
        For Each kind As String In {"Documents", "Templates", "UsersReports"}
            If Not Directory.Exists(Path.Combine(Application.StartupPath, kind)) Then Continue For
            For Each file As String In Directory.GetFiles(Path.Combine(Application.StartupPath, kind))
                If (If(kind = "Documents", {"rpt"}, {"mur", "xml", "xls", "xlsx"})).Any(Function(e) file.EndsWith(e)) Then
                    documents.Rows.Add(CacheRow(Path.Combine(kind, Path.GetFileName(file)), "", If(kind = "Documents", 0, If(kind = "Templates", 1, 3))))
                End If
            Next
        Next
        For Each row As Object() In rows
            ' A given row replaces any row for the same path, which is the file name, so a test
            ' can re-stamp a shipped file.
            documents.Select("Path = '" & CStr(row(0)) & "'").ToList().ForEach(AddressOf documents.Rows.Remove)
            documents.Rows.Add(row)
        Next
        ' The cache is written to the serialization folder of the current index, as
        ' DocumentDescriptionCache.xml.
        Dim folder As String = Path.Combine(Serialization.SerializationFolder, Serialization.SerializationIndex.ToString())
        Directory.CreateDirectory(folder)
        cache.WriteXml(Path.Combine(folder, "DocumentDescriptionCache.xml"))
    End Sub

#End Region

#Region "The window and the pickers"

    <Fact>
    Public Sub PickerAddsAnExternalProgramThatIsSavedWithTwoCopies()
        Dim db = NewDatabase()
        Dim config = NewConfiguration(db)
        ' WithFiles makes sure the default sale report exists beside the test host while the
        ' window runs.
        WithFiles({"Documents/SaleClassic.rpt"},
            Sub() WithRecorder("Test recorder",
                Sub(program, record)
                    Using form As New PrintController(db, config)
                        ' The StockTaking operation has no document yet, so its first document row
                        ' is the new-row placeholder.
                        Dim operations = ShowOnOperation(form, "StockTaking")
                        Dim documents = Find(Of DataGridView)(form, "dgDocuments")
                        Assert.True(documents.Rows(0).IsNewRow)

                        ' The handler ignores windows other than the picker. On the picker it
                        ' opens tab 1 with the external programs, selects the registered recorder
                        ' and presses Load, and it returns whether the recorder was found.
                        Dim seen = Answering(Sub() DoubleClick(documents, 0),
                            Function(window)
                                If Not TypeOf window Is Telbebex.DocumentSelectionForm Then Return False
                                Find(Of TabControl)(window, "ctrlTabDocuments").SelectedIndex = 1
                                Dim programs = Find(Of TreeView)(window, "tvExtApplications")
                                programs.SelectedNode = programs.Nodes.Cast(Of TreeNode).FirstOrDefault(Function(n) n.Text = "Test recorder")
                                Find(Of Button)(window, "btnLoad").PerformClick()
                                Return programs.SelectedNode IsNot Nothing
                            End Function)
                        ' Exactly one window, the picker, is shown.
                        Assert.Equal(1, seen.Count)
                        Assert.Equal("Test recorder", documents.Rows(0).Cells("clnDocumentName").FormattedValue)
                        Dim printers = Find(Of DataGridView)(form, "dgPrinters")
                        ' The copies are edited in the first printer row of the new document
                        ' before the operation changes.
                        printers.CurrentCell = printers.Rows(0).Cells("clnCopies")
                        printers.BeginEdit(True)
                        printers.EditingControl.Text = "2"
                        printers.EndEdit()
                        ' Moving to the first operation commits the new document's edits. The
                        ' action edit below then applies to that operation's document, which the
                        ' reload shows as entry 1.
                        operations.CurrentCell = operations.Rows(0).Cells("clnOperationName")
                        documents.CurrentCell = documents.Rows(0).Cells("clnAction")
                        documents.BeginEdit(True)
                        CType(documents.EditingControl, ComboBox).SelectedIndex = 3
                        documents.EndEdit()
                        ' Validation pushes any pending cell edit into the configuration before
                        ' Save.
                        form.ValidateChildren()
                        ' Save goes through Answering because it may show messages; afterwards the
                        ' window is closed.
                        Answering(Sub() Find(Of Button)(form, "btnSave").PerformClick())
                        Assert.False(form.Visible)
                    End Using

                    ' A new center loads from the saved file, which proves the edits were written.
                    Using center As New Telbebex.PrintCenter(db, config)
                        center.Load()
                        ' The recorder added under StockTaking is stored in entry 3, with the
                        ' registered path as FilePath.
                        Dim added = DocumentsOf(center.ConfigurationDataSet, 3).Single()
                        Assert.Equal(program, added("FilePath"))
                        Assert.Equal({"2", "1", "0"}, {CStr(added("Type")), CStr(added("Action")), CStr(added("UserID"))})
                        Assert.Equal("2", CStr(DocumentsOf(center.ConfigurationDataSet, 1).Single()("Action")))
                        Dim printer = added.GetChildRows("Document_Printer").Single()
                        ' The new document has one printer row, path "0", with the two copies
                        ' entered above.
                        Assert.Equal({"0", "2"}, {CStr(printer("Path")), CStr(printer("Copies"))})
                    End Using
                    ' Saving also stores the window's layout under serialization index 0.
                    Assert.True(File.Exists(Path.Combine(Serialization.SerializationFolder, "0", "PrintCenterForm.dat")))
                End Sub))
    End Sub

    ''' <summary>
    ''' The printers grid's empty row stays empty when it is only entered and left; a printer chosen
    ''' in it is added to the document under the printer's ID, with a new empty row below.
    ''' </summary>
    <Fact>
    Public Sub PrinterChosenInTheEmptyRowIsAddedToTheDocument()
        Dim db = NewDatabase()
        Using form As New PrintController(db, NewConfiguration(db))
            Dim operations = ShowOnOperation(form, "Sale")
            Dim printers = Find(Of DataGridView)(form, "dgPrinters")
            ' Entering the empty row, leaving it and entering it again must not create a row, so
            ' there are still two rows.
            For Each row As Integer In {1, 0, 1}
                printers.CurrentCell = printers.Rows(row).Cells("clnPrinterName")
            Next
            Assert.Equal(2, printers.Rows.Count)
            printers.BeginEdit(True)
            ' Choosing the first printer in the empty row's combo adds it to the document, and a
            ' new empty row appears below it.
            CType(printers.EditingControl, ComboBox).SelectedIndex = 0
            printers.EndEdit()
            Assert.Equal({"Default printer", "Default printer", ""}, printers.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("clnPrinterName").FormattedValue)))
            operations.CurrentCell = operations.Rows(0).Cells("clnOperationName")
            ' Apply writes the configuration to PrintCenterConfigBG.xml in the application data
            ' folder.
            Find(Of Button)(form, "btnApply").PerformClick()
        End Using
        Dim saved As New DataSet
        saved.ReadXml(Path.Combine(GetApplicationDataPath(), "PrintCenterConfigBG.xml"))
        ' Both printers of the sale entry are stored with path "0" and one copy.
        Assert.Equal({"0:1", "0:1"}, DocumentsOf(saved, 2).Single().GetChildRows("Document_Printer").Select(Function(p) CStr(p("Path")) & ":" & CStr(p("Copies"))))
        ' No printer row anywhere holds a path other than "0".
        Assert.All(saved.Tables("Printer").Rows.Cast(Of DataRow), Sub(p) Assert.Equal("0", CStr(p("Path"))))
    End Sub

    <Fact>
    Public Sub WindowWarnsOnceWhenALaterDocumentIsMissing()
        Dim db = NewDatabase()
        Dim config = NewConfiguration(db)
        ' With ApplicationPath on the output folder the shipped documents are found, so the first
        ' showing has nothing to warn about.
        config.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory
        Using form As New PrintController(db, config)
            Assert.Empty(Answering(AddressOf form.Show))
            ' The wait cursor shown while loading must be restored afterwards.
            Assert.Equal(Cursors.Default, Cursor.Current)
        End Using
        Using center As New Telbebex.PrintCenter(db, config)
            center.Load()
            ' A report that does not exist is added to entry 3 and saved, so the next window finds
            ' one missing document.
            center.AddDocument(New Telbebex.PrintCenter.DocumentDetails With {.Path = "Missing.rpt", .DocumentType = Telbebex.PrintCenter.TExternalElementType.CrystalDocument}, 3)
            center.Save()
        End Using
        Using form As New PrintController(db, config)
            ' The next showing shows exactly one warning window.
            Assert.Equal({Telbebex.Resources.Dictionary.GetResource("strWarning")}, Answering(AddressOf form.Show))
        End Using
    End Sub

    ''' <summary>
    ''' The picker opens on the current document, also in the tree view remembered from its last
    ''' opening, where the document lies under its group.
    ''' </summary>
    <Fact>
    Public Sub PickerOpensOnTheCurrentDocumentInRememberedTreeView()
        Dim db = NewDatabase()
        WithFiles({"Documents/SaleClassic.rpt"},
            Sub()
                Using form As New PrintController(db, NewConfiguration(db))
                    ShowOnOperation(form, "Sale")
                    ' F4 opens the picker on the current cell; with none it opens nothing.
                    Dim documents = Find(Of DataGridView)(form, "dgDocuments")
                    ' F4 opens the picker on the current cell; with no current cell, no window may
                    ' appear.
                    documents.CurrentCell = Nothing
                    Assert.Empty(Answering(Sub() GetType(DataGridView).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance) _
                                                     .Invoke(documents, New Object() {New KeyEventArgs(Keys.F4)})))
                    Dim selected As New List(Of String)
                    ' The picker is opened twice. Each time the handler records the tree checkbox
                    ' and the selected document, then ticks the checkbox. The second opening must
                    ' come back in tree view on the same document.
                    For Each opening As Integer In {1, 2}
                        Answering(Sub() DoubleClick(Find(Of DataGridView)(form, "dgDocuments"), 0),
                            Function(window)
                                Dim node = Find(Of TreeView)(window, "tvDocuments").SelectedNode
                                ' The node's Tag holds the document details, whose Path is the
                                ' file name.
                                selected.Add(Find(Of CheckBox)(window, "chbTreeView").Checked & " " & If(node Is Nothing, "", CType(node.Tag, Telbebex.PrintCenter.DocumentDetails).Path))
                                Find(Of CheckBox)(window, "chbTreeView").Checked = True
                                Return False
                            End Function)
                    Next
                    Assert.Equal({"False SaleClassic.rpt", "True SaleClassic.rpt"}, selected)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DefaultThenCancelAsksAndKeepsTheWindow()
        Dim db = NewDatabase()
        Using form As New PrintController(db, NewConfiguration(db))
            Answering(AddressOf form.Show)
            ' Default replaces the settings with the defaults, which counts as a change and
            ' enables Apply.
            Find(Of Button)(form, "btnDefault").PerformClick()
            Assert.True(Find(Of Button)(form, "btnApply").Enabled)

            ' Cancel with unapplied changes asks first; left unanswered, the question keeps the
            ' window open.
            Dim seen = Answering(Sub() Find(Of Button)(form, "btnCancel").PerformClick())
            Assert.Equal({Telbebex.Resources.Dictionary.GetResource("strWarning")}, seen)
            Assert.True(form.Visible)

            Answering(Sub() Find(Of Button)(form, "btnCancel").PerformClick(),
                      Function(window)
                          ' Answering No lets Cancel close the window.
                          window.DialogResult = DialogResult.No
                          Return True
                      End Function)
            Assert.False(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewShowsTheSelectedDocumentOnTheSampleData()
        Dim db = NewDatabase()
        Dim config = NewConfiguration(db)
        ' The preview needs the shipped report, so ApplicationPath points at the output folder.
        config.ApplicationPath = AppDomain.CurrentDomain.BaseDirectory
        Using form As New PrintController(db, config)
            ShowOnOperation(form, "Sale")
            Dim report As String = Nothing
            ' The preview window holds the rendered report in its only TextBox.
            Dim seen = Answering(Sub() Find(Of Button)(form, "btnPreview").PerformClick(),
                                 Function(window)
                                     report = window.Controls.OfType(Of TextBox).Single().Text
                                     Return False
                                 End Function)

            ' One window, titled Sale, shows sample data such as the client name.
            Assert.Equal({"Sale"}, seen)
            Assert.Contains("GOODS VOUCHER", report)
            Assert.Contains("Client Ltd", report)
        End Using
    End Sub

    ''' <summary>
    ''' A Choose document lists its documents; the ticked one prints, and the tick is remembered for
    ''' the entry, so the next run prints it without ticking.
    ''' </summary>
    <Fact>
    Public Sub ChooseRunPrintsTheTickedExternalProgramAndRemembersTheTick()
        Dim db = NewDatabase()
        Dim config = NewConfiguration(db)
        WithRecorder("Test recorder",
            Sub(program, record)
                Using center As New Telbebex.PrintCenter(db, config)
                    center.Load()
                    ' Entry 3 gets the recorder program, with Action "2" and two copies. With that
                    ' action, printing asks which document to use, as the window handled below
                    ' shows.
                    center.AddDocument(New Telbebex.PrintCenter.DocumentDetails With {.Path = program, .DocumentType = Telbebex.PrintCenter.TExternalElementType.ExternalApplication}, 3)
                    Dim added = DocumentsOf(center.ConfigurationDataSet, 3).Single()
                    added("Action") = "2"
                    added.GetChildRows("Document_Printer").Single()("Copies") = "2"
                    center.Save()
                End Using

                Dim source As New DataSet
                ' The invoice number is blank, so the program receives receipt 42 and operation
                ' type 4.
                source.ReadXml(New StringReader("<Source><OperationHeader><InvoiceNo /><ReceiptNo>42</ReceiptNo><OperType>4</OperType></OperationHeader></Source>"))
                ' The first run ticks the only listed document. The second run ticks nothing and
                ' must still print it, from the remembered tick.
                For Each tick As Boolean In {True, False}
                    ' Removing the last run's output makes Recorded wait for this run.
                    File.Delete(record)
                    Dim listed As Integer = -1
                    Dim seen = Answering(
                        Sub()
                            ' Each run gets its own copy of the source, so the second run starts
                            ' from the same data as the first.
                            Using printing As New Telbebex.PrintCenter(source.Copy(), db, config)
                                printing.Print("StockTaking")
                            End Using
                        End Sub,
                        Function(window)
                            Dim tree = Find(Of TreeView)(window, "tvDocuments")
                            listed = tree.Nodes.Count
                            If tick Then tree.Nodes(0).Checked = True
                            Find(Of Button)(window, "btnPrint").PerformClick()
                            Return True
                        End Function)
                    ' Exactly one window is shown, and it lists exactly one document.
                    Assert.Equal({1, 1}, {seen.Count, listed})
                    ' The program receives the number, the operation type, the default printer's
                    ' name and the copies, each as one argument.
                    Assert.Equal({"[42]", "[4]", "[" & New Drawing.Printing.PrinterSettings().PrinterName & "]", "[2]"}, Recorded(record))
                Next
                ' The tick is stored in the serialization file named after entry 3.
                Assert.Contains("Checked=""True""", File.ReadAllText(Path.Combine(Serialization.SerializationFolder, "0", "ChooseDocumentForm3")))
            End Sub)
    End Sub

    ''' <summary>
    ''' The picker shows the cached documents of the type, visual style and search text chosen, for
    ''' the database type and country of the configuration.
    ''' </summary>
    <Fact>
    Public Sub PickerFiltersByTypeStyleSearchDatabaseAndCountry()
        Dim db = NewDatabase()
        Dim config = NewConfiguration(db)
        Dim files = {"Documents/TestAlpha.rpt", "Documents/TestBeta.rpt", "Documents/TestOtherBase.rpt", "Documents/TestRussian.rpt", "Templates/TestGamma.xls", "UsersReports/TestDelta.xml", "Documents/TestEpsilon.rpt"}
        WithFiles(files,
            Sub()
                ' Epsilon has neither group nor description.
                Dim epsilon = CacheRow(files(6), "Test Epsilon", 0)
                ' Blank group and description must not stop the document from being listed.
                epsilon(2) = DBNull.Value : epsilon(3) = DBNull.Value
                ' Beta has countries "BG;RU", style 2 and database 3. Other Base differs only in
                ' database 0, and Russian only in country "RU". Neither of these two appears in
                ' any list below, so the database and country of this configuration exclude them.
                WriteCache("3", CacheRow(files(0), "Test Alpha", 0), CacheRow(files(1), "Test Beta", 0, "BG;RU", 2, 3),
                           CacheRow(files(2), "Test Other Base", 0, database:=0), CacheRow(files(3), "Test Russian", 0, "RU"),
                           CacheRow(files(4), "Test Gamma", 1), CacheRow(files(5), "Test Delta", 3), epsilon)
                Dim shown As New Dictionary(Of String, String)
                Using picker As New Telbebex.DocumentSelectionForm(config) With {.SelectedDocument = New Telbebex.PrintCenter.DocumentDetails With {.ID = -1}}
                    Answering(Sub() picker.ShowDialog(),
                        Function(window)
                            Dim type = Find(Of ComboBox)(window, "cmbDocumentsType")
                            ' Only names starting with "Test " are listed, sorted, so the shipped
                            ' documents in the cache do not affect the result.
                            Dim list = Function() String.Join(",", Find(Of TreeView)(window, "tvDocuments").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).Where(Function(t) t.StartsWith("Test ")).OrderBy(Function(t) t))
                            ' Index 0 comes last so that the later filters start from all types.
                            For Each index As Integer In {1, 2, 3, 0}
                                type.SelectedIndex = index
                                shown("type " & index) = list()
                            Next
                            Find(Of ComboBox)(window, "cmbVisualStyle").SelectedIndex = 3
                            shown("style") = list()
                            Find(Of ComboBox)(window, "cmbVisualStyle").SelectedIndex = 0
                            Find(Of TextBox)(window, "tbSearch").Text = "Bet"
                            shown("search") = list()
                            Return False
                        End Function)
                End Using
                ' A document with a visual style is listed with the style's name after its own.
                Dim beta As String = "Test Beta (" & Telbebex.Resources.Dictionary.GetResource("strDocStyle02") & ")"
                ' All types together show every test document that passes the database and country
                ' filters, Epsilon included.
                Assert.Equal("Test Alpha," & beta & ",Test Delta,Test Epsilon,Test Gamma", shown("type 0"))
                Assert.Equal("Test Alpha," & beta & ",Test Epsilon", shown("type 1"))
                Assert.Equal("Test Gamma", shown("type 2"))
                Assert.Equal("Test Delta", shown("type 3"))
                ' Style index 3 and the search text "Bet" each leave only Beta.
                Assert.Equal(beta, shown("style"))
                Assert.Equal(beta, shown("search"))
            End Sub)
    End Sub

#End Region

#Region "Rules"

    ''' <summary>
    ''' The cache is read again while it is up to date, and rebuilt from the embedded default when
    ''' its version is older, a template changed or a file of it is gone; a file that is not a
    ''' report in Documents does not count.
    ''' </summary>
    <Fact>
    Public Sub CacheIsRebuiltWhenOlderChangedOrMissingAFile()
        NewDatabase()
        WithFiles({"Documents/SaleClassic.rpt", "Documents/NotAReport.txt"},
            Sub()
                ' Writes a cache whose sale report row is named "Marked" and reads the name back.
                ' "Marked" means the cache was kept, and "Sale" means it was rebuilt from the
                ' embedded default.
                Dim marked = Function(version As String, age As Integer, extra As Object()()) As String
                                 WriteCache(version, extra.Concat({CacheRow("Documents/SaleClassic.rpt", "Marked", 0, age:=age)}).ToArray())
                                 Return New DocumentDetailsCache().DocumentDetails("SaleClassic.rpt").Name
                             End Function
                ' Version 3 with a matching stamp is up to date; the .txt file in Documents does
                ' not make it stale.
                Assert.Equal("Marked", marked("3", 0, {}))
                ' An older version "2" forces a rebuild.
                Assert.Equal("Sale", marked("2", 0, {}))
                ' Age 1 stamps the row a minute before the file changed, so the report counts as
                ' changed.
                Assert.Equal("Sale", marked("3", 1, {}))
                ' A cached file that does not exist forces a rebuild.
                Assert.Equal("Sale", marked("3", 0, {CacheRow("Documents/Gone.rpt", "Gone", 0)}))
            End Sub)
    End Sub

    ''' <summary>
    ''' The invoice number goes before the receipt number (a blank one gives the receipt number, as
    ''' in the Choose run), and a printer with spaces stays one argument.
    ''' </summary>
    <Fact>
    Public Sub ExternalProgramGetsNumberOperationPrinterAndCopies()
        NewDatabase()
        WithRecorder("Test recorder",
            Sub(program, record)
                Dim source As New DataSet
                source.ReadXml(New StringReader("<Source><OperationHeader><InvoiceNo>0000000007</InvoiceNo><ReceiptNo>42</ReceiptNo><OperType>2</OperType></OperationHeader></Source>"))
                ' Invoice "0000000007" is passed instead of receipt 42, and "Printer 1" arrives as
                ' one bracketed argument.
                Call New Telbebex.ExternalApplication(program, source).Print("Printer 1", 3)
                Assert.Equal({"[0000000007]", "[2]", "[Printer 1]", "[3]"}, Recorded(record))
                ' The program's caption is the name it is registered under.
                Assert.Equal("Test recorder", New Telbebex.ExternalApplication(program).GetExternalExeDetails().Caption)
            End Sub)
    End Sub

    <Fact>
    Public Sub ConversionBuildsFromTheOldPrinterString()
        Dim folder = Path.Combine(Path.GetTempPath(), "telbebex-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Documents"))
        Directory.CreateDirectory(Path.Combine(folder, "Templates"))
        File.WriteAllText(Path.Combine(folder, "Documents", "Custom.rpt"), "test")
        File.WriteAllText(Path.Combine(folder, "Templates", "Custom.xls"), "test")
        File.WriteAllText(Path.Combine(folder, "Documents", "Other.rpt"), "test")
        Dim config = NewConfiguration(Nothing)
        config.ApplicationPath = folder
        ' In the old string, each numbered element is an entry. CustomRpt and Value name files,
        ' and a printer-named element gives that printer's copies.
        config.PrintController = "<1><CustomRpt>Missing.rpt</CustomRpt></1><2><Sum>1</Sum><Value>Custom.xls</Value><CustomRpt>Custom.rpt</CustomRpt><HP LaserJet>2</HP LaserJet></2>" &
            "<3><CustomRpt>Custom.rpt</CustomRpt><CustomRpt>Other.rpt</CustomRpt></3>"

        ' A conversion that never converted has no dataset to dispose.
        Call New Conversion(Nothing, config).Dispose()
        Dim conversion As New Conversion(Nothing, config)
        conversion.Convert()
        Dim converted = conversion.ConfigDataset

        Assert.True(conversion.Changed)
        Assert.Equal(Conversion.AssemblyVersion(), converted.Tables("Properties").Rows(0)("Version"))
        ' Entry 1's Missing.rpt does not exist, so only the default purchase report stays.
        Assert.Equal({"PurchaseReceiptClassic.rpt"}, DocumentsOf(converted, 1).Select(Function(r) CStr(r("FilePath"))))
        For Each entryID As Integer In {2, 14}
            Dim documents = DocumentsOf(converted, entryID)
            ' Entries 2 and 14 get Custom.xls with type 1 and Custom.rpt with type 0; entry 2 also
            ' keeps its default SaleClassic.rpt first.
            Assert.Equal(If(entryID = 2, {"SaleClassic.rpt", "Custom.xls", "Custom.rpt"}, {"Custom.xls", "Custom.rpt"}), documents.Select(Function(r) CStr(r("FilePath"))))
            Assert.Equal(If(entryID = 2, {"0", "1", "0"}, {"1", "0"}), documents.Select(Function(r) CStr(r("Type"))))
            ' The printer element with copies 2 ends up on each entry's first document, while the
            ' documents after it keep printer "0".
            Assert.Contains("HP LaserJet:2", documents(0).GetChildRows("Document_Printer").Select(Function(p) CStr(p("Path")) & ":" & CStr(p("Copies"))))
            Assert.All(documents.Skip(1), Sub(d) Assert.True(d.GetChildRows("Document_Printer").All(Function(p) CStr(p("Path")) = "0")))
        Next
        ' Entry 12 keeps action "0".
        Assert.Equal("0", CStr(DocumentsOf(converted, 12).Single()("Action")))
        ' Two nodes of one name each give their own value.
        Assert.Equal({"Custom.rpt", "Other.rpt"}, DocumentsOf(converted, 3).Select(Function(r) CStr(r("FilePath"))))
    End Sub

    <Fact>
    Public Sub ConversionTakesA3_07_028FileThroughEveryStep()
        Dim config = NewConfiguration(Nothing)
        ' With the Russian country, conversion swaps the order and invoice reports for their
        ' Russian variants and adds entries 31 to 33.
        config.Country = TCountry.Russia
        Dim old As New DataSet
        old.ReadXml(New StringReader("<PrintCenter>" &
            "<Document><EntryID>16</EntryID><UserID>0</UserID><FilePath>OrderClassic.rpt</FilePath><Type>0</Type><Action>0</Action><Printer><Path>0</Path><Copies>1</Copies></Printer></Document>" &
            "<Document><EntryID>19</EntryID><UserID>0</UserID><FilePath>InvoiceRussia.rpt</FilePath><Type>0</Type><Action>0</Action><Printer><Path>0</Path><Copies>1</Copies></Printer></Document>" &
            "<Properties><Version>3.07.028</Version></Properties></PrintCenter>"))

        Dim conversion As New Conversion(old, config)
        conversion.Convert()
        Dim converted = conversion.ConfigDataset

        Assert.True(conversion.Changed)
        Assert.Equal(Conversion.AssemblyVersion(), converted.Tables("Properties").Rows(0)("Version"))
        Assert.Equal({"16 OrderRussia.rpt", "19 InvoiceRussia_v3.rpt", "31 PurchasePriceChange.rpt", "32 ReceivedDebitCreditNoteClassic.rpt", "33 ReceivedDebitCreditNoteClassic.rpt"},
                     converted.Tables("Document").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EntryID")) & " " & CStr(r("FilePath"))))
        ' After conversion every document has exactly one printer row.
        Assert.All(converted.Tables("Document").Rows.Cast(Of DataRow), Sub(d) Assert.Single(d.GetChildRows("Document_Printer")))

        ' Converting an already current configuration again reports no change.
        Dim current As New Conversion(converted.Copy(), config)
        current.Convert()
        Assert.False(current.Changed)
    End Sub

    <Fact>
    Public Sub LoadResetsUnknownUsersToAll()
        Dim db = NewDatabase()
        ' User 1 exists; user 7, set below, does not.
        db.ExecuteScalar("INSERT INTO users (ID, Name) VALUES (?, ?)", 1, "Admin")
        Dim config = NewConfiguration(db)
        Using center As New Telbebex.PrintCenter(db, config)
            ' Load runs inside Answering because it may show messages.
            Answering(AddressOf center.Load)
            DocumentsOf(center.ConfigurationDataSet, 1).Single()("UserID") = "1"
            DocumentsOf(center.ConfigurationDataSet, 2).Single()("UserID") = "7"
            center.Save()
        End Using
        Using center As New Telbebex.PrintCenter(db, config)
            ' Loading again replaces the unknown user 7 with 0 and saves the result, which the
            ' file read below shows.
            Answering(AddressOf center.Load)
        End Using
        Dim saved As New DataSet
        saved.ReadXml(Path.Combine(GetApplicationDataPath(), "PrintCenterConfigBG.xml"))
        Assert.Equal("1", CStr(DocumentsOf(saved, 1).Single()("UserID")))
        Assert.Equal("0", CStr(DocumentsOf(saved, 2).Single()("UserID")))
    End Sub

#End Region

End Class
