Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

Namespace DataLayer
    ''' <summary>
    ''' Reads and writes the header rows of book ComprobantesACancelar, whose columns are
    ''' CLS_ComprobantesACancelar_Info.FieldName (Id is NUM_DOC).
    ''' </summary>
    Public Class CLS_ComprobantesACancelar_DAL
        Private Const BookName As String = "ComprobantesACancelar"
        Private m_ConnectionString As String

        ''' <summary>The book database of the settings in force unless one is given.</summary>
        Public Property ConnectionString As String
            Get
                If String.IsNullOrEmpty(m_ConnectionString) AndAlso [GLOBAL].CONFIG IsNot Nothing Then Return [GLOBAL].CONFIG.SystemConnectionString
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Private ReadOnly Property HeaderTable As String
            Get
                Return New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
            End Get
        End Property

        Public Function GetEntityObject(Id As Integer) As CLS_ComprobantesACancelar_Info
            Return Find("NUM_DOC = @key", Id)
        End Function

        ''' <summary>The record of the UUID, or Nothing.</summary>
        Public Function GetEntityObject(UUID As String) As CLS_ComprobantesACancelar_Info
            Return Find("UUID = @key", UUID)
        End Function

        ''' <summary>The record Id of the UUID, 0 when there is none.</summary>
        Public Function GetId(UUID As String) As Integer
            Dim info = GetEntityObject(UUID)
            Return If(info Is Nothing, 0, info.Id)
        End Function

        ''' <summary>The records not cancelled yet, valid for a new bulk cancellation (IsValid).</summary>
        Public Function GetVigentes() As DataTable
            Dim table = Query("(Cancelado IS NULL OR Cancelado = 0)")
            table.Columns.Add("IsValid", GetType(Boolean)).DefaultValue = True
            For Each row As DataRow In table.Rows
                row("IsValid") = True
            Next
            Return table
        End Function

        ''' <summary>The records that hold a cancellation receipt.</summary>
        Public Function GetAcuses() As DataTable
            Return Query("Acuse IS NOT NULL AND Acuse <> ''")
        End Function

        ''' <summary>Adds the record with the book's next document number, which it returns.</summary>
        Public Function Insert(info As CLS_ComprobantesACancelar_Info) As Integer
            Dim book = New Dictionary(Of String, Object) From {{"@book", BookName}}
            info.Id = Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @book", ConnectionString, book))
            SqlHelper.ExecuteNonQuery("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @book", ConnectionString, book)
            Dim values = ColumnValues(info)
            values("@CVE_ENC") = info.Id
            values("@USUARIO") = If([GLOBAL].gUsuario Is Nothing, Nothing, [GLOBAL].gUsuario.Login)
            SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", HeaderTable, String.Join(", ", values.Keys.Select(Function(k) k.Substring(1))), String.Join(", ", values.Keys)), ConnectionString, values)
            Return info.Id
        End Function

        Public Function Update(info As CLS_ComprobantesACancelar_Info) As Integer
            Dim values = ColumnValues(info)
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @NUM_DOC", HeaderTable, String.Join(", ", values.Keys.Where(Function(k) k <> "@NUM_DOC").Select(Function(k) k.Substring(1) & " = " & k))), ConnectionString, values)
            Return info.Id
        End Function

        Private Function Query(filter As String, Optional key As Object = Nothing) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND {1} ORDER BY NUM_DOC", HeaderTable, filter), ConnectionString, New Dictionary(Of String, Object) From {{"@key", key}})
        End Function

        Private Function Find(filter As String, key As Object) As CLS_ComprobantesACancelar_Info
            Dim table = Query(filter, key)
            If table.Rows.Count = 0 Then Return Nothing
            Dim row = table.Rows(0)
            Dim info As New CLS_ComprobantesACancelar_Info
            For Each field In GetType(CLS_ComprobantesACancelar_Info.FieldName).GetFields()
                Dim value = row(CStr(field.GetValue(Nothing)))
                If IsDBNull(value) Then Continue For
                Dim prop = GetType(CLS_ComprobantesACancelar_Info).GetProperty(field.Name)
                prop.SetValue(info, Convert.ChangeType(value, prop.PropertyType))
            Next
            Return info
        End Function

        ''' <summary>Each property's value as the parameter of its column (@NUM_DOC for Id).</summary>
        Private Shared Function ColumnValues(info As CLS_ComprobantesACancelar_Info) As Dictionary(Of String, Object)
            Return GetType(CLS_ComprobantesACancelar_Info.FieldName).GetFields().ToDictionary(Function(f) "@" & CStr(f.GetValue(Nothing)),
                Function(f) GetType(CLS_ComprobantesACancelar_Info).GetProperty(f.Name).GetValue(info))
        End Function
    End Class
End Namespace
