' Stand-in for Facturak's cancellations (book eFactCancelacion): one header row per UUID, one detail
' row per consultation, the receipts (acuses) attached to their fields.
Imports System.IO
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
    Public Class CLS_FacturasCancelacion_Info
        ''' <summary>0 the issued invoices (clients, Facturak; the CFDI cancellations awaiting the client's answer), 1 the received ones (suppliers, ValidaNet); a request saved as Cancelacion is 1.</summary>
        Public Enum eTipoCancelacion
            Emitidos = 0
            Emitidas = 0
            Emision = 0
            Clientes = 0
            Facturak = 0
            Pendiente = 0
            Facturak_CRONCancelaciones_ToClientes_Reception = 0
            CFDI = 0
            Recibidos = 1
            Proveedores = 1
            ValidaNet = 1
            Cancelacion = 1
            RespuestaPendienteAProveedor = 1
            Facturak_CRONCancelaciones_fromProveedores_Sender = 1
        End Enum

        Public Class DetailsInfo
            Public Property Id As Integer
            Public Property FechaConsulta_ As Date
            Public Property Usuario_ As String
            Public Property UUID_ As String
            Public Property FolioSerie_ As String
            Public Property FolioNumber_ As String
            Public Property PSECFDI_ As Integer
        End Class

        Public Property Id As Integer
        Public Property Tipo As eTipoCancelacion
        Public Property RFCEmisor As String
        Public Property RFCReceptor As String
        Public Property UUID As String
        Public Property TipoComprobante As String
        Public Property FechaEmision As Date
        Public Property Total As Double
        Public Property EstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion
        Public Property FechaCancelacion As Date
        Public Property FechaSolicitud As Date
        Public Property FechaSolicitudCancelacion As Date
        Public Property EmisorRazonSocial As String
        Public Property ReceptorRazonSocial As String
        Public Property MotivoCancelacion As String
        Public Property Estatus As String
        Public Property UsuarioEstatus As String
        Public Property AcuseCancelacionSolicitud As String
        Public Property AcuseCancelacionFinal As String
        Public Property MotivoSAT As String
        Public Property FolioSustitucion As String
        Public Property Details As List(Of DetailsInfo)
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Public Class CLS_FacturasCancelacion_BAL
        Private Const BookName As String = "eFactCancelacion"

        Public Function GetBookStructure(assemblyName As String) As CLS_BookStructure
            Return BookStructures.Make(assemblyName, BookName, "Cancelaciones", {"Tipo", "NUMERO"}, {"RFCEmisor", "TEXTO"}, {"RFCReceptor", "TEXTO"}, {"UUID", "CLAVE"}, {"TipoComprobante", "TEXTO"},
                {"FechaEmision", "FECHA"}, {"Total", "NUMERO"}, {"EstatusCancelacion", "NUMERO"}, {"FechaCancelacion", "FECHA"}, {"FechaSolicitud", "FECHA"}, {"FechaSolicitudCancelacion", "FECHA"},
                {"EmisorRazonSocial", "TEXTO"}, {"ReceptorRazonSocial", "TEXTO"}, {"MotivoCancelacion", "TEXTO"}, {"Estatus", "TEXTO"}, {"UsuarioEstatus", "TEXTO"},
                {"AcuseCancelacionSolicitud", "ARCHIVO"}, {"AcuseCancelacionFinal", "ARCHIVO"}, {"MotivoSAT", "CLAVE"}, {"FolioSustitucion", "TEXTO"},
                {"D:FechaConsulta_", "FECHA"}, {"D:Usuario_", "TEXTO"}, {"D:UUID_", "TEXTO"}, {"D:FolioSerie_", "TEXTO"}, {"D:FolioNumber_", "TEXTO"}, {"D:PSECFDI_", "NUMERO"})
        End Function

        ''' <summary>Registers the pending-cancellations report over its stored procedure, once.</summary>
        Public Shared Sub GetOrCreateReportCancelacionesPendientes()
            Dim values = New Dictionary(Of String, Object) From {{"@name", "Cancelaciones Pendientes"}, {"@proc", "SP_CancelaNet_CancelacionesPendientes"}}
            If Convert.ToInt32(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM dbREPORTS WHERE Name = @name", Connection(), values)) = 0 Then
                SqlHelper.ExecuteNonQuery("INSERT INTO dbREPORTS (Name, ProcedureName) VALUES (@name, @proc)", Connection(), values)
            End If
        End Sub

        Public Function GetCancelacionInfo(uuid As String) As CLS_FacturasCancelacion_Info
            Return Find("UUID = @uuid", New Dictionary(Of String, Object) From {{"@uuid", uuid}}).FirstOrDefault()
        End Function

        ''' <summary>Requested between both dates (the last day whole); Tipo 0 the issued ones, any other the received ones.</summary>
        Public Function GetComprobantesByRangeDate(fromDate As Date, toDate As Date, tipo As Integer) As List(Of CLS_FacturasCancelacion_Info)
            Return Find(String.Format("FechaSolicitud >= @from AND FechaSolicitud < @to AND Tipo {0} 1", If(tipo = 0, "<>", "=")),
                        New Dictionary(Of String, Object) From {{"@from", fromDate.Date}, {"@to", toDate.Date.AddDays(1)}})
        End Function

        Public Sub UpdateEstatusCancelacion(info As CLS_FacturasCancelacion_Info)
            Update(BookName, info.Id, New Dictionary(Of String, Object) From {{"Estatus", info.Estatus}, {"EstatusCancelacion", CInt(info.EstatusCancelacion)}, {"FechaCancelacion", If(info.FechaCancelacion = Date.MinValue, DBNull.Value, CObj(info.FechaCancelacion))}, {"MotivoCancelacion", info.MotivoCancelacion}})
        End Sub

        ''' <summary>Inserts (Id 0) or updates the cancellation and adds its new consultations. Returns its Id.</summary>
        Public Function Save(info As CLS_FacturasCancelacion_Info) As Integer
            Dim columns = Values(BookName, info)
            If info.Id = 0 Then info.Id = Insert(BookName, columns) Else Update(BookName, info.Id, columns)
            Dim detailTable = New CLS_MAESTRA().GetDetailTableName(BookName)
            For Each d In If(info.Details, New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)).Where(Function(x) x.Id = 0)
                SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} (NUM_DOC, FechaConsulta_, Usuario_, UUID_, FolioSerie_, FolioNumber_, PSECFDI_) VALUES (@id, @fecha, @usuario, @uuid, @serie, @numero, @pse)", detailTable), Connection(),
                    New Dictionary(Of String, Object) From {{"@id", info.Id}, {"@fecha", d.FechaConsulta_}, {"@usuario", d.Usuario_}, {"@uuid", d.UUID_}, {"@serie", d.FolioSerie_}, {"@numero", d.FolioNumber_}, {"@pse", d.PSECFDI_}})
            Next
            Return info.Id
        End Function

        ''' <summary>Attaches a receipt to the field and names it there.</summary>
        Public Sub SaveFile(id As Integer, fileName As String, field As String, data As Byte())
            Attachments().SaveFile(New CLS_Book().GetBook(BookName).Id, "E", id, field, fileName, data)
            Update(BookName, id, New Dictionary(Of String, Object) From {{field, fileName}})
        End Sub

        ''' <summary>Writes the receipt of the field to the Temp folder and returns its path; empty when there is none.</summary>
        Public Function GetFile(id As Integer, field As String) As String
            Dim bookId = New CLS_Book().GetBook(BookName).Id
            Dim name = Attachments().GetFileName(bookId, "E", id, field)
            If String.IsNullOrEmpty(name) Then Return String.Empty
            Dim file = Path.Combine(Environment.CurrentDirectory, "Temp", name)
            PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(file, Attachments().GetFileData(bookId, "E", id, field))
            Return file
        End Function

        Private Shared Function Attachments() As CLS_FileFieldAttachmentBAL
            Return New CLS_FileFieldAttachmentBAL
        End Function

        Private Function Find(filter As String, params As Dictionary(Of String, Object)) As List(Of CLS_FacturasCancelacion_Info)
            Dim detailTable = New CLS_MAESTRA().GetDetailTableName(BookName)
            Dim list As New List(Of CLS_FacturasCancelacion_Info)
            For Each row As DataRow In Rows(BookName, filter, params).Rows
                Dim info = Fill(Of CLS_FacturasCancelacion_Info)(row)
                info.Details = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = @id ORDER BY idDet", detailTable), Connection(), New Dictionary(Of String, Object) From {{"@id", info.Id}}).Rows.Cast(Of DataRow).
                    Select(Function(d) Fill(Of CLS_FacturasCancelacion_Info.DetailsInfo)(d)).ToList()
                list.Add(info)
            Next
            Return list
        End Function
    End Class
End Namespace
