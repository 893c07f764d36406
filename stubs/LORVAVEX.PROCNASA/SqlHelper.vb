' Stand-in for the maker's PROCNASA SqlHelper, over the stand-in database: a connection string's
' database (database=X or Initial Catalog=X) is the SQLite file X.sqlite in the folder named by
' CANCELANET_DATA (default: the working folder). A missing file is created from X.sql in that folder
' when there is one. SQL is run as it is given, but for a parenthesised query followed by ORDER BY,
' which SQL Server takes and SQLite reads as SELECT * FROM (query): what else SQLite can't run fails
' with SQLite's message.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace LORVAVEX.PROCNASA.DataAccess
    Public Class SqlHelper
        ''' <summary>The connections of a structure check in progress, shared by the code it runs.</summary>
        Public Shared Property CHKConnections As Clases.CLS_CHKConnections

        Public Shared Function DataFolder() As String
            Dim folder = Environment.GetEnvironmentVariable("CANCELANET_DATA")
            Return If(String.IsNullOrEmpty(folder), Environment.CurrentDirectory, folder)
        End Function

        Public Shared Function DatabaseName(connectionString As String) As String
            Dim m = Regex.Match(If(connectionString, ""), "(?:^|;)\s*(?:database|initial catalog)\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            If Not m.Success OrElse m.Groups(1).Value.Trim() = "" Then Throw New Exception("La cadena de conexión no indica la base de datos.")
            Return m.Groups(1).Value.Trim()
        End Function

        ''' <summary>Opens the database of a connection string, creating it from its schema when missing.</summary>
        Public Shared Function OpenConnection(connectionString As String) As SqliteConnection
            Dim name = DatabaseName(connectionString)
            Dim file = Path.Combine(DataFolder(), name & ".sqlite")
            Dim schema = Path.Combine(DataFolder(), name & ".sql")
            Dim create = Not System.IO.File.Exists(file)
            If create AndAlso Not System.IO.File.Exists(schema) Then Throw New Exception(String.Format("No existe la base de datos {0}.", name))
            ' Write-ahead log: a reader's open transaction doesn't block another connection's writes.
            Dim conn As New SqliteConnection("Data Source=" & file & ";Journal Mode=Wal")
            conn.Open()
            If create Then
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = System.IO.File.ReadAllText(schema)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return conn
        End Function

        Public Shared Function VerifyDatabaseConnection(connectionString As String) As Boolean
            Try
                OpenConnection(connectionString).Dispose()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function ExecuteDatatable(sql As String, connectionString As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As DataTable
            Using conn = OpenConnection(connectionString), cmd = conn.CreateCommand()
                cmd.CommandText = If(sql.TrimStart().StartsWith("("), "SELECT * FROM " & sql, sql)
                AddParameters(cmd, parameters)
                Return Fill(cmd)
            End Using
        End Function

        ''' <summary>The rows a command returns.</summary>
        Friend Shared Function Fill(cmd As SqliteCommand) As DataTable
            Dim table As New DataTable()
            Using reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        Public Shared Function ExecuteDatatable(sql As String, connection As SqlClient.SqlConnection, timeout As Integer) As DataTable
            Return ExecuteDatatable(sql, connection.ConnectionString)
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, connectionString As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As Integer
            Using conn = OpenConnection(connectionString), cmd = conn.CreateCommand()
                cmd.CommandText = sql
                AddParameters(cmd, parameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function ExecuteScalar(sql As String, connectionString As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As Object
            Using conn = OpenConnection(connectionString), cmd = conn.CreateCommand()
                cmd.CommandText = sql
                AddParameters(cmd, parameters)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>A SQL Server connection string; its database names the stand-in database.</summary>
        Public Shared Function BuildSQLConnectionString(server As String, user As String, password As String, database As String) As String
            Return String.Format("server={0};uid={1};pwd={2};database={3}", server, user, password, database)
        End Function

        ''' <summary>SQLite keeps no stored procedures, so none exists.</summary>
        Public Shared Function StoreProcedureExists(name As String) As Boolean
            Return False
        End Function

        Friend Shared Sub AddParameters(cmd As SqliteCommand, parameters As IDictionary(Of String, Object))
            If parameters Is Nothing Then Return
            For Each p In parameters
                cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
            Next
        End Sub
    End Class
End Namespace
