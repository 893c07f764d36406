' Stand-in for the maker's PROCNASA transaction holder, over the stand-in database: one open
' connection with a transaction that the caller commits or rolls back (deferred: with the database's
' write-ahead log, other connections may still write meanwhile).
Imports Mono.Data.Sqlite

Namespace LORVAVEX.PROCNASA.DataAccess
    Public Class CLS_SqlCommandWithTransaction
        Implements IDisposable

        Public ReadOnly Property Connection As SqliteConnection
        Public ReadOnly Property Transaction As SqliteTransaction

        Public Sub New(connectionString As String)
            _Connection = SqlHelper.OpenConnection(connectionString)
            _Transaction = _Connection.BeginTransaction(True)
        End Sub

        ''' <summary>Runs a query inside the transaction.</summary>
        Public Function ExecuteDatatable(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As DataTable
            Using cmd = Connection.CreateCommand()
                cmd.Transaction = Transaction
                cmd.CommandText = sql
                SqlHelper.AddParameters(cmd, parameters)
                Return SqlHelper.Fill(cmd)
            End Using
        End Function

        Public Sub CommitTransaction()
            Transaction.Commit()
        End Sub

        ''' <summary>Runs a statement inside the transaction; returns the rows it changed.</summary>
        Public Function ExecuteNonQuery(sql As String) As Integer
            Using cmd = Connection.CreateCommand()
                cmd.Transaction = Transaction
                cmd.CommandText = sql
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub RollBackTransaction()
            Transaction.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Transaction.Dispose()
            Connection.Dispose()
        End Sub
    End Class
End Namespace
