' Answers pending customer-side CFDI cancellation requests and refreshes their status from the SAT
' service. RespuestaMultiple runs in the background: it accepts or rejects each selected request,
' notifies the supplier and reports each step to the form through Callback events identified by a
' StepCustom code. ConsultarRespuestasPendientesDeClientes loads the active certificate and the
' general configuration into shared fields, then calls ObtenerEstatusDeCancelacion for each
' pending request. ObtenerEstatusDeCancelacion reads gGeneralConfig, so it relies on the caller
' having loaded that field first. The two LoadSupplierEmail overloads look up a supplier's email
' by RFC, and one of them switches the connection first.
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.Business
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess

Partial Public Class CancelacionResponseForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Works through the rows of CancelacionesPendientes whose UUID is in UUIDList and accepts or
    ''' rejects each one. A failure in one row is reported for that row and the loop moves on.
    ''' CorreoProveedor and Motivo are only used when exactly one row matches; otherwise the
    ''' supplier email comes from the supplier record and the reason is a fixed text.
    ''' </summary>
    Private Sub RespuestaMultiple(
                             UUIDList As List(Of String),
                             CancelacionesPendientes As DataTable,
                             AceptarCancelacion As Boolean,
                             Optional ByVal CorreoProveedor As String = Nothing,
                             Optional ByVal Motivo As String = Nothing)
        Try
            ' SHOWLOADING is always matched by the HIDELOADING event in the Finally block, whether
            ' the run succeeds or fails.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                .StepCustom = "SHOWLOADING"
            })

            ' Builds a quoted, comma-separated list for the DataTable IN filter and skips blank
            ' entries. For example, {"A", "", "B"} becomes 'A','B'.
            Dim UUIDListSQLString As String = String.Empty
            For Each UUID In UUIDList
                If Not String.IsNullOrWhiteSpace(UUID) Then
                    If Not String.IsNullOrWhiteSpace(UUIDListSQLString) Then UUIDListSQLString &= ","
                    UUIDListSQLString &= $"'{UUID}'"
                End If
            Next

            ' The rows are sorted by the RFCRECEPTOR column, so rows of the same receptor come
            ' next to each other. The connection switch below then runs once per receptor instead
            ' of once per row.
            Dim CancelacionesFiltered As DataRow() = CancelacionesPendientes.Select($"UUID in ({UUIDListSQLString})", "RFCReceptor".ToUpper)

            ' LastRFCEmisor holds the current row's receptor RFC, and LastRFCReceptor holds the
            ' receptor whose connection and objects are currently loaded. Comparing the two
            ' detects a change of receptor.
            Dim LastRFCEmisor As String = String.Empty
            Dim LastRFCReceptor As String = String.Empty
            Dim EmisorSettings As CLS_GeneralConfigBAL = Nothing
            Dim GC As CLS_GeneralConfigInfo = Nothing

            Dim m_ComprobanteBAL As CLS_ComprobanteBAL = Nothing
            Dim m_CancelacionBAL As CLS_FacturasCancelacion_BAL = Nothing
            Dim m_ProveedorBAL As CLS_SupplierBAL = Nothing
            Dim m_CancelacionCFDI As CLS_CancelacionCFDI = Nothing
            Dim ObservacionBAL As CLS_gMaestraObservaciones_BAL = Nothing
            ' Caches supplier emails by the emitter's RFC, so each supplier is looked up at most
            ' once per run.
            Dim CustomMailsProveedores As New Dictionary(Of String, String)

            Dim ProcessedCount As Integer = 0
            For I As Integer = 0 To CancelacionesFiltered.Length - 1
                Dim dr As DataRow = CancelacionesFiltered(I)
                Try
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                        .StepCustom = "PROGRESS",
                        .MssgGral = "Espere un momento",
                        .MssgDet = $"Procesando {I + 1} de {CancelacionesFiltered.Count()}",
                        .IntValue = 100 * (I + 1) / Math.Max(1, CancelacionesFiltered.Length)
                    })
                    LastRFCEmisor = dr("RFCReceptor".ToUpper).ToString
                    If LastRFCEmisor <> LastRFCReceptor Then
                        ' Switches the connection for this receptor and then creates a new set of
                        ' business objects and configuration. With sorted rows A, A, B this
                        ' happens on the first A and on B only.
                        ChangeConfig99ConnectionByRFC(LastRFCEmisor)

                        m_ComprobanteBAL = New CLS_ComprobanteBAL
                        m_CancelacionBAL = New CLS_FacturasCancelacion_BAL
                        m_ProveedorBAL = New CLS_SupplierBAL
                        m_CancelacionCFDI = New CLS_CancelacionCFDI
                        InstanceCancelacionCFDI(m_CancelacionCFDI)
                        ObservacionBAL = New CLS_gMaestraObservaciones_BAL

                        EmisorSettings = New CLS_GeneralConfigBAL
                        GC = EmisorSettings.LoadGeneralConfiguracion()
                        ' Set only once the switch and the objects succeed, so after a failure the
                        ' next row of that receptor tries them again.
                        LastRFCReceptor = LastRFCEmisor
                    End If

                    Dim CancelacionInfo As CLS_FacturasCancelacion_Info = m_CancelacionBAL.GetCancelacionInfo(dr("UUID".ToUpper).ToString)

                    ' Each of these three checks throws, and the per-row Catch turns the message
                    ' into a SETROWMESSAGE event. The row is then not counted in ProcessedCount.
                    If CancelacionInfo Is Nothing Then
                        Throw New Exception("No se encontró el comprobante.")
                    End If

                    If CancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Por_Respuesta_Del_Cliente Then
                        Throw New Exception("El comprobante ya ha sido respondido o no se encuentra en proceso de cancelación.")
                    End If

                    If String.IsNullOrWhiteSpace(CancelacionInfo.RFCEmisor) Then
                        Throw New Exception("El comprobante no se encuentra en el sistema. Importe el comprobante correspondiente en uno de los sistemas e intente nuevamente (Guardata, AuditaNet, ValidaNet).")
                    End If

                    Dim Resultados As String = String.Empty

                    ' The service is called only when the general configuration says CFDI is in
                    ' production. Otherwise nothing is sent, and the row just gets a test message
                    ' such as "Prueba de Aceptación Completa.".
                    If AceptarCancelacion Then
                        If GC IsNot Nothing AndAlso GC.CFDIEnProduccion Then
                            m_CancelacionCFDI.AceptarCancelacion(CancelacionInfo.UUID, "")
                        Else
                            If Not String.IsNullOrWhiteSpace(Resultados) Then Resultados &= ", "
                            Resultados &= $"Prueba de Aceptación Completa."
                        End If
                    Else
                        If GC IsNot Nothing AndAlso GC.CFDIEnProduccion Then
                            m_CancelacionCFDI.RechazarCancelacion(CancelacionInfo.UUID, "")
                        Else
                            If Not String.IsNullOrWhiteSpace(Resultados) Then Resultados &= ", "
                            Resultados &= $"Prueba de Rechazo Completa."
                        End If
                    End If

                    ' The counter also goes up in test mode, because it counts rows that passed
                    ' the checks, not confirmed cancellations.
                    ProcessedCount += 1
                    ' Reloads the record to see the status after the answer. In test mode the
                    ' status is still pending, so the notification block below is skipped.
                    CancelacionInfo = m_CancelacionBAL.GetCancelacionInfo(CancelacionInfo.UUID)

                    If CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Con_Aceptacion_De_Prov OrElse
                       CancelacionInfo.EstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Sin_Aceptacion_De_Prov Then

                        Try
                            ' Picks the supplier email in this order: the explicit address (only
                            ' for a single row), the cached address, then the supplier record.
                            ' Lookup errors are ignored, and the email already on the record stays
                            ' as it is.
                            If CancelacionesFiltered.Count = 1 AndAlso Not String.IsNullOrWhiteSpace(CorreoProveedor) Then
                                CancelacionInfo.EmailEmisor = CorreoProveedor
                            Else
                                If CustomMailsProveedores.ContainsKey(CancelacionInfo.RFCEmisor) Then
                                    CancelacionInfo.EmailEmisor = CustomMailsProveedores(CancelacionInfo.RFCEmisor)
                                Else
                                    Dim Proveedor As CLS_SupplierInfo = m_ProveedorBAL.GetEntityObjectByRfc(CancelacionInfo.RFCEmisor)
                                    If Proveedor IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Proveedor.Email) Then
                                        CustomMailsProveedores.Add(CancelacionInfo.RFCEmisor, Proveedor.Email)
                                        CancelacionInfo.EmailEmisor = CustomMailsProveedores(CancelacionInfo.RFCEmisor)
                                    End If
                                End If
                            End If
                        Catch

                        End Try

                        Try
                            ' Appends the administrator address with a ';' separator. For example,
                            ' "prov@x" becomes "prov@x;admin@y", and an empty email becomes just
                            ' "admin@y".
                            If CancelacionConfigInfo IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(CancelacionConfigInfo.GeneralConfig.AdminEmail) Then
                                If Not String.IsNullOrWhiteSpace(CancelacionInfo.EmailEmisor) Then
                                    CancelacionInfo.EmailEmisor &= ";"
                                End If
                                CancelacionInfo.EmailEmisor &= CancelacionConfigInfo.GeneralConfig.AdminEmail
                            End If
                        Catch

                        End Try

                        Try
                            Dim NewMotivo As String
                            CancelacionInfo.EmailEmisor = CancelacionInfo.EmailEmisor
                            ' A custom reason is used only when exactly one row is processed.
                            ' Otherwise the reason depends on AceptarCancelacion.
                            If CancelacionesFiltered.Count = 1 AndAlso Not String.IsNullOrWhiteSpace(Motivo) Then
                                NewMotivo = Motivo
                            Else
                                NewMotivo = If(AceptarCancelacion, "CANCELACIÓN ACEPTADA", "CANCELACIÓN RECHAZADA")
                            End If
                            m_CancelacionCFDI.NotificarRespuestaAProveedor(CancelacionInfo, Not AceptarCancelacion, NewMotivo)
                        Catch ex As Exception
                            ' A failed notification does not fail the row. Its message is added to
                            ' the row's result text instead.
                            If Not String.IsNullOrWhiteSpace(Resultados) Then Resultados &= ", "
                            Resultados &= $"No fue posible notificar al proveedor: {ex.Message}"
                        End Try
                    End If

                    ' IntValue carries the status as reloaded after the answer, so the form can
                    ' show the new state of the row.
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                        .StepCustom = "UPDATEROW",
                        .Obj = dr,
                        .StrValue = Resultados,
                        .IntValue = CancelacionInfo.EstatusCancelacion
                    })

                Catch ex As Exception
                    ' Any exception from this row is shown on the row itself, and the loop goes on
                    ' with the next row.
                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                        .StepCustom = "SETROWMESSAGE",
                        .Obj = dr,
                        .StrValue = ex.Message
                    })
                End Try
            Next

            Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                .StepCustom = "PROGRESS",
                .MssgGral = "Proceso finalizado",
                .MssgDet = $"Respondidos {ProcessedCount} de {CancelacionesFiltered.Count()}",
                .IntValue = 100
            })

            ' The 500 ms pause separates the final PROGRESS event from the FINISHED event.
            Threading.Thread.Sleep(500)
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                .StepCustom = "FINISHED",
                .StrValue = $"Proceso finalizado.{vbCrLf}Respondidos {ProcessedCount} de {CancelacionesFiltered.Count()}"
            })
        Catch ex As Exception
            ' This is reached only by failures outside the per-row handler, such as building the
            ' filter or running the Select.
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                .StepCustom = "ERROR",
                .StrValue = $"RespuestaMultiple: {ex.Message}"
            })
        Finally
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {
                .StepCustom = "HIDELOADING"
            })
        End Try
    End Sub

    ''' <summary>
    ''' Switches the connection to the receptor's database and then looks up the supplier. It
    ''' returns Nothing if the switch throws. The other overload handles its own errors, so this
    ''' Catch only sees failures of the switch.
    ''' </summary>
    Private Function LoadSupplierEmail(RFCEmisor As String, RfcReceptor As String) As String
        Try
            ChangeConfig99ConnectionByRFC(RfcReceptor)
            Return LoadSupplierEmail(RFCEmisor)
        Catch

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the supplier's email, or String.Empty when the supplier is not found, has a blank
    ''' email or the lookup throws.
    ''' </summary>
    Private Function LoadSupplierEmail(RFCEmisor As String) As String
        Try
            Dim m_ProveedorBAL As New CLS_SupplierBAL
            Dim Proveedor As CLS_SupplierInfo = m_ProveedorBAL.GetEntityObjectByRfc(RFCEmisor)
            If Proveedor IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Proveedor.Email) Then
                Return Proveedor.Email
            End If
        Catch

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Holds the certificate that was active when ConsultarRespuestasPendientesDeClientes last ran.
    ''' It stays Nothing until then.
    ''' </summary>
    Dim m_CertificadoInfo As CLS_CertificadoInfo

    ''' <summary>
    ''' Refreshes the SAT status of pending CFDI cancellations, and writes a line to Mensajes, with
    ''' a timestamp, for each step. It returns False if the load step or any status query failed.
    ''' ThrowExceptions rethrows those failures, carrying only the message. Errors while saving the
    ''' results are logged but do not change the result.
    ''' </summary>
    Public Function ConsultarRespuestasPendientesDeClientes(Horas As Integer, ByRef Mensajes As List(Of String), Optional ByVal UUIDs As List(Of String) = Nothing, Optional ThrowExceptions As Boolean = False) As Boolean
        Dim Result As Boolean = True
        If Mensajes Is Nothing Then Mensajes = New List(Of String)
        Try

            ' Cleared first, so after a failed or empty run m_LastConsultedUUIDs is Nothing and
            ' not left over from an earlier run.
            m_LastConsultedUUIDs = Nothing
            m_CertificadoInfo = m_CertificateBAL.GetCertificadoActivo(Now)
            If m_CertificadoInfo Is Nothing Then
                Throw New Exception("No se fue posible cargar el Certificado.")
            End If

            ' Stores the configuration in the shared field, which ObtenerEstatusDeCancelacion
            ' reads for the CFD version and the PSE used for queries.
            gGeneralConfig = m_GeneralConfigBAL.LoadGeneralConfiguracion()
            If gGeneralConfig Is Nothing Then
                Throw New Exception("No se fue posible cargar la configuración general.")
            End If

            Dim List As List(Of CLS_FacturasCancelacion_Info) = Nothing
            ' With no UUIDs, every pending CFDI cancellation inside the Horas window is selected.
            ' Otherwise only the given UUIDs are selected, again only those still pending.
            If UUIDs Is Nothing OrElse UUIDs.Count <= 0 Then
                List = m_CancelacionBAL.GetEntityObjects(
                    TipoCancelacion:=CLS_FacturasCancelacion_Info.eTipoCancelacion.CFDI,
                    Estatus:=CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Por_Respuesta_Del_Cliente,
                    Horas:=Horas
                )
            Else
                List = m_CancelacionBAL.GetCancelacionesInfo(
                    UUIDs:=UUIDs,
                    TipoCancelacion:=CLS_FacturasCancelacion_Info.eTipoCancelacion.CFDI,
                    Estatus:=CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Por_Respuesta_Del_Cliente
                )
            End If

            If List IsNot Nothing AndAlso List.Count > 0 Then
                Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - Cancelaciones pendientes por respuesta de clientes: {List.Count}")
                m_LastConsultedUUIDs = New List(Of String)
                For Each CancelacionInfo As CLS_FacturasCancelacion_Info In List
                    Dim IsCancelled As Boolean = False
                    Dim AcuseXML As String = String.Empty
                    Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
                    Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - Procesando comprobante. {CancelacionInfo.FolioSerie}{CancelacionInfo.FolioNumber}: {CancelacionInfo.UUID}")
                    ' The UUID is recorded before the query, so requests whose query fails are
                    ' still listed.
                    m_LastConsultedUUIDs.Add(CancelacionInfo.UUID)

                    Try
                        ComprobanteInfo = New CLS_ComprobanteInfo
                        With ComprobanteInfo
                            .EmisorRFC = CancelacionInfo.RFCEmisor
                            .ReceptorRfc = CancelacionInfo.RFCReceptor
                            .UUID = CancelacionInfo.UUID
                            .FolioSeries = CancelacionInfo.FolioSerie
                            .FolioNumber = CancelacionInfo.FolioNumber
                            .EmisorName = CancelacionInfo.EmisorRazonSocial
                            .ReceptorName = CancelacionInfo.ReceptorRazonSocial
                            .Total = CancelacionInfo.Total
                        End With

                        ' Builds a minimal receipt from the cancellation record, because the
                        ' status query works on a CLS_ComprobanteInfo.
                        CancelacionInfo.EstatusCancelacion = ObtenerEstatusDeCancelacion(ComprobanteInfo, CancelacionInfo, AcuseXML)
                        IsCancelled = CLS_CancelacionCFDI.IsCancelled(CancelacionInfo.EstatusCancelacion)
                        Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - Estatus de cancelación: {CLS_CancelacionCFDI.GetEstatusCancelacion(CancelacionInfo.EstatusCancelacion)}")
                    Catch ex As Exception
                        Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - {ex.Message}")
                        Result = False
                        ' Without ThrowExceptions the loop goes on. IsCancelled stays False, so
                        ' the next block treats the request as not cancelled.
                        If ThrowExceptions Then
                            Throw New Exception(ex.Message)
                        End If
                    End Try

                    Try
                        ' The in-memory status is set to "VIGENTE" first and changed to
                        ' "CANCELADO" only for a cancelled result. Only the cancelled path, and
                        ' only when the series is not cancelled, writes through
                        ' UpdateEstatusCancelacion.
                        CancelacionInfo.Estatus = "VIGENTE"
                        If IsCancelled Then
                            CancelacionInfo.FechaCancelacion = Now
                            CancelacionInfo.Estatus = "CANCELADO"
                            If CancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Serie_Cancelada Then
                                m_CancelacionBAL.UpdateEstatusCancelacion(CancelacionInfo)
                            End If
                        End If

                        ' Brings the CFDI master record into line with the result. It runs whether
                        ' or not the status query succeeded.
                        Dim gMaestraSAT_BAL As New Cancelaciones.Core.BusinessLayer.CLS_gMaestraSAT_BAL
                        Dim gMaestraInfo As Guardata.Core.EntityObjects.CLS_gMaestraInfo = gMaestraSAT_BAL.GetCFDIByUUID(CancelacionInfo.UUID)
                        If gMaestraInfo IsNot Nothing Then

                            If Not String.IsNullOrEmpty(AcuseXML) Then
                                gMaestraInfo.AcuseCancelado = AcuseXML
                            End If

                            ' The record is marked cancelled, and saved, only for a non-negative
                            ' status that is not pending, not a cancelled series and not cancelled
                            ' without the supplier's acceptance. A receipt set just above is
                            ' therefore saved only when this condition holds.
                            If CancelacionInfo.EstatusCancelacion >= 0 And
                            CancelacionInfo.EstatusCancelacion <> CFDLib.Bussines.FacturaHandler.CfdiStatusInfo.eEstatusCancelacion.Pendiente_Por_Respuesta_Del_Cliente And
                            CancelacionInfo.EstatusCancelacion <> CFDLib.Bussines.FacturaHandler.CfdiStatusInfo.eEstatusCancelacion.Serie_Cancelada And
                            CancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Cancelado_Sin_Aceptacion_De_Prov Then
                                gMaestraInfo.Cancelado = True
                                gMaestraSAT_BAL.Save(gMaestraInfo)
                            End If

                        End If

                    Catch ex As Exception
                        Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - {ex.Message}")
                    End Try
                Next
            Else
                Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - Cancelaciones pendientes por respuesta de clientes: 0")
            End If

        Catch ex As Exception
            Mensajes.Add($"{Now.ToString("HH:mm:ss:fff")} - ConsultarRespuestasPendientesDeClientes: {ex.Message}")
            Result = False
            If ThrowExceptions Then
                Throw New Exception(ex.Message)
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Queries the SAT status of one CFDI inside a single database transaction. It then assigns a
    ''' folio from the CANC series (for cancelled receipts) or the CONS series (for plain queries),
    ''' appends a query record to CancelacionInfo and saves it. The status found is returned and
    ''' also copied to CancelacionInfo. Every error is rethrown with the method name as a prefix.
    ''' </summary>
    Public Function ObtenerEstatusDeCancelacion(ComprobanteInfo As CLS_ComprobanteInfo, CancelacionInfo As CLS_FacturasCancelacion_Info, ByRef AcuseXML As String) As Facturak.CLS_ComprobanteInfo.eEstatusCancelacion
        Dim SqlCommandWith As CLS_SqlCommandWithTransaction = Nothing
        Try

            Dim PAC_BAL As New CLS_ConfiguracionPacBAL
            Dim Configuracion_PAC_Info As CLS_ConfiguracionPacInfo = PAC_BAL.GetConfiguracionPAC

            Dim SerieInfo As CLS_SerieInfo

            ' One transaction on the system connection covers the series reads, the locks and the
            ' folio reads below.
            SqlCommandWith = New CLS_SqlCommandWithTransaction(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            SerieInfo = m_SerieBAL.GetSeriesBySerieWithTransact("CANC", SqlCommandWith)
            If SerieInfo Is Nothing Then Throw New Exception("No se encontró la Serie para cancelaciones: CANC")
            ' Locks the CANC series row and then the CONS series row, so that calls running at the
            ' same time wait for each other before reading NextFolio.
            LockBookByUpdate(Facturak.DataLayer.CLS_SerieDAO.BookName, SerieInfo.Id, SqlCommandWith)

            SerieInfo = m_SerieBAL.GetSeriesBySerieWithTransact("CONS", SqlCommandWith)
            If SerieInfo Is Nothing Then Throw New Exception("No se encontró la Serie para consultas de Estatus de cancelación: CONS")
            LockBookByUpdate(Facturak.DataLayer.CLS_SerieDAO.BookName, SerieInfo.Id, SqlCommandWith)

            Dim m_FoliosControlBAL As New Facturak.BusinessLayer.CLS_FoliosControlBAL With {
                .ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            }
            Dim FolioControlInfo As CLS_FoliosControlInfo
            ' Only applies to CFD version 4. It fails when there is no folio control or when
            ' consumed folios exceed purchased ones. With 100 purchased, 100 consumed still
            ' passes, and 101 fails.
            If gGeneralConfig.CFDVersion = 4 Then
                FolioControlInfo = m_FoliosControlBAL.GetFoliosControl(SqlCommandWith)
                If FolioControlInfo Is Nothing OrElse FolioControlInfo.FolioConsumidos > FolioControlInfo.FoliosComprados Then
                    Throw New Exception("No hay folios disponibles. Favor de verificar.")
                End If
            End If

            Dim CfdiStatusInfo As CLS_CfdiStatusInfo = CLS_ComprobanteBAL.GetCfdiStatus(CancelacionInfo.RFCEmisor,
                                                                                     CancelacionInfo.RFCReceptor,
                                                                                     CancelacionInfo.Total,
                                                                                     CancelacionInfo.UUID)
            Dim CFDLib_CfdiStatusInfo As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo = Nothing
            ' Copies the status returned by the service into the CFDLib type that
            ' SetComprobanteEstatusCancelacion expects.
            If CfdiStatusInfo IsNot Nothing Then
                CFDLib_CfdiStatusInfo = New CFDLib.Bussines.FacturaHandler.CfdiStatusInfo With {
                    .CodigoEstatus = CfdiStatusInfo.CodigoEstatus,
                    .Estatus = CfdiStatusInfo.Estado,
                    .EsCancelable = CfdiStatusInfo.EsCancelable,
                    .EstatusCancelacion = CfdiStatusInfo.EstatusCancelacion,
                    .RfcEmisor = CfdiStatusInfo.RfcEmisor,
                    .RfcReceptor = CfdiStatusInfo.RfcReceptor,
                    .UUID = CfdiStatusInfo.UUID
                }
            End If
            ' Stays True when the service returned nothing, so that case never raises the "not
            ' cancelable" error below.
            Dim NuevoEstatusSAT As Boolean = True
            If CFDLib_CfdiStatusInfo IsNot Nothing Then
                NuevoEstatusSAT = m_ComprobanteBAL.SetComprobanteEstatusCancelacion(
                ComprobanteInfo,
                CFDLib_CfdiStatusInfo,
                gGeneralConfig.PSECFDIconsultas
            )
            End If

            Dim FolioNumber As Long
            ' A cancelled receipt keeps a cancellation folio it already has, and otherwise takes
            ' the CANC series' next folio. A folio of 0 counts as none.
            If Facturak.BusinessLayer.CLS_CancelacionCFDI.IsCancelled(ComprobanteInfo.EstatusCancelacion) Then
                SerieInfo = m_SerieBAL.GetSerieFolio("CANC", "0", SqlCommandWith, False)
                FolioNumber = If(ComprobanteInfo.FolioCancelacion > 0, ComprobanteInfo.FolioCancelacion, SerieInfo.NextFolio)
                ComprobanteInfo.FolioCancelacion = FolioNumber
                ' Enum.TryParse sets the default value when the PAC text does not match a ePSECFDI
                ' name.
                If CFDLib_CfdiStatusInfo IsNot Nothing Then [Enum].TryParse(Of CLS_GeneralConfigInfo.ePSECFDI)(CFDLib_CfdiStatusInfo.PAC, ComprobanteInfo.PSECFDICAN)
            Else
                SerieInfo = m_SerieBAL.GetSerieFolio("CONS", 0, SqlCommandWith, False)
                FolioNumber = SerieInfo.NextFolio
            End If

            CancelacionInfo.EstatusCancelacion = ComprobanteInfo.EstatusCancelacion

            ' Each query adds one detail entry to the record's history, with the time, the user,
            ' the series and the folio it used.
            Dim Details As New CLS_FacturasCancelacion_Info.DetailsInfo
            With Details
                .FechaConsulta_ = Now
                .Usuario_ = PROCNASA.[GLOBAL].gUsuario.Login
                .UUID_ = CancelacionInfo.UUID
                .FolioSerie_ = SerieInfo.Serie
                .FolioNumber_ = FolioNumber
                If CFDLib_CfdiStatusInfo IsNot Nothing Then [Enum].TryParse(Of CLS_GeneralConfigInfo.ePSECFDI)(CFDLib_CfdiStatusInfo.PAC, .PSECFDI_)
            End With

            If CancelacionInfo.Details Is Nothing Then
                CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
            End If
            CancelacionInfo.Details.Add(Details)
            m_CancelacionBAL.Save(CancelacionInfo)

            ' After the commit the command is set to Nothing, so neither the Catch nor the Finally
            ' rolls back or disposes it a second time.
            SqlCommandWith.CommitTransaction()
            SqlCommandWith.Dispose()
            SqlCommandWith = Nothing

            ' Raised after the commit, so the query record and the folio are kept even though the
            ' caller gets an exception.
            If Not NuevoEstatusSAT Then
                Throw New Exception($"El comprobante Serie: {ComprobanteInfo.FolioSeries} Folio: {ComprobanteInfo.FolioNumber} No es cancelable. Primero cancele los documentos relacionados.")
            End If

            Return ComprobanteInfo.EstatusCancelacion

        Catch ex As Exception
            ' Rolls back only when the failure came before the commit, when the command is still
            ' set.
            If SqlCommandWith IsNot Nothing Then
                SqlCommandWith.RollBackTransaction()
            End If
            Throw New Exception($"ObtenerEstatusDeCancelacion: {ex.Message}")
        Finally
            ' Disposes the command only on the failure path, because the success path has already
            ' set it to Nothing.
            If SqlCommandWith IsNot Nothing Then SqlCommandWith.Dispose()
        End Try
    End Function

End Class
