' Keeps a DataTable of details for the report and template files in the Documents (.rpt),
' Templates (.xls) and UsersReports (.xml, .mur) folders, and stores it as an XML cache file
' between runs. The constructor rebuilds the table from an embedded default resource when the
' saved file is missing, fails the schema or version check, or no longer matches the folders;
' otherwise it loads the saved file. It then adds an in-memory Available column, keys rows by Path
' and scans the three folders. Changed Crystal files are read on thread-pool workers and the other
' files are read inline, all writing under a lock on the table. A mutex-guarded counter tracks
' pending work, and when it reaches zero the table is saved without the rows that no loader or
' lookup marked Available.
Imports Telbebex.Common.CommonModule
Imports Telbebex.Common.Serialization
Imports Telbebex.Controls.ErrorReport
Imports System.Globalization
Imports System.Threading
Imports System.Text

#Region "Document Details Cache"
Public Class DocumentDetailsCache
    Implements IDisposable

    ''' <summary>
    ''' Written into the CacheProperties table on every save and compared with the file's Version on
    ''' start. A saved file with a lower value is discarded and rebuilt.
    ''' </summary>
    Private Const DocumentDetailsCacheVersion As Double = 3.0
    Private Const DocumentDetailsCacheFileName As String = "DocumentDescriptionCache.xml"
    ''' <summary>
    ''' Timestamps have whole-second resolution, which is why FileWasModified drops the sub-second
    ''' part of a file's write time before comparing.
    ''' </summary>
    Private Const TimeStampDateTimeFormat As String = "dd.MM.yyyy HH:mm:ss"

    ''' <summary>
    ''' Rows are keyed by the Path column, which the loaders look up by bare file name. The table
    ''' object is also the lock shared by the main thread and the background Crystal loads.
    ''' </summary>
    Private m_cacheTable As DataTable = Nothing
    ''' <summary>
    ''' Set whenever a row was created or rewritten, or when a Crystal load failed.
    ''' DecreaseCrystalDocCount saves only if it is set or a row is still unavailable.
    ''' </summary>
    Private m_saveFlag As Boolean
    ''' <summary>
    ''' Written both by ValidateTemplateXMLSchema and by its validation callback, so any single
    ''' validation event turns the final result False.
    ''' </summary>
    Private m_cacheSchemaMatch As Boolean
    ''' <summary>
    ''' Pending work units: one hold taken by LoadDocuments plus one per .rpt file. Each unit is
    ''' released once through DecreaseCrystalDocCount.
    ''' </summary>
    Private m_CrystalDocCount As Integer
    ''' <summary>
    ''' Guards the decrement, the zero test and the save, so two finishing workers cannot both see
    ''' zero or save at the same time.
    ''' </summary>
    Private m_CrystalDocCountMutex As Mutex = New Mutex

    Private Delegate Sub LoadCrystalDocumentDelegate(ByVal file As IO.FileInfo)
    ''' <summary>
    ''' BeginInvoke on this delegate runs LoadCrystalDocument on a thread-pool thread and then calls
    ''' the supplied callback.
    ''' </summary>
    Private LoadCrystalDocumentAsync As LoadCrystalDocumentDelegate = AddressOf LoadCrystalDocument
    ''' <summary>
    ''' Starts True so the wait in LoadDocuments falls through when no background load is ever
    ''' queued. It is True again only after the counter reaches zero.
    ''' </summary>
    Private m_IsLoadDocuments As Boolean = True

    Public ReadOnly Property DocumentDetailsCacheFilePath As String
        Get
            ' The cache file sits in a subfolder named after SerializationIndex inside
            ' SerializationFolder. SaveCacheFile creates that folder if needed.
            Return IO.Path.Combine(IO.Path.Combine(SerializationFolder, SerializationIndex.ToString), DocumentDetailsCacheFileName)
        End Get
    End Property

    Public ReadOnly Property CacheTableCopy() As DataTable
        Get
            ' A deep copy, so callers can edit the result without touching the cache. CacheTable
            ' with no types hands out the live table instead.
            Return m_cacheTable.Copy()
        End Get
    End Property

#Region "New"
    Public Sub New()
        Try
            m_cacheTable = Nothing
            ' Or does not short-circuit, so the schema check and the out-of-date check both run
            ' even when the file is missing. Each of them returns a rebuild answer for a missing
            ' file.
            If Not IO.File.Exists(DocumentDetailsCacheFilePath) Or Not ValidateTemplateXMLSchema() Or CacheIsOutOfDate() Then
                ' The rebuilt table has not been written yet, hence the save flag below.
                CreateCacheFile()
                m_saveFlag = True
            Else
                ' If this load fails, m_cacheTable stays Nothing and the column access below
                ' throws into the Catch, leaving the object without a table.
                LoadCacheFile()
                m_saveFlag = False
            End If
            ' SaveCacheFile drops this column before writing, so it is added on every
            ' construction. Every row starts False until a loader or a DocumentDetails lookup
            ' marks it True.
            Dim dcol As New DataColumn("Available", GetType(Boolean))
            dcol.DefaultValue = False
            m_cacheTable.Columns.Add(dcol)
            If Not m_cacheTable.Columns.Contains("NoFilters") Then
                ' Older cache files may lack this column. Adding it keeps WriteDocumentDetails and
                ' DocumentDetails working with them.
                m_cacheTable.Columns.Add(New DataColumn("NoFilters", GetType(Boolean)) With {.DefaultValue = False})
            End If
            Dim pk(0) As DataColumn
            pk(0) = m_cacheTable.Columns("Path")
            ' Rows.Find in the loaders and lookups needs this key. It also makes a second row with
            ' the same Path fail on add.
            m_cacheTable.PrimaryKey = pk
            ' Blocks until every background Crystal load has finished and the table has been saved
            ' if needed.
            LoadDocuments()
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.New()")
        End Try
    End Sub
#End Region

#Region "CacheTable"
    ''' <summary>
    ''' Returns the filtered table with document details.
    ''' </summary>
    ''' <param name="types">The types of external documents.</param>
    ''' <returns>The filtered table.</returns>
    Public Function CacheTable(ByVal ParamArray types() As PrintCenter.TExternalElementType) As DataTable
        Dim result As DataTable = Nothing
        Try
            ' With no types the whole live table is returned. With types, an empty or missing
            ' table yields Nothing rather than an empty table.
            If types.Length > 0 Then
                If Not m_cacheTable Is Nothing AndAlso Not m_cacheTable.Rows.Count = 0 Then
                    Dim Filter As String = String.Empty
                    Dim tempDataView As New DataView(m_cacheTable)
                    For Each type As PrintCenter.TExternalElementType In types
                        ' Builds an OR chain of type numbers. For types 1 and 3 the string becomes
                        ' "DocumentType = 1 OR DocumentType = 3 OR ".
                        Filter = Filter & "DocumentType = " & CStr(CInt(type)) & " OR "
                    Next
                    ' Cuts the trailing " OR " (four characters), leaving "DocumentType = 1 OR
                    ' DocumentType = 3".
                    tempDataView.RowFilter = Filter.Substring(0, Filter.Length - 4)
                    ' ToTable copies the matching rows, so the filtered result is detached from
                    ' the cache.
                    result = tempDataView.ToTable()
                End If
            Else
                result = m_cacheTable
            End If
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.CacheTable()")
        End Try
        Return result
    End Function
#End Region

#Region "Load documents"
    Private Sub LoadDocuments()
        ' The extra count holds the total above zero while the loaders are still queueing work, so
        ' an early worker cannot bring it to zero, set m_IsLoadDocuments and save a half-built
        ' table. The DecreaseCrystalDocCount call after the loaders releases this hold.
        m_CrystalDocCount += 1
        ' The Crystal loader may leave work running in the background, while the Excel and
        ' user-report loaders finish on this thread under the same table lock.
        LoadCrystalDocuments()
        LoadExcelDocuments()
        LoadUsersReportsAndDocuments()
        DecreaseCrystalDocCount(Nothing)
        ' Polls until the last background callback brings the counter to zero. With no changed
        ' .rpt files the release call above already set the flag.
        While Not m_IsLoadDocuments
            Thread.Sleep(50)
        End While
    End Sub
#End Region

#Region "Documents"
    Private Sub LoadCrystalDocuments()
        Try
            ' All three folders are resolved under the application start-up folder. A missing
            ' folder simply contributes no rows.
            Dim path As String = IO.Path.Combine(Application.StartupPath, "Documents")
            If Not IO.Directory.Exists(path) Then
                Exit Sub
            End If
            Dim DirectoryX As New IO.DirectoryInfo(path)
            Dim FilesX() As IO.FileInfo = DirectoryX.GetFiles("*.rpt")
            Dim rowx As DataRow
            ' Each .rpt file must be decremented exactly once, either directly for an unchanged file
            ' or by the callback of its background load.
            m_CrystalDocCount += FilesX.Length
            For Each fileX As IO.FileInfo In FilesX
                Busy(True)

                Try
                    ' The background loads started for earlier files write to the table under the
                    ' same lock.
                    SyncLock m_cacheTable
                        ' A missing row or a file newer than its stored LastChange sends the file
                        ' to a background reload. Anything else only marks the row as present.
                        rowx = m_cacheTable.Rows.Find(fileX.Name)
                        If rowx Is Nothing OrElse _
                        FileWasModified(fileX, rowx("LastChange").ToString()) Then
                            ' Cleared before the background load starts, so the wait in
                            ' LoadDocuments keeps looping until the last callback brings the count
                            ' back to zero.
                            m_IsLoadDocuments = False
                            ' LoadCrystalDocument catches its own errors, so the callback runs and
                            ' releases this file's count even when the load fails.
                            LoadCrystalDocumentAsync.BeginInvoke(fileX, AddressOf DecreaseCrystalDocCount, Nothing)
                        Else
                            ' Kept rows must be marked, or RemoveUnavailableRows drops them at
                            ' save time.
                            rowx("Available") = True
                            DecreaseCrystalDocCount(Nothing)
                        End If
                    End SyncLock

                Catch ex As Exception
                    ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadCrystalDocuments(" & _
                              fileX.Name & ")")
                End Try
            Next
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadCrystalDocuments")
        End Try
    End Sub

    Private Sub LoadCrystalDocument(ByVal file As IO.FileInfo)
        Try
            Dim documentDetails As New PrintCenter.DocumentDetails()
            Using documentX As New CrystalReportsDocument(file.FullName)
                ' The reader is disposed by Using once the details are taken, before the table is
                ' touched.
                documentDetails = CrystalDocumentDetailsToDocumentDetails(documentX.GetCrystalDocumentDetails())
                ' Serialises writes to the table from the thread-pool workers started by
                ' LoadCrystalDocuments and from the loaders on the main thread. The lock is released
                ' if the write throws.
                SyncLock m_cacheTable
                    WriteDocumentDetails(documentDetails, file.LastWriteTime)
                End SyncLock
                ' Set outside the lock. The flag is only ever set to True here, so concurrent
                ' writers agree.
                m_saveFlag = True
            End Using
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadCrystalDocument(" & file.Name & ")")
            ' A failed load still forces a save. The failed file's row was never marked Available,
            ' so it is dropped from the saved file.
            m_saveFlag = True
        End Try
    End Sub

    ''' <summary>
    ''' Public so it can serve as the BeginInvoke callback. The argument is not used, and the
    ''' loaders pass Nothing when calling it directly.
    ''' </summary>
    Public Sub DecreaseCrystalDocCount(ByVal result As IAsyncResult)
        m_CrystalDocCountMutex.WaitOne()
        m_CrystalDocCount -= 1
        ' Example: two changed and one unchanged .rpt give 1 + 3 = 4. The unchanged file and the
        ' release in LoadDocuments bring it to 2, and the second worker callback reaches 0 and
        ' saves.
        m_IsLoadDocuments = (m_CrystalDocCount = 0)
        If m_saveFlag OrElse IsThereUnavailableDocs() Then
            ' The save happens only at zero, so partial results are never written. SaveCacheFile
            ' also removes the Available column from the live table.
            If m_IsLoadDocuments Then SaveCacheFile(m_cacheTable)
        End If
        m_CrystalDocCountMutex.ReleaseMutex()
    End Sub

#End Region

#Region "Excel Templates"
    Private Sub LoadExcelDocuments()
        Dim path As String = IO.Path.Combine(Application.StartupPath, "Templates")
        If Not IO.Directory.Exists(path) Then
            Exit Sub
        End If
        Dim DirectoryX As New IO.DirectoryInfo(path)

        Dim documentDetails As New PrintCenter.DocumentDetails()

        Dim rowx As DataRow = Nothing
        ' Each .xls file is read inline on the calling thread, while Crystal workers may still be
        ' writing, hence the lock.
        For Each fileX As IO.FileInfo In DirectoryX.GetFiles("*.xls")
            Busy(True)
            Try
                SyncLock m_cacheTable
                    rowx = m_cacheTable.Rows.Find(fileX.Name)
                    If rowx Is Nothing OrElse _
                    FileWasModified(fileX, rowx("LastChange").ToString()) Then
                        ' Reading the workbook happens inside the lock, so background Crystal
                        ' writes wait until this file is done.
                        documentDetails = ExcelDocumentDetailsToDocumentDetails( _
                         ExcelDocument.GetExcelDocumentDetails(fileX.FullName, ExcelDocument.DocumentTypeStruct.All))
                        WriteDocumentDetails(documentDetails, fileX.LastWriteTime)
                        m_saveFlag = True
                    Else
                        rowx("Available") = True
                    End If
                End SyncLock

            Catch ex As Exception
                ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadExcelDocuments(" & _
                          fileX.Name & ")")
            End Try
        Next
    End Sub
#End Region

#Region "UsersReports"
    Private Sub LoadUsersReportsAndDocuments()
        Dim path As String = IO.Path.Combine(Application.StartupPath, "UsersReports")
        If Not IO.Directory.Exists(path) Then
            Exit Sub
        End If

        Dim documentDetails As New PrintCenter.DocumentDetails()

        Dim DirectoryX As New IO.DirectoryInfo(path)
        Dim rowx As DataRow = Nothing
        For Each fileX As IO.FileInfo In DirectoryX.GetFiles()
            ' The extension test is case-sensitive, so ".XML" or ".MUR" files are skipped.
            If fileX.Extension = ".xml" Or fileX.Extension = ".mur" Then
                Busy(True)
                Try
                    SyncLock m_cacheTable
                        rowx = m_cacheTable.Rows.Find(fileX.Name)
                        If rowx Is Nothing OrElse _
                        FileWasModified(fileX, rowx("LastChange").ToString()) Then
                            ' load the information from the document
                            If IO.File.Exists(fileX.FullName.Substring(0, fileX.FullName.Length - 3) & "rpt") Then
                                Using userDoc As New UserReportsDocument(fileX.FullName, Nothing, Nothing)
                                    documentDetails = UserDocumentDetailsToDocumentDetails(userDoc.GetUserDocumentsDetails())
                                    documentDetails.DocumentType = PrintCenter.TExternalElementType.UserReportsDocument
                                End Using
                            Else
                                Using userReport As New UserReport(fileX.FullName)
                                    documentDetails = UserReportDetailsToDocumentDetails(userReport.GetUserReportDetails())
                                    documentDetails.DocumentType = PrintCenter.TExternalElementType.UsersReport
                                End Using
                            End If
                            WriteDocumentDetails(documentDetails, fileX.LastWriteTime)
                            m_saveFlag = True
                        Else
                            rowx("Available") = True
                        End If
                    End SyncLock

                Catch ex As Exception
                    ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadUsersReportsAndDocuments(" & _
                              fileX.Name & ")")
                End Try
            End If
        Next
    End Sub

#End Region

#Region "DocumentDetails"
    Public Function DocumentDetails(ByVal key As String) As PrintCenter.DocumentDetails
        ' An unknown key or an empty table returns this default-constructed details object
        ' unchanged.
        Dim result As New PrintCenter.DocumentDetails()
        If Not m_cacheTable Is Nothing AndAlso _
        m_cacheTable.Rows.Count > 0 Then
            Dim rowx As DataRow = m_cacheTable.Rows.Find(key)
            If Not rowx Is Nothing Then
                ' ID is always 0 for cached entries.
                result.ID = 0
                result.Path = key
                result.Name = rowx("Name").ToString()

                ' ToString turns DBNull into an empty string, so null Group and Description cells
                ' come back as String.Empty.
                If String.IsNullOrEmpty(rowx("Group").ToString()) Then
                    result.Group = String.Empty
                Else : result.Group = CStr(rowx("Group"))
                End If

                If String.IsNullOrEmpty(rowx("Description").ToString()) Then
                    result.Description = String.Empty
                Else : result.Description = CStr(rowx("Description"))
                End If

                ' Only the five listed types are copied. Any other stored number leaves
                ' DocumentType at its default.
                Select Case CInt(rowx("DocumentType"))
                    Case PrintCenter.TExternalElementType.CrystalDocument
                        result.DocumentType = PrintCenter.TExternalElementType.CrystalDocument
                    Case PrintCenter.TExternalElementType.ExcelDocument
                        result.DocumentType = PrintCenter.TExternalElementType.ExcelDocument
                    Case PrintCenter.TExternalElementType.ExternalApplication
                        result.DocumentType = PrintCenter.TExternalElementType.ExternalApplication
                    Case PrintCenter.TExternalElementType.UserReportsDocument
                        result.DocumentType = PrintCenter.TExternalElementType.UserReportsDocument
                    Case PrintCenter.TExternalElementType.UsersReport
                        result.DocumentType = PrintCenter.TExternalElementType.UsersReport
                End Select
                If m_cacheTable.Columns.Contains("Country") Then
                    result.Country = rowx("Country").ToString()
                Else
                    result.Country = String.Empty
                End If

                If m_cacheTable.Columns.Contains("VisualStyle") Then
                    result.VisualStyle = CType(CInt(rowx("VisualStyle")), TDocStyles)
                Else
                    ' Nothing here yields the enum's default value.
                    result.VisualStyle = Nothing
                End If
                If m_cacheTable.Columns.Contains("DatabaseType") Then
                    result.DatabaseType = CInt(rowx("DatabaseType"))
                Else
                    ' -1 stands for a missing DatabaseType column, the same value the Excel and
                    ' Crystal converters store.
                    result.DatabaseType = -1
                End If
                If m_cacheTable.Columns.Contains("UserLevel") Then
                    result.UserLevel = CInt(rowx("UserLevel"))
                Else : result.UserLevel = 0
                End If
                If m_cacheTable.Columns.Contains("NoFilters") AndAlso Not IsDBNull(rowx("NoFilters")) Then
                    result.NoFilters = CBool(rowx("NoFilters"))
                End If
                ' Marks the row as used, so it survives the next save. The column no longer exists
                ' once SaveCacheFile has run, hence the check.
                If m_cacheTable.Columns.Contains("Available") Then rowx("Available") = True
            End If
        End If
        Return result
    End Function
#End Region

#Region "WriteDocumentDetails"
    Private Sub WriteDocumentDetails(ByVal details As PrintCenter.DocumentDetails, ByVal lastChange As DateTime)
        ' Every caller holds the table's lock, which covers the whole write.
        ' Details with an empty Path are never stored.
        If Not m_cacheTable Is Nothing AndAlso details.Path <> String.Empty Then
            Dim rowx As DataRow = m_cacheTable.Rows.Find(details.Path)
            Dim newRow As Boolean = (rowx Is Nothing)
            If rowx Is Nothing Then rowx = m_cacheTable.NewRow()
            rowx("Path") = details.Path
            rowx("Name") = details.Name
            rowx("Group") = details.Group
            rowx("Description") = details.Description
            rowx("NoFilters") = details.NoFilters
            rowx("DocumentType") = CInt(details.DocumentType)
            rowx("Country") = details.Country
            rowx("Available") = True
            ' VisualStyle, DatabaseType and UserLevel are written as number strings.
            ' DocumentDetails converts them back with CInt.
            rowx("VisualStyle") = CStr(CInt(details.VisualStyle))
            rowx("DatabaseType") = CStr(CInt(details.DatabaseType))
            rowx("UserLevel") = CStr(details.UserLevel)
            ' Stored in the invariant culture with the fixed format, so FileWasModified can parse
            ' it back with ParseExact regardless of the user's culture.
            rowx("LastChange") = lastChange.ToString(TimeStampDateTimeFormat, CultureInfo.InvariantCulture)
            rowx("Author") = details.Author
            ' A new row is added only after all fields are set, so the Path key is filled before
            ' the primary-key check.
            If newRow Then m_cacheTable.Rows.Add(rowx)
        End If
    End Sub
#End Region

#Region "FileWasModified"
    ''' <summary>
    ''' An empty stamp (including a DBNull cell turned into a string) counts as modified. A
    ''' malformed stamp makes ParseExact throw into the caller's Catch.
    ''' </summary>
    Private Function FileWasModified(ByVal fileX As IO.FileInfo, ByVal lastChange As String) As Boolean
        Dim result As Boolean = True
        If lastChange <> String.Empty Then
            Dim culture As CultureInfo = CultureInfo.InvariantCulture
            Dim fileLastWrite As DateTime = fileX.LastWriteTime
            Dim cacheLastWrite As DateTime = DateTime.ParseExact(lastChange, TimeStampDateTimeFormat, culture)
            'without the milliseconds
            fileLastWrite = fileLastWrite.AddTicks(-(fileLastWrite.Ticks Mod 10000000))
            ' Only a newer file counts. A file whose write time moved backwards keeps its cached
            ' row.
            result = (fileLastWrite.CompareTo(cacheLastWrite) > 0)
        End If
        Return result
    End Function
#End Region

#Region "CreateCacheFile"
    Private Sub CreateCacheFile()
        Dim dataSetX As New DataSet()
        ' The embedded default cache supplies both the column layout and the starting rows.
        dataSetX.ReadXml(Me.GetType().Assembly.GetManifestResourceStream("DefaultDocumentDetailsCache.xml"))
        m_cacheTable = dataSetX.Tables("Documents").Copy()
        ' Without real timestamps, every default row would look modified and be reloaded on the
        ' first scan.
        SetFirstTimeDate()
        dataSetX.Dispose()
    End Sub
#End Region

#Region "SetFirstTimeDate"
    Private Sub SetFirstTimeDate()
        Dim dir As String = String.Empty
        Dim filepath As String = String.Empty
        If m_cacheTable.Rows.Count > 0 Then
            For Each row As DataRow In m_cacheTable.Rows
                'set the first time date for the templates
                Select Case CStr(row("DocumentType"))
                    Case CStr(PrintCenter.TExternalElementType.CrystalDocument)
                        dir = IO.Path.Combine(Application.StartupPath, "Documents")
                    Case CStr(PrintCenter.TExternalElementType.ExcelDocument)
                        dir = IO.Path.Combine(Application.StartupPath, "Templates")
                    Case CStr(PrintCenter.TExternalElementType.UserReportsDocument), CStr(PrintCenter.TExternalElementType.UsersReport)
                        dir = IO.Path.Combine(Application.StartupPath, "UsersReports")
                End Select
                filepath = IO.Path.Combine(dir, CStr(row("Path")))
                ' Rows whose file is absent keep their resource LastChange. They are dropped at
                ' save time unless a loader marks them Available.
                If IO.File.Exists(filepath) Then
                    Dim fi As New IO.FileInfo(filepath)
                    row("LastChange") = fi.LastWriteTime.ToString(TimeStampDateTimeFormat, CultureInfo.InvariantCulture)
                End If
            Next
        End If
    End Sub
#End Region

#Region "CacheIsOutOfDate"
    ''' <summary>
    ''' Returns True when the saved file lacks a Documents table, misses a file on disk, holds a
    ''' stale entry or a row for a file no longer present, or cannot be read.
    ''' </summary>
    Private Function CacheIsOutOfDate() As Boolean
        Dim result As Boolean = False
        Dim lastUpdate As String = String.Empty
        Dim path As String = String.Empty

        Try
            If IO.File.Exists(DocumentDetailsCacheFilePath) Then
                Dim ds As New DataSet
                ds.ReadXml(DocumentDetailsCacheFilePath)
                Dim cacheTable As DataTable = ds.Tables("Documents")
                Dim rowCounter As Integer = 0
                ' Disposing the DataSet leaves the extracted table usable for the checks below.
                ds.Dispose()
                Dim lastChange As String = String.Empty
                If cacheTable Is Nothing Then
                    Return True
                End If
                ' file list view with extensions .mur .xml .xls .xlsx
                Dim documentList As DataView = cacheTable.DefaultView
                Dim fileListView As New List(Of String)
                If IO.Directory.Exists(IO.Path.Combine(Application.StartupPath, "Templates")) Then
                    fileListView.AddRange(IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "Templates")))
                End If
                ' add user report
                If IO.Directory.Exists(IO.Path.Combine(Application.StartupPath, "UsersReports")) Then
                    fileListView.AddRange(IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "UsersReports")))
                End If
                ' EndsWith has no dot, so any name ending in these letters is kept. Files with
                ' other endings in Templates and UsersReports are ignored.
                fileListView.RemoveAll(Function(f) Not f.EndsWith("mur") AndAlso _
                                                   Not f.EndsWith("xml") AndAlso _
                                                   Not f.EndsWith("xls") AndAlso _
                                                   Not f.EndsWith("xlsx"))
                ' add crystal reports 
                If IO.Directory.Exists(IO.Path.Combine(Application.StartupPath, "Documents")) Then
                    fileListView.AddRange(IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "Documents")))
                End If
                ' select only crystal reports from Document folder
                fileListView.RemoveAll(Function(f) f.Contains(IO.Path.DirectorySeparatorChar & "Documents" & IO.Path.DirectorySeparatorChar) And Not f.EndsWith("rpt"))
                For Each file In fileListView
                    ' Single quotes are doubled so file names containing ' stay valid inside the
                    ' RowFilter literal.
                    documentList.RowFilter = "Path = '" & IO.Path.GetFileName(file).Replace("'", "''") & "'"
                    If documentList.ToTable().Rows.Count = 0 Then
                        Return True
                    Else
                        lastChange = CStr(documentList.ToTable().Rows(0).Item("LastChange"))
                        Dim fileX As New IO.FileInfo(file)
                        If FileWasModified(fileX, lastChange) Then
                            Return True
                        End If
                        ' Counts the cache rows matched by real files, which is checked against
                        ' the table size below.
                        rowCounter += 1
                    End If
                Next
                ' Example: 5 cached rows but only 4 matching files means a file was deleted, so
                ' the cache is rebuilt.
                If cacheTable.Rows.Count <> rowCounter Then
                    Return True
                End If
            End If
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.CacheIsOutOfDate")
            ' Any read or parse error forces a rebuild rather than trusting a damaged file.
            result = True
        End Try
        Return result
    End Function
#End Region

#Region "LoadCacheFile"
    Private Sub LoadCacheFile()
        Try
            Dim dsCache As New DataSet
            dsCache.ReadXml(DocumentDetailsCacheFilePath)
            ' A file without a Documents table throws here. The Catch then leaves m_cacheTable as
            ' Nothing.
            m_cacheTable = dsCache.Tables("Documents").Copy()
            dsCache.Dispose()
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.LoadCacheFile()")
        End Try
    End Sub
#End Region

#Region "SaveCacheFile"
    ''' <summary>
    ''' The passed table is changed in place: unavailable rows and the Available column are removed
    ''' before the copy is written.
    ''' </summary>
    Private Sub SaveCacheFile(ByRef tableX As DataTable)
        Try
            ' Create Serialization folder
            Dim serializationDirectory As String = IO.Path.Combine(SerializationFolder, SerializationIndex.ToString)
            If Not IO.Directory.Exists(serializationDirectory) Then
                IO.Directory.CreateDirectory(serializationDirectory)
            End If

            ' Remove unavailable files
            If tableX.Columns.Contains("Available") Then
                RemoveUnavailableRows(tableX)
                ' The Available column is runtime-only state. The constructor adds it back on the
                ' next start.
                tableX.Columns.Remove(tableX.Columns("Available"))
            End If
            ' Create dataSet
            Dim dsCache As New DataSet("DocumentDetailsCache")
            Dim dtProperties As DataTable = New DataTable("CacheProperties")
            dtProperties.Columns.Add(New DataColumn("Version"))
            dtProperties.Columns.Add(New DataColumn("LastUpdate"))
            Dim drProperties As DataRow = dtProperties.NewRow
            ' The Version written here is read back by ValidateTemplateXMLSchema. A lower value
            ' makes the next start rebuild the cache.
            drProperties("Version") = CStr(DocumentDetailsCacheVersion)
            drProperties("LastUpdate") = Now().ToString(TimeStampDateTimeFormat)
            dtProperties.Rows.Add(drProperties)
            dsCache.Tables.Add(dtProperties)
            ' Writes a copy, because a DataTable can belong to only one DataSet.
            dsCache.Tables.Add(tableX.Copy())

            ' Save cache file
            dsCache.WriteXml(DocumentDetailsCacheFilePath)
            dsCache.Dispose()
        Catch ex As Exception
            ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.SaveCacheFile()")
        End Try


    End Sub
#End Region

#Region "ValidateTemplateXMLSchema"
    Private Function ValidateTemplateXMLSchema() As Boolean
        ' -1 stays in place when the file holds no Version value, so such a file always fails the
        ' version check.
        Dim fileVersion As Double = -1.0
        m_cacheSchemaMatch = False
        If IO.File.Exists(DocumentDetailsCacheFilePath) Then
            m_cacheSchemaMatch = True
            Try
                Dim dsDefault As New DataSet()
                dsDefault.ReadXml(Me.GetType().Assembly.GetManifestResourceStream("DefaultDocumentDetailsCache.xml"))
                Dim ms As New IO.MemoryStream
                ' Infers the schema of the embedded default cache and turns it into an XmlSchema
                ' through a memory stream. The saved file must match the layout of that resource.
                Dim msBuff() As Byte = Encoding.Unicode.GetBytes(dsDefault.GetXmlSchema())
                dsDefault.Dispose()
                ms.Write(msBuff, 0, msBuff.Length)
                ms.Flush()
                ms.Position = 0
                Dim xmlSchema As Xml.Schema.XmlSchema = Xml.Schema.XmlSchema.Read(ms, Nothing)
                ms.Close() : ms.Dispose()
                Dim settings As New Xml.XmlReaderSettings()

                settings.Schemas.Add(xmlSchema)
                settings.ValidationType = Xml.ValidationType.Schema
                ' Warnings are reported as well, so any mismatch reaches ValidationCallBack
                ' instead of being ignored.
                settings.ValidationFlags = settings.ValidationFlags Or _
                Xml.Schema.XmlSchemaValidationFlags.ReportValidationWarnings
                ' With a handler attached, validation problems are reported here instead of
                ' thrown, and the read continues.
                AddHandler settings.ValidationEventHandler, AddressOf ValidationCallBack
                ' Using closes the file also when a malformed file makes Read throw, so the cache
                ' can be saved over it.
                Using xmlReader As Xml.XmlReader = Xml.XmlReader.Create(DocumentDetailsCacheFilePath, settings)
                    Dim elementName As String = String.Empty
                    ' The last Version text node wins. A file without one keeps -1 and fails the
                    ' version check below.
                    While xmlReader.Read()
                        Select Case xmlReader.NodeType
                            Case Xml.XmlNodeType.Element
                                elementName = xmlReader.Name
                            Case Xml.XmlNodeType.Text
                                If elementName = "Version" Then
                                    fileVersion = CType(xmlReader.Value, Double)
                                End If
                        End Select
                    End While
                End Using

                ' Example: a saved Version of 2.5 is lower than 3.0, so the cache is rebuilt.
                If fileVersion < DocumentDetailsCacheVersion Then
                    m_cacheSchemaMatch = False
                End If
            Catch ex As Xml.XmlException
                m_cacheSchemaMatch = False
            Catch ex As Xml.Schema.XmlSchemaException
                m_cacheSchemaMatch = False
            Catch ex As Exception
                m_cacheSchemaMatch = False
                ShowError(ex, "Telbebex.Documents.DocumentDetailsCache.ValidationCallBack()")
            End Try
        End If
        Return m_cacheSchemaMatch
    End Function


    Private Sub ValidationCallBack(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        ' One event of any severity is enough to reject the file.
        m_cacheSchemaMatch = False
    End Sub
#End Region

#Region "DocumentDetailsToDocuments"
    ''' <summary>
    ''' Excel templates carry no database type, user level or NoFilters, so fixed values and the
    ''' defaults are used.
    ''' </summary>
    Private Function ExcelDocumentDetailsToDocumentDetails(ByVal value As ExcelDocument.ExcelDocumentsDetails) _
     As PrintCenter.DocumentDetails
        Return New PrintCenter.DocumentDetails() With _
         {.Name = value.Caption, _
          .Path = value.FilePath, _
          .Group = value.Type, _
          .Description = value.Description, _
          .DocumentType = PrintCenter.TExternalElementType.ExcelDocument, _
          .Country = value.Country, _
          .VisualStyle = value.VisualStyle, _
          .DatabaseType = -1, _
          .UserLevel = 0, _
          .ID = 0, _
          .Author = value.Author}

    End Function

    ''' <summary>
    ''' Same mapping as the Excel converter, only with the Crystal document type.
    ''' </summary>
    Private Function CrystalDocumentDetailsToDocumentDetails(ByVal value As CrystalReportsDocument.CrystalDocumentsDetails) _
     As PrintCenter.DocumentDetails
        Return New PrintCenter.DocumentDetails() With _
         {.Name = value.Caption, _
          .Path = value.FilePath, _
          .Group = value.Type, _
          .Description = value.Description, _
          .DocumentType = PrintCenter.TExternalElementType.CrystalDocument, _
          .Country = value.Country, _
          .VisualStyle = value.VisualStyle, _
          .DatabaseType = -1, _
          .UserLevel = 0, _
          .ID = 0, _
          .Author = value.Author}

    End Function

    ''' <summary>
    ''' Takes the database type, user level and NoFilters from the document. No Author is set, so
    ''' that field keeps its default.
    ''' </summary>
    Private Function UserDocumentDetailsToDocumentDetails(ByVal value As UserReportsDocument.UserDocumentDetails) _
        As PrintCenter.DocumentDetails
        Return New PrintCenter.DocumentDetails() With _
                {.Name = value.Caption, _
                 .Path = value.FilePath, _
                 .Group = value.Type, _
                 .Description = value.Description, _
               .DocumentType = PrintCenter.TExternalElementType.UserReportsDocument, _
               .NoFilters = value.NoFilters, _
               .Country = value.Country, _
               .VisualStyle = value.VisualStyle, _
               .DatabaseType = value.DatabaseType, _
               .UserLevel = value.UserLevel, _
               .ID = 0}
    End Function

    ''' <summary>
    ''' Visual style is always Classic for plain user reports.
    ''' </summary>
    Private Function UserReportDetailsToDocumentDetails(ByVal value As UserReport.UserReportDetails) _
        As PrintCenter.DocumentDetails
        Return New PrintCenter.DocumentDetails() With _
                {.Name = value.Caption, _
                 .Path = value.FilePath, _
                 .Group = value.Type, _
                 .Description = value.Description, _
                 .DocumentType = PrintCenter.TExternalElementType.UsersReport, _
                .Country = value.Country, _
                .VisualStyle = TDocStyles.Classic, _
                .DatabaseType = value.DatabaseType, _
                .UserLevel = value.UserLevel, _
                .ID = 0, _
                .Author = value.Author, _
                .NoFilters = value.NoFilters}
    End Function
#End Region

#Region "RemoveUnavailableRows"
    ''' <summary>
    ''' The index advances only when a row is kept, because RemoveAt shifts the later rows down.
    ''' Example: [F, T, F] removes index 0, keeps T (i becomes 1), then removes the last row and
    ''' stops at i = 1.
    ''' </summary>
    Private Sub RemoveUnavailableRows(ByRef tableX As DataTable)
        If tableX.Rows.Count > 0 Then
            Dim i As Integer = 0
            Do
                If CBool(tableX.Rows(i)("Available")) = False Then
                    tableX.Rows.RemoveAt(i)
                Else : i += 1
                End If
            Loop Until i >= tableX.Rows.Count
        End If
    End Sub
#End Region

#Region "IsThereUnavailableDocs"
    Private Function IsThereUnavailableDocs() As Boolean
        Dim result As Boolean = False
        ' After SaveCacheFile has removed the column, this always returns False.
        If m_cacheTable.Columns.Contains("Available") Then
            For Each row As DataRow In m_cacheTable.Rows
                If CBool(row("Available")) = False Then
                    result = True
                    Exit For
                End If
            Next
        End If
        Return result
    End Function
#End Region

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless.
        If Not Me.disposedValue Then
            If disposing Then
                If Not m_cacheTable Is Nothing Then
                    ' Clears the rows before disposing. A table handed out by CacheTable is that
                    ' same object.
                    m_cacheTable.Clear()
                    m_cacheTable.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub

End Class
#End Region
