Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Data

    ''' <summary>
    ''' The program's database, reached through MySqlConnector. Values go as positional "?"
    ''' parameters. Each call opens its own pooled connection; a reader closes it with itself.
    ''' The callers write SQL Server syntax; what MariaDB cannot read is rewritten when a command
    ''' is made (see Rewrite).
    ''' </summary>
    Public Class Database

        Public Enum DatabaseTypes
            Access
            MySQL
        End Enum

        ' A quoted literal ('' and backslash escapes inside); matched first and kept as it is.
        Private Const Literal As String = "'(?:[^'\\]|\\.|'')*'"

        Private Shared ReadOnly m_sqlServerSyntax As New Regex(Literal &
            "|\[(?<name>[^\]]+)\]" &
            "|CONVERT\(\s*char\s*,\s*(?<date>[^,()]+?)\s*,\s*(?<style>104|101)\s*\)" &
            "|(?<varchar>\bAS\s+varchar\s*\(\s*\d+\s*\))", RegexOptions.IgnoreCase)

        ' A function call joined to a literal with +, e.g. CAST(x AS char) + '%'.
        Private Shared ReadOnly m_textJoin As New Regex(Literal &
            "|(?<call>\b\w+\s*\((?>[^()']+|" & Literal & "|\((?<open>)|\)(?<-open>))*(?(open)(?!))\))\s*\+\s*(?<text>" & Literal & ")")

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
            Dim command As New MySqlCommand(Rewrite(sql), connection)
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
        ''' The SQL in MariaDB's syntax: [name] becomes `name`, CONVERT(char, date, 104) and
        ''' (..., 101) become DATE_FORMAT in the same text (dd.MM.yyyy, MM/dd/yyyy), CAST(x AS
        ''' varchar(n)) becomes CAST(x AS char) and call + 'text' becomes CONCAT(call, 'text').
        ''' Quoted literals are left as they are.
        ''' </summary>
        Private Shared Function Rewrite(ByVal sql As String) As String
            sql = m_sqlServerSyntax.Replace(sql,
                Function(m As Match)
                    If m.Groups("name").Success Then Return "`" & m.Groups("name").Value & "`"
                    If m.Groups("varchar").Success Then Return "AS char"
                    If Not m.Groups("date").Success Then Return m.Value
                    Return String.Format("DATE_FORMAT({0}, '{1}')", m.Groups("date").Value, If(m.Groups("style").Value = "104", "%d.%m.%Y", "%m/%d/%Y"))
                End Function)
            Return m_textJoin.Replace(sql,
                Function(m As Match) If(m.Groups("call").Success, String.Format("CONCAT({0}, {1})", m.Groups("call").Value, m.Groups("text").Value), m.Value))
        End Function

        ''' <summary>
        ''' Escapes a value for a quoted SQL literal: quotes are doubled and backslashes escaped.
        ''' </summary>
        Public Function ParseInputParameter(ByVal value As String, ByVal flag As Boolean) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

    End Class

End Namespace
