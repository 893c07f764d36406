' Stand-in for the maker's eBook book data set: the header rows of a book that match a filter, to
' edit in place and write back with Update.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_BookDataset
        Private ReadOnly m_Maestra As New DataLayer.CLS_MAESTRA
        Private ReadOnly m_Table As String

        Public ReadOnly Property HeaderTable As DataTable

        Public Sub New(bookName As String, filter As String)
            m_Table = m_Maestra.GetHeaderTableName(bookName)
            _HeaderTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", m_Table, filter), m_Maestra.ConnectionString)
            For Each column As DataColumn In HeaderTable.Columns
                column.ReadOnly = False
            Next
            HeaderTable.AcceptChanges()
        End Sub

        ''' <summary>Writes the changed rows back, column by column, by NUM_DOC.</summary>
        Public Sub Update()
            For Each row As DataRow In HeaderTable.Rows
                If row.RowState <> DataRowState.Modified Then Continue For
                Dim values = HeaderTable.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName.ToUpperInvariant() <> "NUM_DOC").ToDictionary(Function(c) "@" & c.ColumnName, Function(c) row(c))
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @NUM_DOC__", m_Table, String.Join(", ", values.Keys.Select(Function(k) k.Substring(1) & " = " & k))), m_Maestra.ConnectionString,
                    New Dictionary(Of String, Object)(values) From {{"@NUM_DOC__", row("NUM_DOC")}})
            Next
            HeaderTable.AcceptChanges()
        End Sub
    End Class
End Namespace
