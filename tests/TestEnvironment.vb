Imports System.IO
Imports Telbebex.Common
Imports Telbebex.Data
Imports Telbebex.Setup

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test shares: a fresh application-data folder, the test database and answers to the
''' windows a run opens.
''' </summary>
Public Module TestEnvironment

    Public ReadOnly Property ConnectionString As String
        Get
            Return If(Environment.GetEnvironmentVariable("TELBEBEX_TEST_DB"),
                      "Server=127.0.0.1;Port=3307;Database=telbebex_test;User ID=telbebex;Password=telbebex;AllowUserVariables=true")
        End Get
    End Property

    ''' <summary>
    ''' Points the application-data folder at a new empty folder and clears the test database.
    ''' </summary>
    Public Function NewDatabase() As Database
        Dim folder As String = Path.Combine(Path.GetTempPath(), "telbebex-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Dim db As New Database(ConnectionString)
        Dim tables As New List(Of String)
        Using reader As IDataReader = db.ExecuteReader("SHOW TABLES")
            While reader.Read()
                tables.Add(reader.GetString(0))
            End While
        End Using
        For Each table As String In tables
            db.ExecuteScalar("DELETE FROM `" & table & "`")
        Next
        Return db
    End Function

    Public Function NewConfiguration(ByVal db As Database) As Configuration
        Return New Configuration(db) With {.Country = CommonModule.TCountry.Bulgaria, .Language = CommonModule.TLanguage.English, .ActiveUserID = 1}
    End Function

    ''' <summary>
    ''' Runs the action while the windows it opens are answered: each new window is handed to
    ''' answer, which closes it (a message box by its DialogResult). Returns the titles seen.
    ''' </summary>
    Public Function Answering(ByVal action As Action, Optional ByVal answer As Func(Of Form, Boolean) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each window As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If handled.Contains(window) OrElse Not window.Visible OrElse Not window.Modal Then Continue For
                    handled.Add(window)
                    seen.Add(window.Text)
                    If answer Is Nothing OrElse Not answer(window) Then window.DialogResult = DialogResult.Cancel
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

End Module
