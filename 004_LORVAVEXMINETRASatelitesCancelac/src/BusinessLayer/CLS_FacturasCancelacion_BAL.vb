Imports System.Reflection
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' Cancellations registered in book eFactCancelacion: one header row per UUID, whose columns are
    ''' CLS_FacturasCancelacion_Info.FieldNames, and one detail row per consultation.
    ''' </summary>
    Public Class CLS_FacturasCancelacion_BAL
        Private Const BookName As String = "eFactCancelacion"
        Private ReadOnly m_Book As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

        Public Function GetCancelacionInfo(UUID As String) As CLS_FacturasCancelacion_Info
            Return Find(String.Format("{0} = @UUID", CLS_FacturasCancelacion_Info.FieldNames.UUID), New Dictionary(Of String, Object) From {{"@UUID", UUID}}).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Cancellations requested between both dates (the whole last day included). Tipo 0 gives
        ''' those of the issued invoices (clients), any other value those of the suppliers.
        ''' </summary>
        Public Function GetComprobantesByRangeDate(FechaInicial As Date, FechaFinal As Date, Tipo As Integer) As List(Of CLS_FacturasCancelacion_Info)
            Dim filter = String.Format("{0} >= @Desde AND {0} < @Hasta AND {1} {2} @Proveedores", CLS_FacturasCancelacion_Info.FieldNames.FechaSolicitud, CLS_FacturasCancelacion_Info.FieldNames.Tipo, If(Tipo = 0, "<>", "="))
            Return Find(filter, New Dictionary(Of String, Object) From {{"@Desde", FechaInicial.Date}, {"@Hasta", FechaFinal.Date.AddDays(1)}, {"@Proveedores", CInt(CLS_FacturasCancelacion_Info.eTipoCancelacion.RespuestaPendienteAProveedor)}})
        End Function

        Public Sub UpdateEstatusCancelacion(Info As CLS_FacturasCancelacion_Info)
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = @Estatus, {2} = @EstatusCancelacion, {3} = @FechaCancelacion WHERE NUM_DOC = @Id", m_Book.GetHeaderTableName(BookName),
                CLS_FacturasCancelacion_Info.FieldNames.Estatus, CLS_FacturasCancelacion_Info.FieldNames.EstatusCancelacion, CLS_FacturasCancelacion_Info.FieldNames.FechaCancelacion),
                m_Book.ConnectionString, New Dictionary(Of String, Object) From {{"@Estatus", Info.Estatus}, {"@EstatusCancelacion", CInt(Info.EstatusCancelacion)}, {"@FechaCancelacion", Info.FechaCancelacion}, {"@Id", Info.Id}})
        End Sub

        ''' <summary>Inserts the cancellation (Id 0) or updates it, then adds its new detail rows (Id 0). Returns its Id.</summary>
        Public Function Save(Info As CLS_FacturasCancelacion_Info) As Integer
            Dim values = ColumnValues(Info, GetType(CLS_FacturasCancelacion_Info.FieldNames))
            If Info.Id = 0 Then
                Info.Id = NextDocument()
                values("CVE_ENC") = Info.Id
                values(CLS_FacturasCancelacion_Info.FieldNames.Id) = Info.Id
                Insert(m_Book.GetHeaderTableName(BookName), values)
            Else
                Dim updateParameters = Parameters(values)
                updateParameters("@NUM_DOC") = Info.Id
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @NUM_DOC", m_Book.GetHeaderTableName(BookName), String.Join(", ", values.Keys.Select(Function(k) String.Format("{0} = @{0}", k)))), m_Book.ConnectionString, updateParameters)
            End If
            For Each detail In If(Info.Details, New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)).Where(Function(d) d.Id = 0)
                Dim detailValues = ColumnValues(detail, GetType(CLS_FacturasCancelacion_Info.FieldNames.Details))
                detailValues("NUM_DOC") = Info.Id
                Insert(m_Book.GetDetailTableName(BookName), detailValues)
            Next
            Return Info.Id
        End Function

        Private Function Find(filter As String, params As Dictionary(Of String, Object)) As List(Of CLS_FacturasCancelacion_Info)
            Dim list As New List(Of CLS_FacturasCancelacion_Info)
            For Each row As DataRow In SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND {1} ORDER BY NUM_DOC", m_Book.GetHeaderTableName(BookName), filter), m_Book.ConnectionString, params).Rows
                Dim info = ReadRow(Of CLS_FacturasCancelacion_Info)(row, GetType(CLS_FacturasCancelacion_Info.FieldNames))
                info.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
                For Each detail As DataRow In SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = @Id ORDER BY {1}", m_Book.GetDetailTableName(BookName), CLS_FacturasCancelacion_Info.FieldNames.Details.Id), m_Book.ConnectionString, New Dictionary(Of String, Object) From {{"@Id", info.Id}}).Rows
                    info.Details.Add(ReadRow(Of CLS_FacturasCancelacion_Info.DetailsInfo)(detail, GetType(CLS_FacturasCancelacion_Info.FieldNames.Details)))
                Next
                list.Add(info)
            Next
            Return list
        End Function

        ''' <summary>Each constant of a FieldNames class names the column of the property of the same name.</summary>
        Private Shared Function Columns(fieldNames As Type) As IEnumerable(Of FieldInfo)
            Return fieldNames.GetFields(BindingFlags.Public Or BindingFlags.Static).Where(Function(f) f.IsLiteral)
        End Function

        Private Shared Function ColumnValues(entity As Object, fieldNames As Type) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)
            For Each field In Columns(fieldNames).Where(Function(f) f.Name <> "Id")
                Dim value = entity.GetType().GetProperty(field.Name).GetValue(entity)
                values(CStr(field.GetValue(Nothing))) = If(value IsNot Nothing AndAlso value.GetType().IsEnum, CInt(value), value)
            Next
            Return values
        End Function

        Private Shared Function ReadRow(Of T As New)(row As DataRow, fieldNames As Type) As T
            Dim entity As New T
            For Each field In Columns(fieldNames)
                Dim value = row(CStr(field.GetValue(Nothing)))
                If IsDBNull(value) Then Continue For
                Dim prop = GetType(T).GetProperty(field.Name)
                prop.SetValue(entity, If(prop.PropertyType.IsEnum, [Enum].ToObject(prop.PropertyType, CInt(value)), Convert.ChangeType(value, prop.PropertyType)))
            Next
            Return entity
        End Function

        Private Function NextDocument() As Integer
            Dim book = New Dictionary(Of String, Object) From {{"@Book", BookName}}
            Dim folio = Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT FOL_ACT FROM dbCONF_BLOQ WHERE DES_BLOQ = @Book", m_Book.ConnectionString, book))
            SqlHelper.ExecuteNonQuery("UPDATE dbCONF_BLOQ SET FOL_ACT = FOL_ACT + 1 WHERE DES_BLOQ = @Book", m_Book.ConnectionString, book)
            Return folio
        End Function

        Private Sub Insert(table As String, values As Dictionary(Of String, Object))
            SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(", ", values.Keys), String.Join(", ", values.Keys.Select(Function(k) "@" & k))), m_Book.ConnectionString, Parameters(values))
        End Sub

        Private Shared Function Parameters(values As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Return values.ToDictionary(Function(v) "@" & v.Key, Function(v) v.Value)
        End Function
    End Class
End Namespace
