Imports CFDLib
Imports MinetraLogic
Imports MinetraPresentation
Imports CFDLib.HelperXML
Imports DevExpress.XtraSplashScreen
Imports CFDLib.HelperXML.Comprobante01
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Procesos
Imports LORVAVEX.MINETRA.Common
Imports LORVAVEX.PROCNET.WinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects.Printing
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Utils
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects

Partial Public Class CancelacionCfdiForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region "Grid Check Selector Row(GridCheckBoxRowSelector)"
    ''' <summary>The data rows checked in the grid's check-box column, in the order of their row handles.</summary>
    Private Class GridCheckBoxRowSelector
        Private ReadOnly m_View As DevExpress.XtraGrid.Views.Grid.GridView

        Public Sub New(view As DevExpress.XtraGrid.Views.Grid.GridView)
            m_View = view
        End Sub

        Private Function SelectedDataRows() As Integer()
            Return m_View.GetSelectedRows().Where(Function(handle) Not m_View.IsGroupRow(handle)).OrderBy(Function(handle) handle).ToArray()
        End Function

        Public ReadOnly Property SelectedCount As Integer
            Get
                Return SelectedDataRows().Length
            End Get
        End Property

        ''' <summary>The row object (a DataRowView for a DataTable source) of the index-th checked row.</summary>
        Public Function GetSelectedRow(index As Integer) As Object
            Return m_View.GetRow(SelectedDataRows()(index))
        End Function

        Public Sub ClearSelection()
            m_View.ClearSelection()
        End Sub
    End Class
#End Region

#Region "Members"

#End Region


    ''' <summary>
    ''' Maneja el evento para generar la cancelación del comprobante seleccionado.
    ''' </summary>
    Private Sub CancelBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles CancelBarButtonItem.ItemClick
        ' This guards against re-entry while a cancellation is running. Finally sets the flag
        ' back on every exit path, including the early Returns.
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Cursor = Cursors.WaitCursor
        ' The wait form is created here but shown only after the final confirmation. The
        ' validation dialogs before that run without it.
        Dim waitScreen As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, True)
        Try
            Dim CFDIResult As Boolean
            Dim MotivoCancelacionSAT As String = String.Empty
            Dim FolioSustitucionSAT As String = String.Empty
            Dim MotivoCancelacionERP As String = String.Empty
            Dim FolioCancelacionERP As String = String.Empty
            If Me.TempGridCheckMarkSelection.SelectedCount = 0 Then
                MessageBox.Show(String.Format("No se ha seleccionado ningún Comprobante para Cancelar."), "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If Me.TempGridCheckMarkSelection.SelectedCount > 1 Then
                MessageBox.Show(String.Format("Se ha seleccionado más de un Comprobante a Cancelar,{0}sólo se puede Cancelar de una por una.", vbNewLine), "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.TempGridCheckMarkSelection.ClearSelection()
                Return
            End If
            'Aqui ya mostraría lo mismo que si se le da echo en el Historial del cliente
            If Convert.ToBoolean(TryCast(Me.TempGridCheckMarkSelection.GetSelectedRow(0), System.Data.DataRowView)("Cancelado")) Then
                ' The grid already marks the row as cancelled, so its stored cancellation data
                ' is shown read-only. The authority is not queried and nothing is cancelled.
                If MessageBox.Show(String.Format("El comprobante seleccionado ya está cancelada, se mostrará su información de cancelación."), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
                    gMaestraSATBAL = New AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL()
                    Using xForm As New InternalCancellationDataForm
                        xForm.gMaestraInfo = gMaestraSAT_BAL.GetCFDIByUUID(TryCast(Me.TempGridCheckMarkSelection.GetSelectedRow(0), System.Data.DataRowView)("uuid").ToString())
                        xForm.esConsulta = True
                        xForm.ShowDialog()
                    End Using
                End If
                Return
            End If
            'Validar si es mayor a un ejercicio del actual no permitir cancelar
            If (Date.Now.Year - Convert.ToInt32(AnioSpinEdit.Text)) > 1 Then
                ' This refuses any year two or more below the current one. A year above the
                ' current one gives a negative difference, so it passes both year checks.
                MessageBox.Show(String.Format("Ústed está seleccionando un comprobante de ejercicios anteriores, ya no se permiten cancelar."), "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            'Si es igual al año en curso no hubiese problema en cancelar porque es del mismo ejercicio
            'Validar que si es del año anterior, sólo se pueda cancelar si la fecha actual del sistema es menor o igual a la fecha limite del SAT
            Dim FechaLimiteCancelacionSAT As Date = New Date(Date.Now.Year, 3, 31)
            If (Date.Now.Year - Convert.ToInt32(AnioSpinEdit.Text)) = 1 Then
                If Date.Today > FechaLimiteCancelacionSAT Then
                    MessageBox.Show(String.Format("No se puede continuar con la cancelación porque esta fuera de la fecha límite establecida por el SAT"), "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                ElseIf MessageBox.Show(String.Format("Ústed está seleccionando un comprobante del ejercicio anterior, sólo se permitirán cancelar hasta el 31 de Marzo del año en curso. ¿Desea continuar?"), "Aviso", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> Windows.Forms.DialogResult.OK Then
                    Return
                End If
            End If

            gMaestraSATBAL = New AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL()
            Dim gMaestraInfo As Guardata.Core.EntityObjects.CLS_gMaestraInfo = gMaestraSAT_BAL.GetCFDIByUUID(TryCast(Me.TempGridCheckMarkSelection.GetSelectedRow(0), System.Data.DataRowView)("uuid").ToString())
            Logs(gMaestraInfo.uuid, String.Format("Se obtiene Información del CFDI con folio fiscal {0}, RFCEmisor: {1}, RFCReceptor: {2}, Total: {3}", gMaestraInfo.uuid, gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total))
            'Obtener el estatus del comprobante
            Dim CFDIStatus As Facturak.EntityObjects.CLS_CfdiStatusInfo = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total, gMaestraInfo.uuid)
            ' A Nothing status throws. The Catch shows the message, and Finally restores the
            ' screen.
            If (CFDIStatus Is Nothing) Then
                Logs(gMaestraInfo.uuid, "No se logró obtener respuesta del estatus de cancelación en el SAT")
                Throw New Exception("No se logró obtener respuesta del estatus de cancelación en el SAT")
            Else
                Logs(gMaestraInfo.uuid, String.Format(String.Format("Estatus CFDI Estado:{0}, EstatusCancelacion: {1}, EsCancelable:{2}", CFDIStatus.Estado, CFDIStatus.EstatusCancelacion, CFDIStatus.EsCancelable)))
            End If
            Dim eEstatusCancelacion As Facturak.CLS_ComprobanteInfo.eEstatusCancelacion = Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEnumEstatusCancelacion(CFDIStatus.EstatusCancelacion)
            Dim eEsCancelable As Facturak.CLS_ComprobanteInfo.eEsCancelable = Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEnumEsCancelable(CFDIStatus.EsCancelable)
            ' This is an exact, case-sensitive match. The Estado and EstatusCancelacion checks
            ' below compare upper-cased text.
            If String.Equals(CFDIStatus.Estado, "No Encontrado") Then
                MessageBox.Show(String.Format("El Comprobante Serie: {0} Folio: {1} no se puede Cancelar, porque no se encuenta en el SAT.", gMaestraInfo.Serie, gMaestraInfo.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If (CFDIStatus.Estado.ToUpper() = "CANCELADO") Then
                MessageBox.Show(String.Format("El Comprobante Serie: {0} Folio: {1} ya se encuentra cancelado.", gMaestraInfo.Serie, gMaestraInfo.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If (CFDIStatus.EstatusCancelacion.ToUpper() = "EN PROCESO") Then
                MessageBox.Show(String.Format("El Comprobante Serie: {0} Folio: {1} ya se encuentra en proceso de cancelación.", gMaestraInfo.Serie, gMaestraInfo.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The grid's own status is checked after the authority's. A row flagged "En
            ' proceso" in either source stops the cancellation.
            If String.Equals(TryCast(Me.TempGridCheckMarkSelection.GetSelectedRow(0), System.Data.DataRowView)("EstatusCancelacion").ToString(), "En proceso") Then
                MessageBox.Show(String.Format("El Comprobante Serie: {0} Folio: {1} ya se encuentra en proceso de cancelación.", gMaestraInfo.Serie, gMaestraInfo.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Logs(gMaestraInfo.uuid, String.Format("Inicia cancelación del CFDI con folio fiscal {0}.", gMaestraInfo.uuid))

            Logs(gMaestraInfo.uuid, String.Format("EstatusCancelacion: {0}, esCancelable: {1}, es cancelable2: {2}", Convert.ToString(eEsCancelable).Trim(), Convert.ToString(CFDIStatus.EsCancelable).Trim().ToUpper() = "NO CANCELABLE", eEsCancelable))

            Using xForm As New InternalCancellationDataForm
                xForm.gMaestraInfo = gMaestraInfo
                xForm.eEsCancelable = eEsCancelable
                ' This counts as a replacement case only when the authority reports "No
                ' cancelable", compared after Trim and ToUpper.
                xForm.IsSustitucion = (Convert.ToString(CFDIStatus.EsCancelable).Trim().ToUpper() = "NO CANCELABLE")
                xForm.ShowDialog()
                ' These values are read whatever way the dialog was closed. Closing it without
                ' a motive ends in the exception below.
                MotivoCancelacionSAT = xForm.motivoCancelacionSAT
                FolioSustitucionSAT = xForm.uuidSustitucionSAT
                FolioCancelacionERP = xForm.folioCancelacionERP
                MotivoCancelacionERP = xForm.motivoCancelacionERP
            End Using

            'Validar si es necesario el motivo de cancelacion
            'Catálogo de motivos de cancelacion
            '01 Comprobante emitido con errores con relación
            '02 Comprobante emitido con errores sin relación
            '03 No se llevó a cabo la operación
            '04 Operación nominativa relacionada en la factura global
            '01 Comprobante emitido con errores con relación. en caso de utilizar este catálogo se debe hacer de manera obligatoria primero la cancelación de todos los Documentos Relacionados y Complementos de Recepción de Pagos, y en caso de tratarse de un ingreso con retenciones se debe haber cancelado el complemento de retenciones electrónico anteriormente a utilizar este catálogo.  

            If String.IsNullOrWhiteSpace(MotivoCancelacionSAT) Then
                Throw New Exception("El motivo cancelación no puede estar vacío, vuelva a intentarlo.")
            End If
            ' Only the exact two-character codes 01 to 04 are accepted. "1" or " 01" is
            ' rejected.
            If MotivoCancelacionSAT <> "01" _
                    AndAlso MotivoCancelacionSAT <> "02" _
                    AndAlso MotivoCancelacionSAT <> "03" _
                    AndAlso MotivoCancelacionSAT <> "04" Then
                Throw New Exception("No ha capturado un motivo cancelación del catálogo SAT, vuelva a intentarlo.")
            End If
            ' Motive 01 needs a replacement UUID. Motives 02 to 04 may leave it empty.
            If MotivoCancelacionSAT = "01" AndAlso String.IsNullOrWhiteSpace(FolioSustitucionSAT) Then
                Throw New Exception("Al seleccionar el motivo de cancelación 01 debe indicar el folio de sustitución, vuelva a intentarlo.")
            End If

            Logs(gMaestraInfo.uuid, String.Format("MotivoSAT: {0}, UUIDSustitucionSAT: {1}, FolioCancelacionInterno: {2}, MotivoCancelacionInterno: {3}", MotivoCancelacionSAT, FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP))

            If MessageBox.Show("¿Desea continuar con la cancelación?", "Información", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK Then
                'Procesar todos los complementos pago y documentos relacionados relacionados a la factura cancelada

                Dim LocalGeneralConfigBAL As CoreFoundation.eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL = New Facturak.BusinessLayer.CLS_GeneralConfigBAL With {.ConnectionString = Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                Dim LocalGeneralConfigInfo As CoreFoundation.eBook.EntityObjects.Facturak.CLS_GeneralConfigInfo = LocalGeneralConfigBAL.LoadGeneralConfiguracion()

                'Debe hacer un recorrido para obtener lo que se necesita
                Dim gMaestraRelated As List(Of Guardata.Core.EntityObjects.CLS_gMaestraInfo) = gMaestraSAT_BAL.GetRelatedDocumentsFromAUUID(gMaestraInfo.uuid)
                'Aqui se sacan las facturas que estan en proceso de sustitucion, no deben cancelarse porque se resolverla con la nota de credito que se esta abonando
                gMaestraRelated = gMaestraRelated.Where(Function(x) x.uuid <> FolioSustitucionSAT).ToList()

                ' From here on, every message box is shown only after the wait form is closed,
                ' or from the Catch after Finally's check.
                waitScreen.ShowWaitForm()
                waitScreen.SetWaitFormCaption("Por favor, espere un momento...")
                waitScreen.SetWaitFormDescription("Cancelando el comprobante...")

                ' The related list no longer holds the replacement UUID, so the document that
                ' replaces this invoice is never cancelled here.
                If (Not gMaestraRelated Is Nothing) AndAlso (gMaestraRelated.Count > 0) Then
                    Logs(gMaestraInfo.uuid, String.Format("Cancelación de complementos de pagos y documentos relacionados."))
                    waitScreen.SetWaitFormDescription("Verificando documentos relacionados")
                    Dim RelatedFailed As Boolean = False
                    'Canceelar el pago o nota de credito y modificar los documentos relacionados a que ya no tiene el pago
                    For Each CfdiRowRelated As Guardata.Core.EntityObjects.CLS_gMaestraInfo In gMaestraRelated
                        Dim CFDIStatusRelated As New Facturak.EntityObjects.CLS_CfdiStatusInfo
                        CFDIStatusRelated = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(CfdiRowRelated.RFCEmisor, CfdiRowRelated.RFCReceptor, CfdiRowRelated.Total, CfdiRowRelated.uuid)

                        Dim eEsCancelableRelated As Facturak.CLS_ComprobanteInfo.eEsCancelable = Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEnumEsCancelable(CFDIStatusRelated.EsCancelable)
                        ' The status is stored on the item so the check after the loop can
                        ' count it. The document is skipped without calling CancelaCFDI.
                        If (eEsCancelableRelated = Facturak.CLS_ComprobanteInfo.eEsCancelable.PendienteDeAutorizarMasivamente) Then
                            'Significa que ya se cancelo
                            CfdiRowRelated.EstatusSAT = Facturak.CLS_ComprobanteInfo.eEsCancelable.PendienteDeAutorizarMasivamente.ToString()
                            Continue For
                        End If

                        ' A related document whose cancellation is in process is left alone.
                        ' CFDIResult is not changed here.
                        If (CFDIStatusRelated.EstatusCancelacion.ToUpper() = "EN PROCESO") Then
                            'Se va al continue, si esta en proceso de cancelacion es peligroso cancelar, lo mejor es que se debe de esperar a que se haya cancelado
                            RelatedFailed = True
                            Continue For
                        Else
                            ' A related document already cancelled at the authority counts as
                            ' a success without calling CancelaCFDI.
                            If (CFDIStatusRelated.Estado.ToUpper() = "CANCELADO") Then
                                'No entra a cancelar porque ya esta cancelado
                                'Sólo a actualizar en la BD
                                CFDIResult = True
                            Else
                                'Cancelar Pago o N/C
                                'Motivos SAT:01-02-03-04
                                CFDIResult = CancelaCFDI(CfdiRowRelated, LocalGeneralConfigInfo, "02", FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, False)
                                If Not CFDIResult Then RelatedFailed = True
                                ' Related payments and credit notes are always cancelled with
                                ' motive "02", whatever motive was chosen for the invoice. The
                                ' replacement folio and internal data are passed through
                                ' unchanged. The status is read again only to log the result.
                                CFDIStatusRelated = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(CfdiRowRelated.RFCEmisor, CfdiRowRelated.RFCReceptor, CfdiRowRelated.Total, CfdiRowRelated.uuid)
                                Logs(gMaestraInfo.uuid, String.Format("UUID: {0}, Motivo Cancelación SAT: {1}, UUID Sustitución SAT: {2}, Folio de Cancelación Interno: {3}, Motivo de Cancelación Interno: {4}, Estatus cancelación: {5}.", CfdiRowRelated.uuid, "02", FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, CFDIStatusRelated.Estado))
                            End If
                        End If
                    Next
                    If RelatedFailed Then CFDIResult = False
                    ' A failure here means either no related document was cancelled or one
                    ' of them failed or is in process.
                    If Not CFDIResult Then
                        ' If no related document gave a success, the invoice can still go
                        ' ahead when every related document was marked
                        ' PendienteDeAutorizarMasivamente in the loop. With one related
                        ' document, for example, that document alone decides.
                        If gMaestraRelated.FindAll(Function(x) x.EstatusSAT = Facturak.CLS_ComprobanteInfo.eEsCancelable.PendienteDeAutorizarMasivamente.ToString()).Count = gMaestraRelated.Count Then
                            CFDIResult = True  'Hasta que todos los hijos esten cancelados se deja de cancelar
                        End If
                    End If
                    'Si alguno de los Pagos o N/C no se cancela correctamente no debe seguir con el siguiente paso de cancelación
                    If CFDIResult Then
                        'Cancela la factura
                        Logs(gMaestraInfo.uuid, String.Format("Cancelación de la Factura."))
                        waitScreen.SetWaitFormDescription("Cancelando el comprobante...")
                        ' The invoice is cancelled only after the related documents, using the
                        ' motive and replacement folio taken from the dialog.
                        CFDIResult = CancelaCFDI(gMaestraInfo, LocalGeneralConfigInfo, MotivoCancelacionSAT, FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, False)
                        Dim CFDIStatusRelated As Facturak.EntityObjects.CLS_CfdiStatusInfo = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total, gMaestraInfo.uuid)
                        Logs(gMaestraInfo.uuid, String.Format("UUID: {0}, Motivo Cancelación SAT: {1}, UUID Sustitución SAT: {2}, Folio de Cancelación Interno: {3}, Motivo de Cancelación Interno: {4}, Estatus cancelación: {5}.", gMaestraInfo.uuid, MotivoCancelacionSAT, FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, CFDIStatusRelated.Estado))
                    Else
                        ' When this shows, CFDIResult stays False, so the final message at the
                        ' end also reports a failed attempt.
                        MessageBox.Show(String.Format("El Comprobante con Serie: {0} Folio: {1} no se puede cancelar porque tiene documentos relacionados pendientes de cancelar.", gMaestraInfo.Serie, gMaestraInfo.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    ' With no related documents left after the filter, the invoice is
                    ' cancelled directly.
                    Logs(gMaestraInfo.uuid, String.Format("Cancelación de la Factura."))
                    'Cancela la factura
                    CFDIResult = CancelaCFDI(gMaestraInfo, LocalGeneralConfigInfo, MotivoCancelacionSAT, FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, False)
                    Dim CFDIStatusRelated As Facturak.EntityObjects.CLS_CfdiStatusInfo = Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total, gMaestraInfo.uuid)
                    Logs(gMaestraInfo.uuid, String.Format("UUID: {0}, Motivo Cancelación SAT: {1}, UUID Sustitución SAT: {2}, Folio de Cancelación Interno: {3}, Motivo de Cancelación Interno: {4}, Estatus cancelación: {5}.", gMaestraInfo.uuid, MotivoCancelacionSAT, FolioSustitucionSAT, FolioCancelacionERP, MotivoCancelacionERP, CFDIStatusRelated.Estado))
                End If
                Logs(gMaestraInfo.uuid, String.Format("Finaliza cancelación del CFDI con folio fiscal {0}.", gMaestraInfo.uuid))
                ' The wait form is closed before the result message so it does not cover it.
                ' Finally checks visibility again before closing.
                If waitScreen.IsSplashFormVisible Then waitScreen.CloseWaitForm()
                Dim statusCancelacion As String = If(CFDIResult, "Cancelación realizada correctamente.", "Fallo el intento de cancelación, revisar el estatus de la cancelación en el histórico de cancelación clientes.")
                MessageBox.Show(String.Format("{0}", statusCancelacion), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(String.Format("No se continuó con el proceso de cancelación."), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' The validation exceptions thrown above also end here and are shown as
            ' information, not as errors.
            MessageBox.Show(String.Format("{0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            If waitScreen.IsSplashFormVisible Then waitScreen.CloseWaitForm()
            bEnableEvents = True
            Cursor = Cursors.Default
            ' This runs on every exit, including the early Returns. The selection is cleared
            ' and the search runs again, so the grid shows fresh statuses.
            Me.TempGridCheckMarkSelection.ClearSelection()
            Me.SearchSimpleButton.PerformClick()
            waitScreen.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Maneja el evento del botón de comando para llamar el la forma de cancelaciones
    ''' pendientes.
    ''' </summary>
    Private Sub PendingCancellationsBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles PendingCancellationsBarButtonItem.ItemClick
        ' This uses the same re-entry guard as the cancel button, and Finally restores it.
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Cursor = Cursors.WaitCursor
        Dim waitScreen As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Try
            waitScreen.ShowWaitForm()
            waitScreen.SetWaitFormCaption("Espere un momento...")
            waitScreen.SetWaitFormDescription("Cargando cancelaciones pendientes...")
            SetProgramMessage("Cancelaciones pendientes...")
            ' The wait form is closed before the external program starts, so it is not left
            ' open while that program loads.
            If waitScreen.IsSplashFormVisible Then waitScreen.CloseWaitForm()
            ' CancelaNET.exe is started from this program's folder (PCANB: pending cancellations). The
            ' arguments are space-separated. A failure to start is caught and shown with the
            ' handler's name.
            System.Diagnostics.Process.Start(System.IO.Path.Combine(Application.StartupPath, "CancelaNET.exe"), String.Format("{0} {1} PCANB {2}", Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login, Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.Password, 0))
        Catch ex As Exception
            Dim s As String = String.Format("CancelacionesPendientesbarButtonItem_ItemClick: {0}", ex.Message)
            MessageBox.Show(s, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If waitScreen.IsSplashFormVisible Then waitScreen.CloseWaitForm()
            ' The status-bar text set above is cleared on every exit path.
            SetProgramMessage(String.Empty)
            Cursor = Cursors.Default
            bEnableEvents = True
            waitScreen.Dispose()
        End Try
    End Sub

End Class
