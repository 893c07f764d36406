' Stand-in helper for Facturak's books on the stand-in database: a book's header rows read into and
' written from an entity whose properties are named like the columns.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace LORVAVEX.MINETRA.Satelites.Facturak
    Friend Module FacturakBooks
        Public Function Connection() As String
            Return New CLS_MAESTRA().ConnectionString
        End Function

        Public Function Rows(book As String, filter As String, Optional params As Dictionary(Of String, Object) = Nothing) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND {1} ORDER BY NUM_DOC", New CLS_MAESTRA().GetHeaderTableName(book), filter), Connection(), params)
        End Function

        ''' <summary>The first row that matches, copied into a new entity (Nothing when none does).</summary>
        Public Function Read(Of T As New)(book As String, filter As String, Optional params As Dictionary(Of String, Object) = Nothing) As T
            Dim table = Rows(book, filter, params)
            If table.Rows.Count = 0 Then Return Nothing
            Return Fill(Of T)(table.Rows(0))
        End Function

        Public Function Fill(Of T As New)(row As DataRow) As T
            Dim entity As New T
            For Each p In GetType(T).GetProperties()
                Dim column = If(p.Name = "Id", If(row.Table.Columns.Contains("idDet"), "idDet", "NUM_DOC"), p.Name)
                If Not row.Table.Columns.Contains(column) OrElse IsDBNull(row(column)) OrElse Not p.CanWrite Then Continue For
                p.SetValue(entity, If(p.PropertyType.IsEnum, [Enum].ToObject(p.PropertyType, Convert.ToInt32(row(column))), Convert.ChangeType(row(column), p.PropertyType)))
            Next
            Return entity
        End Function

        ''' <summary>Inserts a row with the next document number of the book; returns it.</summary>
        Public Function Insert(book As String, values As Dictionary(Of String, Object)) As Integer
            Dim key = New Dictionary(Of String, Object) From {{"@Book", book}}
            Dim id = Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @Book", Connection(), key))
            SqlHelper.ExecuteNonQuery("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @Book", Connection(), key)
            values("NUM_DOC") = id
            values("CVE_ENC") = id
            SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", New CLS_MAESTRA().GetHeaderTableName(book), String.Join(", ", values.Keys), String.Join(", ", values.Keys.Select(Function(k) "@" & k))),
                Connection(), values.ToDictionary(Function(v) "@" & v.Key, Function(v) v.Value))
            Return id
        End Function

        Public Sub Update(book As String, id As Integer, values As Dictionary(Of String, Object))
            Dim params = values.ToDictionary(Function(v) "@" & v.Key, Function(v) v.Value)
            params("@Id__") = id
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @Id__", New CLS_MAESTRA().GetHeaderTableName(book), String.Join(", ", values.Keys.Select(Function(k) k & " = @" & k))), Connection(), params)
        End Sub

        ''' <summary>The values of an entity's properties that are columns of the book (enums as numbers, an unset date as NULL).</summary>
        Public Function Values(book As String, entity As Object) As Dictionary(Of String, Object)
            Dim columns = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", New CLS_MAESTRA().GetHeaderTableName(book)), Connection()).Columns
            Dim result As New Dictionary(Of String, Object)
            For Each p In entity.GetType().GetProperties()
                If p.Name = "Id" OrElse Not columns.Contains(p.Name) Then Continue For
                Dim value = p.GetValue(entity)
                result(p.Name) = If(value IsNot Nothing AndAlso value.GetType().IsEnum, Convert.ToInt32(value), If(Date.MinValue.Equals(value), DBNull.Value, value))
            Next
            Return result
        End Function
    End Module
End Namespace
