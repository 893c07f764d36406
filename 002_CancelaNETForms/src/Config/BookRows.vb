Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

''' <summary>Reads and writes the documents of an eBook book of the project's database (header table, detail table, next folio).</summary>
Friend Module BookRows
    Public Function Connection() As String
        Return New CLS_MAESTRA().ConnectionString
    End Function

    Public Function HeaderTable(book As String) As String
        Dim table = New CLS_MAESTRA().GetHeaderTableName(book)
        If String.IsNullOrEmpty(table) Then Throw New Exception(String.Format("No existe el libro {0}; ejecute la verificación de tablas (CHK).", book))
        Return table
    End Function

    Public Function DetailTable(book As String) As String
        Return New CLS_MAESTRA().GetDetailTableName(book)
    End Function

    Public Function Query(sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, Connection(), params)
    End Function

    Public Sub Execute(sql As String, Optional params As Dictionary(Of String, Object) = Nothing)
        SqlHelper.ExecuteNonQuery(sql, Connection(), params)
    End Sub

    ''' <summary>Takes the book's next document number.</summary>
    Public Function NextFolio(book As String) As Integer
        Dim p = New Dictionary(Of String, Object) From {{"@book", book}}
        Dim folio = Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", Connection(), p))
        Execute("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @book", p)
        Return folio
    End Function

    ''' <summary>Inserts a header document with the field values; returns its number.</summary>
    Public Function InsertDocument(book As String, values As Dictionary(Of String, Object)) As Integer
        Dim id = NextFolio(book)
        Dim p = values.ToDictionary(Function(v) "@" & v.Key, Function(v) v.Value)
        p("@NUM_DOC") = id
        p("@USUARIO") = If(LORVAVEX.PROCNASA.[GLOBAL].gUsuario Is Nothing, Nothing, LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Login)
        p("@FHA_ALTA") = Now
        Execute(String.Format("INSERT INTO {0} (NUM_DOC, CVE_ENC, USUARIO, FHA_ALTA, {1}) VALUES (@NUM_DOC, @NUM_DOC, @USUARIO, @FHA_ALTA, {2})", HeaderTable(book),
                              String.Join(", ", values.Keys), String.Join(", ", values.Keys.Select(Function(k) "@" & k))), p)
        Return id
    End Function

    Public Sub UpdateDocument(book As String, id As Integer, values As Dictionary(Of String, Object))
        Dim p = values.ToDictionary(Function(v) "@" & v.Key, Function(v) v.Value)
        p("@NUM_DOC") = id
        Execute(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @NUM_DOC", HeaderTable(book), String.Join(", ", values.Keys.Select(Function(k) k & " = @" & k))), p)
    End Sub

    Public Sub DeleteDocument(book As String, id As Integer)
        Dim p = New Dictionary(Of String, Object) From {{"@id", id}}
        If Not String.IsNullOrEmpty(DetailTable(book)) Then Execute(String.Format("DELETE FROM {0} WHERE NUM_DOC = @id", DetailTable(book)), p)
        Execute(String.Format("DELETE FROM {0} WHERE NUM_DOC = @id", HeaderTable(book)), p)
    End Sub
End Module
