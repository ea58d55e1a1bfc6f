Imports MySqlConnector

Namespace Data

    ''' <summary>
    ''' The program's database, reached through MySqlConnector. Values go as positional "?"
    ''' parameters. Each call opens its own pooled connection; a reader closes it with itself.
    ''' </summary>
    Public Class Database

        Public Enum DatabaseTypes
            Access
            MySQL
        End Enum

        Private ReadOnly m_connectionString As String

        Public Sub New(ByVal connectionString As String)
            m_connectionString = connectionString
            Using connection As New MySqlConnection(m_connectionString)
                connection.Open()
            End Using
        End Sub

        Public ReadOnly Property DatabaseType As DatabaseTypes
            Get
                Return DatabaseTypes.MySQL
            End Get
        End Property

        Private Function CreateCommand(ByVal sql As String, ByVal parameters() As Object) As MySqlCommand
            Dim connection As New MySqlConnection(m_connectionString)
            Dim command As New MySqlCommand(sql, connection)
            If parameters IsNot Nothing Then
                For Each value As Object In parameters
                    command.Parameters.Add(New MySqlParameter With {.Value = If(value, DBNull.Value)})
                Next
            End If
            connection.Open()
            Return command
        End Function

        Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Using command As MySqlCommand = CreateCommand(sql, parameters)
                Try
                    Return command.ExecuteScalar()
                Finally
                    command.Connection.Dispose()
                End Try
            End Using
        End Function

        Public Function ExecuteReader(ByVal sql As String, ByVal ParamArray parameters() As Object) As IDataReader
            Dim command As MySqlCommand = CreateCommand(sql, parameters)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                command.Connection.Dispose()
                Throw
            End Try
        End Function

        Public Function ExecuteDataset(ByVal sql As String) As DataSet
            Dim result As New DataSet
            FillDataset(sql, result, New String() {"Table"})
            Return result
        End Function

        ''' <summary>
        ''' Fills the named tables of the data set; the first result set goes to the first name.
        ''' </summary>
        Public Sub FillDataset(ByVal sql As String, ByVal dataSet As DataSet, ByVal tableNames As String(), ByVal ParamArray parameters() As Object)
            Using command As MySqlCommand = CreateCommand(sql, parameters)
                Try
                    Using adapter As New MySqlDataAdapter(command)
                        For i As Integer = 0 To tableNames.Length - 1
                            adapter.TableMappings.Add(If(i = 0, "Table", "Table" & i), tableNames(i))
                        Next
                        adapter.Fill(dataSet)
                    End Using
                Finally
                    command.Connection.Dispose()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Escapes a value for a quoted SQL literal: quotes are doubled and backslashes escaped.
        ''' </summary>
        Public Function ParseInputParameter(ByVal value As String, ByVal flag As Boolean) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

    End Class

End Namespace
