' Stand-in for the maker's PROCNASA SqlHelper, over the stand-in database: a connection string's
' database (database=X or Initial Catalog=X) is the SQLite file X.sqlite in the folder named by
' CANCELANET_DATA (default: the working folder). A missing file is created from X.sql in that folder
' when there is one. SQL is run as it is given, but for a parenthesised query followed by ORDER BY,
' which SQL Server takes and SQLite reads as SELECT * FROM (query), and two T-SQL forms ExecuteNonQuery
' takes as SQL Server does: IF OBJECT_ID('name') IS NULL <statement> runs the statement only when no
' table of that name exists; CREATE PROCEDURE / ALTER PROCEDURE name keep the procedure's text under
' its name in table dbPROCEDURES. What else SQLite can't run fails with SQLite's message.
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
                Dim ifMissing = Regex.Match(sql, "^\s*IF\s+OBJECT_ID\s*\(\s*'([^']+)'\s*\)\s+IS\s+NULL\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If ifMissing.Success Then
                    cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @name COLLATE NOCASE"
                    cmd.Parameters.AddWithValue("@name", ifMissing.Groups(1).Value)
                    If CLng(cmd.ExecuteScalar()) > 0 Then Return -1
                    cmd.Parameters.Clear()
                    sql = ifMissing.Groups(2).Value
                End If
                Dim procedure = Regex.Match(sql, "^\s*(CREATE|ALTER)\s+PROCEDURE\s+([^\s(]+)", RegexOptions.IgnoreCase)
                If procedure.Success Then
                    parameters = New Dictionary(Of String, Object) From {{"@name", procedure.Groups(2).Value}, {"@text", sql}}
                    sql = ProceduresTable & If(procedure.Groups(1).Value.ToUpper() = "CREATE", "INSERT INTO dbPROCEDURES (Name, Text) VALUES (@name, @text)", "UPDATE dbPROCEDURES SET Text = @text WHERE Name = @name")
                End If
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

        Private Const ProceduresTable As String = "CREATE TABLE IF NOT EXISTS dbPROCEDURES (Name TEXT PRIMARY KEY COLLATE NOCASE, Text TEXT); "

        ''' <summary>Whether the system database keeps the procedure (see ExecuteNonQuery).</summary>
        Public Shared Function StoreProcedureExists(name As String) As Boolean
            Return CLng(ExecuteScalar(ProceduresTable & "SELECT COUNT(*) FROM dbPROCEDURES WHERE Name = @name", [GLOBAL].CONFIG.SystemConnectionString, New Dictionary(Of String, Object) From {{"@name", name}})) > 0
        End Function

        Friend Shared Sub AddParameters(cmd As SqliteCommand, parameters As IDictionary(Of String, Object))
            If parameters Is Nothing Then Return
            For Each p In parameters
                cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
            Next
        End Sub
    End Class
End Namespace
