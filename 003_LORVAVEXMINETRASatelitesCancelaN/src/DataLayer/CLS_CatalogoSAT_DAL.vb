' Replaces the whole contents of a book's header table with the rows of a caller's DataTable.
' SaveCatalog empties the table, builds new rows on the table's own schema and stamps each with
' the block id, today's date and a fixed user. It then bulk-copies them, sets NUM_DOC from CVE_ENC
' and moves the block's folio in dbCONF_BLOQ. Each step uses the shared eBook connection and
' transaction from SqlHelper.CHKConnections when both exist, and otherwise opens its own
' connection from the system connection string. Every failure is rethrown as a plain Exception
' whose message is prefixed with the method name.
Imports System.Data.SqlClient

Namespace DataLayer

    Public Class CLS_CatalogoSAT_DAL

#Region "Properties"
        Private dbMaestraDAL As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
        Private BookBAL As CoreFoundation.eBOOK.BusinessLayer.CLS_Book

        Public Property ConnectionString As String
#End Region

#Region "Constructor"

        ''' <summary>
        ''' The fields are set only when a configuration with a non-empty system connection string
        ''' exists. Otherwise dbMaestraDAL and BookBAL stay Nothing, and SaveCatalog fails at its
        ''' first lookup, with the error reported through its catch.
        ''' </summary>
        Public Sub New()
            If PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                dbMaestraDAL = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
                BookBAL = New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            End If
        End Sub

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Returns 1 on success and never returns any other value. Any failure surfaces as an
        ''' Exception with a message such as "SaveCatalog: Save &lt;book&gt;: &lt;original
        ''' message&gt;".
        ''' </summary>
        Public Function SaveCatalog(ByVal BookName As String, ByVal tb As DataTable) As Integer
            ' Without the shared eBook connection each step below opens its own, so they are joined
            ' in one transaction here: a failed insert leaves the existing catalog in place.
            Dim scope As Transactions.TransactionScope = Nothing
            ' When the shared connection is used, scope stays Nothing and the caller's
            ' TransactionEbook carries the work. That is why Complete and Dispose below use the
            ' null-conditional operator.
            If PROCNASA.DataAccess.SqlHelper.CHKConnections Is Nothing OrElse PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook Is Nothing Then scope = New Transactions.TransactionScope()
            Try
                Dim HeaderTable As String = dbMaestraDAL.GetHeaderTableName(BookName)
                ' Fill runs after the truncate, so this select mainly gives dtSearch the table's
                ' columns, in the table's order, for the rows built below.
                Dim sQuery As String = String.Format("select * from {0} where num_doc >= 0", HeaderTable)
                Dim CVE_BLOQ As String = CStr(BookBAL.GetBook(BookName).Id)
                ' CStr formats today's date with the current culture.
                Dim FHA_ALTA As String = CStr(Date.Today)
                TruncateBookTable(BookName)

                Dim dataAdapter As SqlDataAdapter
                If PROCNASA.DataAccess.SqlHelper.CHKConnections Is Nothing OrElse PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook Is Nothing Then
                    dataAdapter = New SqlDataAdapter(sQuery, PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
                Else
                    Dim command As New SqlCommand(sQuery, PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook, PROCNASA.DataAccess.SqlHelper.CHKConnections.TransactionEbook)
                    dataAdapter = New SqlDataAdapter(command)
                End If

                Using sqlBuilder = New SqlCommandBuilder(dataAdapter)
                    sqlBuilder.QuotePrefix = "["
                    sqlBuilder.QuoteSuffix = "]"
                    dataAdapter.InsertCommand = sqlBuilder.GetInsertCommand(True).Clone
                    dataAdapter.DeleteCommand = sqlBuilder.GetDeleteCommand(True).Clone
                    dataAdapter.UpdateCommand = sqlBuilder.GetUpdateCommand(True).Clone
                    Dim dtSearch = New DataTable("Search")
                    dataAdapter.Fill(dtSearch)

                    ' Rows whose Clave is empty are skipped. If tb has no Clave column, no row is
                    ' skipped.
                    For Each rw As DataRow In tb.Rows
                        If Not HasEmptyClave(rw) Then
                            Dim row As DataRow = dtSearch.NewRow
                            row.Item("CVE_BLOQ") = CVE_BLOQ
                            ' NUM_DOC starts as a placeholder 0 and is overwritten by UpdateBulk
                            ' from CVE_ENC.
                            row.Item("NUM_DOC") = 0
                            row.Item("FHA_ALTA") = FHA_ALTA
                            row.Item("USUARIO") = "LORVAVEX"
                            ' Every column of tb must also exist in the header table, or the
                            ' assignment throws. A tb column with the same name as a stamped
                            ' field, such as CVE_BLOQ, replaces the stamped value.
                            For Each col As DataColumn In rw.Table.Columns
                                row.Item(col.ColumnName) = rw.Item(col.ColumnName)
                            Next
                            dtSearch.Rows.Add(row)
                        End If
                    Next

                    ' The insert must come before UpdateBulk, because the new folio is computed
                    ' from the rows written here.
                    InsertBulk(BookName, dtSearch)

                    UpdateBulk(BookName)

                End Using

                scope?.Complete()
                Return 1

            Catch ex As Exception
                Dim msg As String = String.Format("Save {0}: {1}", BookName, ex.Message)
                Throw New Exception(String.Format("SaveCatalog: {0}", msg))
            Finally
                scope?.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when a Clave column exists and holds DBNull or an empty string. A
        ''' value of " " counts as filled.
        ''' </summary>
        Private Function HasEmptyClave(ByVal rw As DataRow) As Boolean
            If rw.Table.Columns.Contains("Clave") AndAlso (IsDBNull(rw.Item("Clave")) OrElse String.IsNullOrEmpty(CStr(rw.Item("Clave")))) Then
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' TRUNCATE removes all rows at once, with no WHERE. The table name is concatenated
        ''' straight from GetHeaderTableName.
        ''' </summary>
        Private Sub TruncateBookTable(ByVal BookName As String)
            Try
                Dim TableName As String = dbMaestraDAL.GetHeaderTableName(BookName)
                If PROCNASA.DataAccess.SqlHelper.CHKConnections Is Nothing OrElse PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook Is Nothing Then
                    Using Cn As New SqlConnection
                        Cn.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString

                        Cn.Open()
                        Dim cmd As New SqlCommand("Truncate table " + TableName, Cn)
                        cmd.ExecuteNonQuery()
                        Cn.Close()
                    End Using
                Else
                    Dim cmd As New SqlCommand("Truncate table " + TableName, PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook, PROCNASA.DataAccess.SqlHelper.CHKConnections.TransactionEbook)
                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("TruncateBookTable; {0}", ex.Message))
            End Try
        End Sub

        Private Sub InsertBulk(ByVal BookName As String, ByVal data As DataTable)
            Try
                Dim TableName As String = dbMaestraDAL.GetHeaderTableName(BookName)

                If PROCNASA.DataAccess.SqlHelper.CHKConnections Is Nothing OrElse PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook Is Nothing Then
                    ' With no column mappings, SqlBulkCopy maps columns by position. This works
                    ' because dtSearch took its column order from the table itself.
                    Using bulkCopy = New SqlBulkCopy(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
                        bulkCopy.DestinationTableName = TableName
                        bulkCopy.WriteToServer(data)
                        bulkCopy.Close()
                    End Using
                Else
                    ' This path runs inside the caller's transaction, so the copied rows commit or
                    ' roll back with the rest of the caller's work.
                    Using bulkCopy = New SqlBulkCopy(PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook,
                                                     SqlBulkCopyOptions.[Default], PROCNASA.DataAccess.SqlHelper.CHKConnections.TransactionEbook)
                        bulkCopy.DestinationTableName = TableName
                        bulkCopy.WriteToServer(data)
                        bulkCopy.Close()
                    End Using
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("InsertBulk: {0}", ex.Message))
            End Try
        End Sub

        Private Sub UpdateBulk(ByVal BookName As String)
            Try
                Dim TableName As String = dbMaestraDAL.GetHeaderTableName(BookName)
                ' This resolves the same block id that SaveCatalog stamped into CVE_BLOQ.
                Dim Clave_bloq As String = CStr(BookBAL.GetBook(BookName).Id)

                ' The batch holds two statements, and the WHERE applies only to the second. The
                ' first sets NUM_DOC = CVE_ENC on every row. The second sets FOL_ACT for this
                ' block to the largest NUM_DOC plus one: if the largest CVE_ENC is 41, FOL_ACT
                ' becomes 42. If the table is empty, MAX yields NULL, and so does FOL_ACT.
                Dim sSql As String = "UPDATE " & TableName & " SET NUM_DOC = CVE_ENC " &
                                     "UPDATE dbCONF_BLOQ SET FOL_ACT = (select MAX(num_doc)+1 from " & TableName & ") " &
                                     "WHERE CVE_BLOQ = @CVE_BLOQ"

                If PROCNASA.DataAccess.SqlHelper.CHKConnections Is Nothing OrElse PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook Is Nothing Then
                    Using Cn As New SqlConnection
                        Cn.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                        Cn.Open()
                        Dim cmd As New SqlCommand(sSql, Cn)
                        ' Only the block id is passed as a parameter. The table name is part of
                        ' the SQL text.
                        cmd.Parameters.AddWithValue("@CVE_BLOQ", Clave_bloq)
                        cmd.ExecuteNonQuery()
                        Cn.Close()
                    End Using
                Else
                    ' It shares TransactionEbook, so a failure here also rolls back the truncate
                    ' and the insert once the caller abandons the transaction.
                    Dim cmd As New SqlCommand(sSql, PROCNASA.DataAccess.SqlHelper.CHKConnections.ConnectionEbook, PROCNASA.DataAccess.SqlHelper.CHKConnections.TransactionEbook)
                    cmd.Parameters.AddWithValue("@CVE_BLOQ", Clave_bloq)
                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("UpdateBulk: {0}", ex.Message))
            End Try
        End Sub

#End Region

    End Class

End Namespace
