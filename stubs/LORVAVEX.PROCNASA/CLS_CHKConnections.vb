' Stand-in for the maker's PROCNASA holder of the book database's connection and transaction during
' a structure check. They are SQL Server objects: here the connection is made from the settings but
' not opened (there is no SQL Server), so code that uses it reports that it can't connect.
Imports System.Data.SqlClient

Namespace LORVAVEX.PROCNASA.Clases
    Public Class CLS_CHKConnections
        Public Property ConnectionEbook As SqlConnection
        Public Property TransactionEbook As SqlTransaction

        Public Sub StartConnectionsAndTransactions()
            ConnectionEbook = New SqlConnection([GLOBAL].CONFIG.SystemConnectionString)
        End Sub

        Public Sub CloseWithCommit()
            Close()
        End Sub

        Public Sub CloseWithRollBack()
            Close()
        End Sub

        Private Sub Close()
            If ConnectionEbook IsNot Nothing Then ConnectionEbook.Dispose()
            DataAccess.SqlHelper.CHKConnections = Nothing
        End Sub
    End Class
End Namespace
