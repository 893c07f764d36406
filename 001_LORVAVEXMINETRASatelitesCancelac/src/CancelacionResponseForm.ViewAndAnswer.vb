' Event handlers for a ribbon form that lists invoices with cancellations pending. Two handlers
' open a modal viewer for the selected row: one shows its XML, the other its cancellation
' acknowledgement. Two handlers accept or reject a cancellation that is waiting on the supplier.
' One handler colours rows, and one toggles the find panel. Every button handler uses the same
' pattern: it checks and clears bEnableEvents, sets a wait cursor, requires exactly one non-group
' row, and calls ChangeConfig99ConnectionByRFC with that row's RFC before loading configuration. A
' Finally block then restores the cursor, the status message and the flag. Accepting or rejecting
' re-reads the record by UUID, checks it, asks the user to confirm, sends the answer, notifies the
' supplier and reloads the grid through LoadPendientes(False).
Imports DevExpress.XtraBars
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Partial Public Class CancelacionResponseForm
    Inherits eBookGeneralRibbonForm

    ''' <summary>
    ''' Opens the stored XML of the one selected invoice in a modal viewer. bEnableEvents works as a
    ''' re-entry guard. It is cleared here and set back only in Finally, so a click that arrives
    ''' while the flag is False is ignored.
    ''' </summary>
    Private Sub VerXmlBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles VerXmlBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            ' The splash manager is created outside Try so that Catch and Finally can reach it.
            ' Each close is guarded by IsSplashFormVisible, so a wait form already closed by an
            ' earlier branch is not closed again.
            Dim splashForm As New SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                splashForm.ShowWaitForm()
                splashForm.SetWaitFormCaption("Espere un momento...")
                splashForm.SetWaitFormDescription("Cargando Xml del comprobante...")
                SetProgramMessage("Cargando Xml...")

                ' GetSelectedRows can also return handles of group header rows when the grid is
                ' grouped. Skipping them means only data rows count, so a group header plus one
                ' invoice counts as a single selection.
                Dim selectedIndexes As New List(Of Integer)
                For Each rowHandle As Integer In FacturasGridView.GetSelectedRows
                    If Not FacturasGridView.IsGroupRow(rowHandle) Then
                        selectedIndexes.Add(rowHandle)
                    End If
                Next

                ' Exit Sub inside Try still runs Finally, so the cursor, the status message and
                ' bEnableEvents are restored on every early return.
                If selectedIndexes.Count <= 0 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' Only one row may be viewed at a time. For example, three selected data rows
                ' produce this message and nothing is loaded.
                If selectedIndexes.Count > 1 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("Debe seleccionar solo una factura para visualizar", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                Dim idx = selectedIndexes.Item(0)
                ' The RFC column depends on TipoPendiente: Emitidas uses the issuer's RFC and any
                ' other value uses the receiver's. Column names are upper-cased before the lookup,
                ' so the grid's field names must be upper case to match.
                Dim SupplierKey As String = CStr(FacturasGridView.GetRowCellValue(idx, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper)))
                Dim UUID As String = CStr(FacturasGridView.GetRowCellValue(idx, "UUID".ToUpper))
                ' CInt throws on a DBNull cell. The exception goes to Catch, which reports it
                ' without opening the viewer.
                Dim ComprobanteBookId As Integer = CInt(FacturasGridView.GetRowCellValue(idx, "ComprobanteBookId".ToUpper))

                ' The connection switch runs before the configuration load and the XML lookup, so
                ' both happen after the switch to this RFC.
                ChangeConfig99ConnectionByRFC(SupplierKey)

                Dim configInfo As CLS_GeneralConfigInfo = New eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                ' The project map holds only the Guardata project id. The module argument below
                ' picks Guardata for Emitidas and ValidaNet for anything else.
                Dim projects As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                projects.Add(MOD_Funciones.eCFDModules.Guardata, configInfo.IdGuardataProject)

                Dim xml As String = MOD_Funciones.GetXml(projects, UUID, ComprobanteBookId, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, MOD_Funciones.eCFDModules.Guardata, MOD_Funciones.eCFDModules.ValidaNet), True)
                ' The wait form is closed before the modal viewer opens, so it does not stay up
                ' while the dialog is in use.
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()

                ' Using disposes the viewer once its dialog closes. The retrieved XML is passed in
                ' through the CFDXML property of a new comprobante object.
                Using comprobanteForm As New eFacturasWinForms.ComprobanteXmlForm(New CLS_ComprobanteInfo With {.CFDXML = xml})
                    comprobanteForm.StartPosition = FormStartPosition.CenterParent
                    comprobanteForm.ShowDialog()
                End Using
            Catch ex As Exception
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                ' The handler's name is put in front of the exception message so the user can tell
                ' which action failed.
                MessageBox.Show($"VerXmlBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                SetProgramMessage(String.Empty)
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as the XML viewer, but gets the cancellation acknowledgement through
    ''' GetAcuseCancelado and shows it in the same viewer form.
    ''' </summary>
    Private Sub VerAcuseXmlBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles VerAcuseXmlBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            Dim splashForm As New SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                splashForm.ShowWaitForm()
                splashForm.SetWaitFormCaption("Espere un momento...")
                splashForm.SetWaitFormDescription("Cargando Acuse Xml...")
                SetProgramMessage("Cargando Acuse Xml")

                Dim selectedIndexes As New List(Of Integer)
                For Each rowHandle As Integer In FacturasGridView.GetSelectedRows
                    If Not FacturasGridView.IsGroupRow(rowHandle) Then
                        selectedIndexes.Add(rowHandle)
                    End If
                Next

                ' An empty selection stops here. Finally still restores the form state.
                If selectedIndexes.Count <= 0 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se ha seleccionado ninguna factura para visualizar el acuse de cancelación", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                If selectedIndexes.Count > 1 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("Debe seleccionar solo una factura para visualizar el acuse de cancelación", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                Dim idx = selectedIndexes.Item(0)
                ' Uses the same RFC column as the XML viewer: the issuer for Emitidas, the
                ' receiver otherwise. The result is used to switch connections.
                Dim SupplierKey As String = CStr(FacturasGridView.GetRowCellValue(idx, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper)))
                Dim UUID As String = CStr(FacturasGridView.GetRowCellValue(idx, "UUID".ToUpper))
                Dim ComprobanteBookId As Integer = CInt(FacturasGridView.GetRowCellValue(idx, "ComprobanteBookId".ToUpper))

                ' Switching the connection before loading configuration means the Guardata project
                ' id below is read after the switch.
                ChangeConfig99ConnectionByRFC(SupplierKey)

                Dim configInfo As CLS_GeneralConfigInfo = New eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                Dim projects As New Dictionary(Of MOD_Funciones.eCFDModules, Integer)
                projects.Add(MOD_Funciones.eCFDModules.Guardata, configInfo.IdGuardataProject)

                ' The module choice matches the XML viewer: Guardata for Emitidas, ValidaNet
                ' otherwise. The project map still holds only the Guardata entry.
                Dim xml As String = MOD_Funciones.GetAcuseCancelado(projects, UUID, ComprobanteBookId, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, MOD_Funciones.eCFDModules.Guardata, MOD_Funciones.eCFDModules.ValidaNet), True)
                ' The wait form closes before the modal viewer opens.
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                Using comprobanteForm As New eFacturasWinForms.ComprobanteXmlForm(New CLS_ComprobanteInfo With {.CFDXML = xml})
                    comprobanteForm.StartPosition = FormStartPosition.CenterParent
                    comprobanteForm.ShowDialog()
                End Using
            Catch ex As Exception
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                MessageBox.Show($"VerAcuseXmlBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                SetProgramMessage(String.Empty)
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Accepts a cancellation request for one selected comprobante. Unlike the viewers, the wait
    ''' form is shown only after the user confirms, so the close calls in the early checks usually
    ''' find nothing visible.
    ''' </summary>
    Private Sub AceptarCancelacionBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles AceptarCancelacionBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            Dim splashForm As New SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                SetProgramMessage("Aceptación cancelación")

                Dim selectedIndexes As New List(Of Integer)
                For Each idx As Integer In FacturasGridView.GetSelectedRows
                    If Not FacturasGridView.IsGroupRow(idx) Then
                        selectedIndexes.Add(idx)
                    End If
                Next

                ' A click with no data rows selected ends here with a message.
                If selectedIndexes.Count <= 0 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                If selectedIndexes.Count > 1 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("Debe seleccionar solo un comprobante para ACEPTAR la cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' idxPend is the handle of the single selected data row. It is used for both the
                ' RFC and the email lookup.
                Dim idxPend = selectedIndexes.Item(0)
                ' For Emitidas the issuer's RFC picks the connection, otherwise the receiver's.
                ' The switch happens before the record is read by UUID.
                Dim SupplierKey As String = CStr(FacturasGridView.GetRowCellValue(idxPend, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper)))
                ChangeConfig99ConnectionByRFC(SupplierKey)

                Dim generalConfigInfo As CLS_GeneralConfigInfo = New eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                Dim comprobanteBAL As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                Dim cancelacionBAL As New Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
                Dim pendienteCancelacionInfo As New CLS_FacturasCancelacion_Info

                ' The record is read again from the business layer by the row's UUID. The status
                ' and RFC checks below use this fetched record, not the grid's cells. If nothing
                ' is returned, the user gets a not-found message.
                pendienteCancelacionInfo = cancelacionBAL.GetCancelacionInfo(FacturasGridView.GetRowCellValue(selectedIndexes.Item(0), "UUID".ToUpper).ToString)
                If pendienteCancelacionInfo Is Nothing Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se encontró el comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' Only Pendiente_Proveedor can be answered. Any other status means the request was
                ' already answered or is not in process, and the handler stops without calling the
                ' service.
                If pendienteCancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Proveedor Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show($"El comprobante [Serie: {pendienteCancelacionInfo.FolioSerie}] [Folio: {pendienteCancelacionInfo.FolioNumber}] [Proveedor: {pendienteCancelacionInfo.RFCEmisor}] ya ha sido respondido o no se encuentra en proceso de cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' An empty issuer RFC on the fetched record means the comprobante is not in
                ' Guardata or ValidaNet. The user is told to answer on the SAT portal or import it
                ' first. The row style paints these rows salmon.
                If String.IsNullOrWhiteSpace(pendienteCancelacionInfo.RFCEmisor) Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show($"El comprobante [UUID: {pendienteCancelacionInfo.UUID}] no se encuentra en el sistema (Guardata, ValidaNet). Favor de reponder desde el portal del SAT o importe el comprobante correspondiente a uno de los sistemas mencionados e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                ' A DBNull cell turns into an empty string through ToString, which then falls back
                ' to LoadSupplierEmail with the record's issuer RFC.
                Dim supplierEmail As String = FacturasGridView.GetRowCellValue(idxPend, "EmailEmisor".ToUpper).ToString
                If String.IsNullOrWhiteSpace(supplierEmail) Then supplierEmail = LoadSupplierEmail(pendienteCancelacionInfo.RFCEmisor)
                Dim QuestionMssg As String = $"¿ACEPTAR la cancelación del comprobante [Serie: {pendienteCancelacionInfo.FolioSerie}] [Folio: {pendienteCancelacionInfo.FolioNumber}] [Proveedor: {pendienteCancelacionInfo.RFCEmisor}]?"

                ' The confirmation dialog opens with the email and question already filled in.
                ' What the dialog returns through Email and Comments is used below. Any result
                ' other than Yes leaves the record and the grid unchanged.
                Using respuestaForm As New CancelacionRespuestaForm With {
                    .Email = supplierEmail,
                    .QuestionMssg = QuestionMssg
                }

                If respuestaForm.ShowDialog = DialogResult.Yes Then
                    ' The wait form appears only now, after confirmation, and covers the service
                    ' call, the notification and the reload.
                    splashForm.ShowWaitForm()
                    splashForm.SetWaitFormCaption("Espere un momento...")
                    splashForm.SetWaitFormDescription("Enviando respuesta...")

                    ' The trimmed comments become MotivoCancelacion, which goes with the
                    ' acceptance call.
                    pendienteCancelacionInfo.MotivoCancelacion = respuestaForm.Comments.ToString.Trim

                    Dim cfdiBAL As New Facturak.BusinessLayer.CLS_CancelacionCFDI
                    ' InstanceCancelacionCFDI is called on the new object before
                    ' AceptarCancelacion, so any setup it does is in place for the call.
                    InstanceCancelacionCFDI(cfdiBAL)
                    ' If the acceptance throws, the notification and reload are skipped and the
                    ' outer Catch shows the message.
                    cfdiBAL.AceptarCancelacion(pendienteCancelacionInfo.UUID, pendienteCancelacionInfo.MotivoCancelacion)

                    Dim errors As String = Nothing
                    ' Notification has its own Try because the acceptance has already gone
                    ' through. A failed notification is collected into errors and reported as
                    ' partial success, and the grid is still reloaded.
                    Try
                        pendienteCancelacionInfo.EmailEmisor = respuestaForm.Email
                        ' The recipient list is the dialog's email, plus, when an admin email is
                        ' configured, a semicolon and that address.
                        If CancelacionConfigInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(CancelacionConfigInfo.GeneralConfig.AdminEmail) Then
                            pendienteCancelacionInfo.EmailEmisor &= $";{CancelacionConfigInfo.GeneralConfig.AdminEmail}"
                        End If
                        ' The second argument is False here and True in the rejection handler. The
                        ' user's comments are passed along.
                        cfdiBAL.NotificarRespuestaAProveedor(pendienteCancelacionInfo, False, respuestaForm.Comments)
                    Catch ex As Exception
                        errors &= ex.Message
                    End Try

                    'Mandar nuevamente a cargar cancelaciones con banderas por default
                    FacturasGridControl.DataSource = LoadPendientes(False)

                    ' The wait form closes only after the grid has been reloaded from
                    ' LoadPendientes, so it covers the reload too.
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    ' errors starts as Nothing, which IsNullOrWhiteSpace treats as empty. A run
                    ' with no notification failure therefore shows the success message.
                    If String.IsNullOrWhiteSpace(errors) Then
                        MessageBox.Show($"Proceso finalizado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Else
                        MessageBox.Show($"Proceso finalizado, sin embargo ocurrieron algunos errores: {errors}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
                End Using
            Catch ex As Exception
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                ' Errors from the lookup, the acceptance or the reload end here. The grid is not
                ' reloaded on this path.
                MessageBox.Show($"{ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                SetProgramMessage(String.Empty)
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the acceptance handler step for step. It differs only in calling RechazarCancelacion
    ''' and passing True to the supplier notification.
    ''' </summary>
    Private Sub RechazarCancelacionBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RechazarCancelacionBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor

            Dim splashForm As New SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
            Try
                SetProgramMessage("Rechazo cancelación")

                Dim selectedIndexes As New List(Of Integer)
                For Each idx As Integer In FacturasGridView.GetSelectedRows
                    If Not FacturasGridView.IsGroupRow(idx) Then
                        selectedIndexes.Add(idx)
                    End If
                Next

                If selectedIndexes.Count <= 0 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' More than one data row stops the rejection, just as it stops the acceptance.
                If selectedIndexes.Count > 1 Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("Debe seleccionar solo un comprobante para RECHAZAR la cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If


                Dim idxPend = selectedIndexes.Item(0)
                ' Uses the same RFC choice as the other handlers: the issuer for Emitidas, the
                ' receiver otherwise. It sets the connection before the record lookup.
                Dim SupplierKey As String = CStr(FacturasGridView.GetRowCellValue(idxPend, If(Me.TipoPendiente = CLS_FacturasCancelacion_Info.eTipoCancelacion.Emitidas, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper)))
                ChangeConfig99ConnectionByRFC(SupplierKey)

                Dim generalConfigInfo As CLS_GeneralConfigInfo = New eBook.BusinessLayer.Facturak.CLS_GeneralConfigBAL().LoadGeneralConfiguracion()
                Dim comprobanteBAL As New Facturak.BusinessLayer.CLS_ComprobanteBAL
                Dim cancelacionBAL As New Facturak.BusinessLayer.CLS_FacturasCancelacion_BAL
                Dim pendienteCancelacionInfo As New CLS_FacturasCancelacion_Info

                ' The record is fetched by UUID so the checks use its stored status. A missing
                ' record stops with a message.
                pendienteCancelacionInfo = cancelacionBAL.GetCancelacionInfo(FacturasGridView.GetRowCellValue(selectedIndexes.Item(0), "UUID".ToUpper).ToString)
                If pendienteCancelacionInfo Is Nothing Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show("No se encontró el comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' A record that is not Pendiente_Proveedor cannot be rejected. The message covers
                ' both already-answered requests and ones not in process.
                If pendienteCancelacionInfo.EstatusCancelacion <> CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Proveedor Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show($"El comprobante [Serie: {pendienteCancelacionInfo.FolioSerie}] [Folio: {pendienteCancelacionInfo.FolioNumber}] [Proveedor: {pendienteCancelacionInfo.RFCEmisor}] ya ha sido respondido o no se encuentra en proceso de cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' Without an issuer RFC the comprobante is in neither Guardata nor ValidaNet, so
                ' the user is sent to the SAT portal.
                If String.IsNullOrWhiteSpace(pendienteCancelacionInfo.RFCEmisor) Then
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    MessageBox.Show($"El comprobante [UUID: {pendienteCancelacionInfo.UUID}] no se encuentra en el sistema (Guardata, ValidaNet). Favor de reponder desde el portal del SAT o importe el comprobante correspondiente a uno de los sistemas mencionados e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If

                ' An empty or DBNull email cell falls back to LoadSupplierEmail for the record's
                ' issuer RFC.
                Dim supplierEmail As String = FacturasGridView.GetRowCellValue(idxPend, "EmailEmisor".ToUpper).ToString
                If String.IsNullOrWhiteSpace(supplierEmail) Then supplierEmail = LoadSupplierEmail(pendienteCancelacionInfo.RFCEmisor)
                Dim QuestionMssg As String = $"¿RECHAZAR la cancelación del comprobante [Serie: {pendienteCancelacionInfo.FolioSerie}] [Folio: {pendienteCancelacionInfo.FolioNumber}] [Proveedor: {pendienteCancelacionInfo.RFCEmisor}]?"

                Using respuestaForm As New CancelacionRespuestaForm With {
                    .Email = supplierEmail,
                    .QuestionMssg = QuestionMssg
                }

                ' Only Yes sends the rejection. Cancelling the dialog leaves everything as it was,
                ' and Finally restores the form state.
                If respuestaForm.ShowDialog = DialogResult.Yes Then
                    splashForm.ShowWaitForm()
                    splashForm.SetWaitFormCaption("Espere un momento...")
                    splashForm.SetWaitFormDescription("Enviando respuesta...")

                    ' The trimmed comments are stored as MotivoCancelacion and sent as the reason
                    ' for the rejection.
                    pendienteCancelacionInfo.MotivoCancelacion = respuestaForm.Comments.ToString.Trim

                    Dim cfdiBAL As New Facturak.BusinessLayer.CLS_CancelacionCFDI
                    InstanceCancelacionCFDI(cfdiBAL)
                    ' If this throws, the outer Catch reports it and the grid is not reloaded.
                    cfdiBAL.RechazarCancelacion(pendienteCancelacionInfo.UUID, pendienteCancelacionInfo.MotivoCancelacion)

                    Dim errors As String = Nothing
                    ' A notification failure is only gathered into errors, because the rejection
                    ' has already been sent. The grid reload below still runs.
                    Try
                        pendienteCancelacionInfo.EmailEmisor = respuestaForm.Email
                        ' The admin email is added after a semicolon only when the configuration
                        ' exists and holds a non-empty address.
                        If CancelacionConfigInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(CancelacionConfigInfo.GeneralConfig.AdminEmail) Then
                            pendienteCancelacionInfo.EmailEmisor &= $";{CancelacionConfigInfo.GeneralConfig.AdminEmail}"
                        End If
                        cfdiBAL.NotificarRespuestaAProveedor(pendienteCancelacionInfo, True, respuestaForm.Comments)
                    Catch ex As Exception
                        errors &= ex.Message
                    End Try

                    'Mandar nuevamente a cargar cancelaciones con banderas por default
                    FacturasGridControl.DataSource = LoadPendientes(False)

                    ' The wait form is closed after the reload and before the final message box.
                    If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                    If String.IsNullOrWhiteSpace(errors) Then
                        MessageBox.Show($"Proceso finalizado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Else
                        MessageBox.Show($"Proceso finalizado, sin embargo ocurrieron algunos errores: {errors}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
                End Using
            Catch ex As Exception
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                MessageBox.Show($"{ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                If splashForm.IsSplashFormVisible Then splashForm.CloseWaitForm()
                SetProgramMessage(String.Empty)
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets row colours as the grid asks for each row's style. A row with no issuer RFC gets a
    ''' salmon background. A row pending the supplier for 24 hours or more gets yellow, and because
    ''' yellow is applied second it wins when both apply.
    ''' </summary>
    Private Sub FacturasGridView_RowStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs) Handles FacturasGridView.RowStyle
        ' Any exception while reading cells is swallowed, so a bad value does not stop the grid
        ' from painting. Colours set before the failure stay. For example, a salmon row whose
        ' status cell fails to convert stays salmon.
        Try
            'Pintar el renglón en rojo y poner el fondo rojo claro
            Dim SupplierKey As String = FacturasGridView.GetRowCellValue(e.RowHandle, "RFCEmisor".ToUpper).ToString
            ' An empty issuer RFC is the same case that blocks accepting or rejecting, so these
            ' rows are marked as ones that can't be answered here.
            If String.IsNullOrWhiteSpace(SupplierKey) Then
                e.Appearance.BackColor = Color.Salmon
                e.Appearance.BackColor2 = Color.SeaShell
            End If

            ' The status cell is read as an integer and cast to the cancellation status enum. A
            ' DBNull cell throws and ends styling for that row.
            Dim estatus = CType(CInt(FacturasGridView.GetRowCellValue(e.RowHandle, "EstatusCancelacion".ToUpper)), CLS_ComprobanteInfo.eEstatusCancelacion)

            'Revisar cuales se han pasado de las 24 hrs.
            If estatus = CLS_ComprobanteInfo.eEstatusCancelacion.Pendiente_Proveedor Then
                Dim dtSolicitud As Date = CDate(FacturasGridView.GetRowCellValue(e.RowHandle, "FechaSolicitud".ToUpper))
                ' Elapsed time runs from the request date to the local clock. For example, a
                ' request 25 hours old gives 25:00:00, which meets the 24-hour limit. Exactly 24
                ' hours also qualifies.
                Dim diff As TimeSpan = Now.Subtract(dtSolicitud)
                If diff >= New TimeSpan(24, 0, 0) Then
                    e.Appearance.BackColor = Color.Yellow
                    e.Appearance.BackColor2 = Color.LightYellow
                    ' The warning is written to MENSAJE only when that cell is empty, so an
                    ' existing message is kept.
                    If String.IsNullOrWhiteSpace(FacturasGridView.GetRowCellValue(e.RowHandle, "MENSAJE").ToString) Then
                        FacturasGridView.SetRowCellValue(e.RowHandle, "MENSAJE", "Ya pasaron más de 24 horas sin responder.")
                    End If

                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows the grid's find panel when it is hidden and hides it when it is shown.
    ''' </summary>
    Private Sub BuscarBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BuscarBarButtonItem.ItemClick
        If FacturasGridView.IsFindPanelVisible Then
            FacturasGridView.HideFindPanel()
        Else
            FacturasGridView.ShowFindPanel()
        End If
    End Sub
End Class
