' Stand-in for the maker's PROCNASA framework: the members part 001 calls beyond those other parts
' use (background step payloads, statements inside a transaction, connection strings of a project,
' the password of the user logged in).
Namespace LORVAVEX.PROCNASA.BackgroundTask
    Partial Public Class CLS_BackgroundResponseInfo
        Public Property TableValue As DataTable
        Public Property MssgDet As String
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.DataAccess
    Partial Public Class CLS_SqlCommandWithTransaction
        ''' <summary>Runs a statement inside the transaction; returns the rows it changed.</summary>
        Public Function ExecuteNonQuery(sql As String) As Integer
            Using cmd = Connection.CreateCommand()
                cmd.Transaction = Transaction
                cmd.CommandText = sql
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Partial Public Class SqlHelper
        ''' <summary>A SQL Server connection string; its database names the stand-in database.</summary>
        Public Shared Function BuildSQLConnectionString(server As String, user As String, password As String, database As String) As String
            Return String.Format("server={0};uid={1};pwd={2};database={3}", server, user, password, database)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.Classes
    Partial Public Class CLS_USUARIO
        Public Property Password As String
    End Class
End Namespace
