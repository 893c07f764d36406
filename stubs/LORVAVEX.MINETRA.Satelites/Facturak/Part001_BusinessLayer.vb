' Stand-in for Facturak's business layer as part 001 calls it beyond what other parts use: series
' read inside a transaction, the SAT status mapped onto a CFDI, PAC credentials (table
' PacCredentials), answers to suppliers' cancellation requests through the SAT stand-in with mail to
' the pickup folder (<data>/mail), pending cancellations of book eFactCancelacion, received CFDIs
' (book eFact_ReceivedCFD), suppliers (table Proveedores) and observations of gMaestra.
Imports System.Net.Mail
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Partial Public Class CLS_SerieBAL
        ''' <summary>The series read inside the caller's transaction; Nothing when it doesn't exist.</summary>
        Public Function GetSeriesBySerieWithTransact(Serie As String, transaction As DataAccess.CLS_SqlCommandWithTransaction) As CLS_SerieInfo
            Dim t = transaction.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE Serie = @serie", New CLS_MAESTRA().GetHeaderTableName(DataLayer.CLS_SerieDAO.BookName)), New Dictionary(Of String, Object) From {{"@serie", Serie}})
            Return If(t.Rows.Count = 0, Nothing, Fill(Of CLS_SerieInfo)(t.Rows(0)))
        End Function
    End Class

    Partial Public Class CLS_ComprobanteBAL
        ''' <summary>Copies the SAT's cancellation status onto the CFDI; False when the SAT says it can't be cancelled.</summary>
        Public Function SetComprobanteEstatusCancelacion(Comprobante As CLS_ComprobanteInfo, Status As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo, PSECFDIconsultas As CLS_GeneralConfigInfo.ePSECFDI) As Boolean
            Comprobante.EstatusCancelacion = CLS_CancelacionCFDI.GetEnumEstatusCancelacion(Status.EstatusCancelacion)
            If CLS_CancelacionCFDI.IsCancelled(Comprobante.EstatusCancelacion) AndAlso Comprobante.PSECFDICAN = CLS_GeneralConfigInfo.ePSECFDI.NO_DEFINIDO Then Comprobante.PSECFDICAN = PSECFDIconsultas
            Return CLS_CancelacionCFDI.GetEnumEsCancelable(Status.EsCancelable) <> CLS_ComprobanteInfo.eEsCancelable.NoCancelable OrElse CLS_CancelacionCFDI.IsCancelled(Comprobante.EstatusCancelacion)
        End Function

        ''' <summary>The CFDI type of an operation type: I(ngreso), E(greso), P(ago), N(ómina), T(raslado).</summary>
        Public Function GetCFDTypeByOperType(OperationType As Integer) As String
            Select Case OperationType
                Case 2 : Return "Egreso"
                Case 3 : Return "Pago"
                Case 4 : Return "Nomina"
                Case 5 : Return "Traslado"
                Case Else : Return "Ingreso"
            End Select
        End Function
    End Class

    Public Class CLS_PAC_BAL
        Public Shared Function GetPacCredentials(PAC As CLS_GeneralConfigInfo.ePSECFDI) As CLS_PacCredentialsInfo
            Dim t = SqlHelper.ExecuteDatatable("SELECT Username, Password FROM PacCredentials WHERE PSECFDI = @pac", [GLOBAL].CONFIG.SystemConnectionString, New Dictionary(Of String, Object) From {{"@pac", CInt(PAC)}})
            If t.Rows.Count = 0 Then Return New CLS_PacCredentialsInfo
            Return New CLS_PacCredentialsInfo With {.Username = t.Rows(0)(0).ToString(), .Password = t.Rows(0)(1).ToString()}
        End Function
    End Class

    Partial Public Class CLS_CancelacionCFDI
        Public Property InvoiceFunctions As eFacturasWinForms.CLS_Invoices
        Public Property Interface2Guardata As eFacturasWinForms.CLS_Interface2Guardata
        Public ReadOnly Property LastConsultedUUIDs As List(Of String)

        Public Shared Function IsCancelled(Estatus As CLS_ComprobanteInfo.eEstatusCancelacion) As Boolean
            Select Case Estatus
                Case CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado, CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Sin_Aceptacion_De_Prov,
                     CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Con_Aceptacion_De_Prov, CLS_ComprobanteInfo.eEstatusCancelacion.Cancelada
                    Return True
            End Select
            Return False
        End Function

        Public Shared Function GetEstatusCancelacion(Estatus As Integer) As String
            Return [Enum].GetName(GetType(CLS_ComprobanteInfo.eEstatusCancelacion), Estatus).Replace("_", " ")
        End Function

        ''' <summary>Fills the missing issuer data of pending requests from the received CFDIs.</summary>
        Public Sub AutoCompletarInformacionComprobantes()
            Dim bal As New CLS_FacturasCancelacion_BAL
            For Each info In bal.GetCancelacionesPorResponderSinEmisor()
                Dim cfdi = New CLS_ReceivedComprobanteBAL().GetComprobante(info.UUID)
                If cfdi Is Nothing Then Continue For
                info.RFCEmisor = cfdi.EmisorRFC : info.RFCReceptor = cfdi.ReceptorRfc : info.EmisorRazonSocial = cfdi.EmisorName
                info.ReceptorRazonSocial = cfdi.ReceptorName : info.FolioSerie = cfdi.FolioSeries : info.FolioNumber = cfdi.FolioNumber : info.Total = cfdi.Total
                bal.Save(info)
            Next
        End Sub

        ''' <summary>Asks the SAT the status of our requests to suppliers (all pending ones, or those UUIDs) and stores it.</summary>
        Public Sub ConsultarRespuestasPendientesAProveedores(UUIDs As List(Of String), ThrowExceptions As Boolean)
            Dim bal As New CLS_FacturasCancelacion_BAL
            _LastConsultedUUIDs = New List(Of String)
            For Each info In bal.GetCancelacionesInfo(UUIDs:=UUIDs, TipoCancelacion:=CLS_FacturasCancelacion_Info.eTipoCancelacion.Recibidos, Estatus:=CLS_ComprobanteInfo.eEstatusCancelacion.enProceso)
                Try
                    Dim status = CLS_ComprobanteBAL.GetCfdiStatus(info.RFCEmisor, info.RFCReceptor, info.Total, info.UUID)
                    info.EstatusCancelacion = GetEnumEstatusCancelacion(status.EstatusCancelacion)
                    info.Estatus = status.Estado.ToUpper()
                    If IsCancelled(info.EstatusCancelacion) Then info.FechaCancelacion = Now
                    bal.UpdateEstatusCancelacion(info)
                    _LastConsultedUUIDs.Add(info.UUID)
                Catch ex As Exception
                    If ThrowExceptions Then Throw
                End Try
            Next
        End Sub

        Public Sub AceptarCancelacion(UUID As String, Motivo As String)
            Responder(UUID, True, Motivo)
        End Sub

        Public Sub RechazarCancelacion(UUID As String, Motivo As String)
            Responder(UUID, False, Motivo)
        End Sub

        Private Sub Responder(uuid As String, aceptar As Boolean, motivo As String)
            If Not CFDLib.SAT.SatCfdiStatus.Responder(uuid, aceptar) Then Throw New Exception(String.Format("El SAT no tiene una solicitud de cancelación en proceso para el CFDI {0}.", uuid))
            Dim bal As New CLS_FacturasCancelacion_BAL
            Dim info = bal.GetCancelacionInfo(uuid)
            If info Is Nothing Then Return
            info.EstatusCancelacion = If(aceptar, CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Con_Aceptacion_De_Prov, CLS_ComprobanteInfo.eEstatusCancelacion.Vigente)
            info.Estatus = If(aceptar, "CANCELADO", "VIGENTE")
            info.MotivoCancelacion = motivo
            info.UsuarioEstatus = If([GLOBAL].gUsuario Is Nothing, Nothing, [GLOBAL].gUsuario.Login)
            If aceptar Then info.FechaCancelacion = Now
            bal.Save(info)
        End Sub

        ''' <summary>Mails the answer to the supplier's addresses (";"-separated) through the pickup folder.</summary>
        Public Sub NotificarRespuestaAProveedor(Info As CLS_FacturasCancelacion_Info, Rechazo As Boolean, Motivo As String)
            If String.IsNullOrWhiteSpace(Info.EmailEmisor) Then Throw New Exception("El proveedor no tiene correo electrónico.")
            Dim folder = IO.Path.Combine(SqlHelper.DataFolder(), "mail")
            IO.Directory.CreateDirectory(folder)
            Using message As New MailMessage With {.From = New MailAddress("cancelaciones@localhost"), .Subject = String.Format("Respuesta a la solicitud de cancelación del CFDI {0}", Info.UUID),
                                                    .Body = String.Format("La solicitud de cancelación del CFDI {0} [Serie: {1}] [Folio: {2}] fue {3}.{4}{5}", Info.UUID, Info.FolioSerie, Info.FolioNumber, If(Rechazo, "RECHAZADA", "ACEPTADA"), vbCrLf, Motivo)},
                  client As New SmtpClient With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder}
                For Each address In Info.EmailEmisor.Split(";"c).Where(Function(a) Not String.IsNullOrWhiteSpace(a))
                    message.To.Add(address.Trim())
                Next
                client.Send(message)
            End Using
        End Sub
    End Class

    Partial Public Class CLS_FacturasCancelacion_BAL
        Private Function Header() As String
            Return New CLS_MAESTRA().GetHeaderTableName("eFactCancelacion")
        End Function

        ''' <summary>The pending cancellations of a direction (0 issued, 1 received); only those in process when asked.</summary>
        Public Function GetCancelacionesPendientes(Tipo As CLS_FacturasCancelacion_Info.eTipoCancelacion, OnlyInProcess As Boolean) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND Tipo = @tipo AND (@all = 1 OR EstatusCancelacion = @proceso) AND (Estatus IS NULL OR Estatus <> 'CANCELADO') ORDER BY NUM_DOC", Header()), Connection(),
                New Dictionary(Of String, Object) From {{"@tipo", CInt(Tipo)}, {"@all", If(OnlyInProcess, 0, 1)}, {"@proceso", CInt(CLS_ComprobanteInfo.eEstatusCancelacion.enProceso)}})
        End Function

        Public Function GetCancelaciones(UUIDs As List(Of String)) As DataTable
            Dim p = UUIDs.Select(Function(u, i) New KeyValuePair(Of String, Object)("@u" & i, u)).ToDictionary(Function(k) k.Key, Function(k) k.Value)
            If p.Count = 0 Then Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", Header()), Connection())
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE UUID IN ({1}) ORDER BY NUM_DOC", Header(), String.Join(", ", p.Keys)), Connection(), p)
        End Function

        Public Function GetCancelacionesDetails(NumDocs As List(Of Integer)) As DataTable
            Dim p = NumDocs.Select(Function(n, i) New KeyValuePair(Of String, Object)("@n" & i, n)).ToDictionary(Function(k) k.Key, Function(k) k.Value)
            Dim detail = New CLS_MAESTRA().GetDetailTableName("eFactCancelacion")
            If p.Count = 0 Then Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", detail), Connection())
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC IN ({1}) ORDER BY idDet", detail, String.Join(", ", p.Keys)), Connection(), p)
        End Function

        ''' <summary>The date and time of the last consultation in the culture's format (callers read it back with CDate), or Nothing when there is none.</summary>
        Public Function GetLastVerify() As String
            Dim value = SqlHelper.ExecuteScalar(String.Format("SELECT MAX(FechaConsulta_) FROM {0}", New CLS_MAESTRA().GetDetailTableName("eFactCancelacion")), Connection())
            Return If(value Is Nothing OrElse IsDBNull(value), Nothing, Convert.ToDateTime(value).ToString())
        End Function

        Public Function GetCancelacionesPorResponderSinEmisor() As List(Of CLS_FacturasCancelacion_Info)
            Return FindInfos("Tipo = @tipo AND (RFCEmisor IS NULL OR RFCEmisor = '')", New Dictionary(Of String, Object) From {{"@tipo", CInt(CLS_FacturasCancelacion_Info.eTipoCancelacion.Recibidos)}})
        End Function

        ''' <summary>The cancellations of a type and status requested at least that many hours ago.</summary>
        Public Function GetEntityObjects(TipoCancelacion As CLS_FacturasCancelacion_Info.eTipoCancelacion, Estatus As CLS_ComprobanteInfo.eEstatusCancelacion, Horas As Integer) As List(Of CLS_FacturasCancelacion_Info)
            Return FindInfos("Tipo = @tipo AND EstatusCancelacion = @estatus AND FechaSolicitud <= @hasta", New Dictionary(Of String, Object) From {{"@tipo", CInt(TipoCancelacion)}, {"@estatus", CInt(Estatus)}, {"@hasta", Now.AddHours(-Horas)}})
        End Function

        Public Function GetCancelacionesInfo(UUIDs As List(Of String), TipoCancelacion As CLS_FacturasCancelacion_Info.eTipoCancelacion, Estatus As CLS_ComprobanteInfo.eEstatusCancelacion) As List(Of CLS_FacturasCancelacion_Info)
            Dim p As New Dictionary(Of String, Object) From {{"@tipo", CInt(TipoCancelacion)}, {"@estatus", CInt(Estatus)}}
            Dim filter = "Tipo = @tipo AND EstatusCancelacion = @estatus"
            If UUIDs IsNot Nothing AndAlso UUIDs.Count > 0 Then
                For i = 0 To UUIDs.Count - 1 : p("@u" & i) = UUIDs(i) : Next
                filter &= String.Format(" AND UUID IN ({0})", String.Join(", ", Enumerable.Range(0, UUIDs.Count).Select(Function(i) "@u" & i)))
            End If
            Return FindInfos(filter, p)
        End Function

        Private Function FindInfos(filter As String, p As Dictionary(Of String, Object)) As List(Of CLS_FacturasCancelacion_Info)
            Return Rows("eFactCancelacion", filter, p).Rows.Cast(Of DataRow)().Select(Function(r) GetCancelacionInfo(r("UUID").ToString())).ToList()
        End Function
    End Class

    ''' <summary>The CFDIs received (book eFact_ReceivedCFD, ValidaNet).</summary>
    Public Class CLS_ReceivedComprobanteBAL
        Public Function GetComprobante(UUID As String) As CLS_ComprobanteInfo
            If String.IsNullOrEmpty(New CLS_MAESTRA().GetHeaderTableName("eFact_ReceivedCFD")) Then Return Nothing
            Return Read(Of CLS_ComprobanteInfo)("eFact_ReceivedCFD", "UUID = @uuid", New Dictionary(Of String, Object) From {{"@uuid", UUID}})
        End Function
    End Class

    Public Class CLS_SupplierBAL
        Public Function GetEntityObjectByRfc(Rfc As String) As CLS_SupplierInfo
            Dim t = SqlHelper.ExecuteDatatable("SELECT Rfc, Nombre, Email FROM Proveedores WHERE Rfc = @rfc", Connection(), New Dictionary(Of String, Object) From {{"@rfc", Rfc}})
            If t.Rows.Count = 0 Then Return Nothing
            Return New CLS_SupplierInfo With {.Rfc = t.Rows(0)(0).ToString(), .Nombre = t.Rows(0)(1).ToString(), .Email = t.Rows(0)(2).ToString()}
        End Function
    End Class

    ''' <summary>Observations written on gMaestra rows.</summary>
    Public Class CLS_gMaestraObservaciones_BAL
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    ''' <summary>Facturak's configuration service is the eBook one: a Facturak.BusinessLayer.CLS_GeneralConfigBAL is also one.</summary>
    Partial Public Class CLS_GeneralConfigBAL
        Inherits CoreFoundation.eBOOK.BusinessLayer.Facturak.CLS_GeneralConfigBAL
    End Class
End Namespace
