' Shows the CFDI whose cancellation is pending, lets the user reject one pending cancellation,
' flags rows by age, exports the grid and refreshes the pending list from the SAT portal through a
' hidden browser. Rejection runs as one chain: pick a single row, load its record, check its live
' status, confirm in a dialog, reject, notify the supplier, then reload the grid. The
' bEnableEvents flag is shared by the button handlers and the background callback so one action
' cannot start while another runs. The browser refresh is a step machine on the static
' CLS_SATProcess.CurrentStep, advanced once per DocumentCompleted event, with
' dtCancelacionesPendientes carrying scraped data from step 2 to step 10.
Imports DevExpress.XtraBars

Imports AuditaNET.Classes
Imports AuditaNET.Controls

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.Satelites.CancelaNET.EntityObjects

Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak.EntityObjects

Imports LORVAVEX.MINETRA.WinForms.Common.Classes

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Facturak

Partial Public Class PendingCancellationsForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    ''' <summary>
    ''' Hidden browser whose DocumentCompleted events drive the step sequence in
    ''' SATWebBrowser_DocumentCompleted2.
    ''' </summary>
    Public WithEvents SatBrowserHide As System.Windows.Forms.WebBrowser

    ''' <summary>
    ''' Read by the reject handler, which tolerates Nothing, for the admin email, and by Shown for
    ''' the configured data source.
    ''' </summary>
    Dim CancelacionConfigInfo As CLS_CancelacionConfig_Info
    ''' <summary>
    ''' Progress splash that only callback_GralCallBack shows, updates and hides.
    ''' </summary>
    Dim LoadingSplash As LORVAVEX.PROCNASA.Controls.CTRL_LoadingSplash
    ''' <summary>
    ''' Passed to GetCancelacionesPendientes during browser step 2.
    ''' </summary>
    Public SATProgress As ctrlProgress

    ''' <summary>
    ''' Filled in step 2 and saved in step 10, so it must live at form level across two separate
    ''' DocumentCompleted events.
    ''' </summary>
    Private dtCancelacionesPendientes As DataTable
    ''' <summary>
    ''' Form-level wait form for the browser sequence; the reject handler declares its own local
    ''' splash with the same name, which hides this one inside that method.
    ''' </summary>
    Private splash As DevExpress.XtraSplashScreen.SplashScreenManager

    ''' <summary>
    ''' Rejects the pending cancellation of exactly one selected CFDI after checking with the status
    ''' service that it is still in process.
    ''' </summary>
    Private Sub RechazarCancelacionBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RechazarCancelacionBarButtonItem.ItemClick

        ' Por si el usuario le da muchas veces al botón
        If Not Me.bEnableEvents Then Return
        ' Reset in Finally, so every early Exit Sub and every exception restores the guard.
        Me.bEnableEvents = False

        Me.Cursor = Cursors.WaitCursor

        ' Created without showing the wait form; it is shown only after the user confirms, so
        ' earlier exits close it only if visible.
        Dim splash As New DevExpress.XtraSplashScreen.SplashScreenManager(Me, GetType(LORVAVEX.MINETRA.WinForms.WaitForm1), True, False)
        Try
            MyBase.SetProgramMessage("Rechazo cancelación")

            ' Group rows from GetSelectedRows are dropped so only data rows count toward the
            ' one-row rule.
            Dim lstIndexSelected As New List(Of Integer)
            For Each i As Integer In Me.FacturasGridView.GetSelectedRows()
                If Not Me.FacturasGridView.IsGroupRow(i) Then
                    lstIndexSelected.Add(i)
                End If
            Next
            If lstIndexSelected.Count <= 0 Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show("No se ha seleccionado ningún comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Rejection works on one comprobante at a time; two selected data rows stop here.
            If lstIndexSelected.Count > 1 Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show("Debe seleccionar solo un comprobante para RECHAZAR la cancelación.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim IndexSelected As Integer = lstIndexSelected(0)

            ' TipoPendiente 0 reads the issuer RFC column, any other value the receptor column;
            ' column names are upper-cased to match the grid fields, e.g. "RFCEMISOR".
            Dim strRFC As String = CStr(Me.FacturasGridView.GetRowCellValue(IndexSelected, If(Me.TipoPendiente = 0, "RFCEmisor".ToUpper, "RFCReceptor".ToUpper)))
            ' Called before the configuration and business objects below are created and queried.
            Me.ChangeConfig99ConnectionByRFC(strRFC)

            Dim FacturakConfigBAL As New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_GeneralConfigBAL
            Dim FacturakConfigurationInfo As CLS_GeneralConfigInfo = FacturakConfigBAL.LoadGeneralConfiguracion

            Dim ComprobanteBAL As New CLS_ComprobanteBAL

            Dim CFDiAuditaBAL As New CLS_FacturasCancelacion_BAL

            '' CLS_FacturasCancelacion_Info
            Dim FacturasCancelacionInfo As New CLS_FacturasCancelacion_Info
            ' The record is looked up by the selected row's NUM_DOC value.
            FacturasCancelacionInfo = CFDiAuditaBAL.GetEntityObject(Me.FacturasGridView.GetRowCellValue(lstIndexSelected(0), "NUM_DOC".ToUpper))

            ' Nothing means no record; a record with a blank issuer RFC exists but cannot be
            ' answered here, so the user is sent to the portal or told to import it.
            If FacturasCancelacionInfo Is Nothing Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show("No se encontró el comprobante.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf String.IsNullOrWhiteSpace(FacturasCancelacionInfo.RFCEmisor) Then
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()
                MessageBox.Show($"El comprobante [UUID: {FacturasCancelacionInfo.UUID}] no se encuentra en el sistema (Guardata, ValidaNet). Favor de reponder desde el portal del SAT o importe el comprobante correspondiente a uno de los sistemas mencionados e intente nuevamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Live status is queried with the issuer, receptor, total and UUID of the stored
            ' record.
            Dim cfdiStatusInfo As CLS_CfdiStatusInfo = CLS_ComprobanteBAL.GetCfdiStatus(FacturasCancelacionInfo.RFCEmisor, FacturasCancelacionInfo.RFCReceptor, FacturasCancelacionInfo.Total, FacturasCancelacionInfo.UUID)

            ' The wait form is not yet visible here, and Finally closes it anyway.
            If cfdiStatusInfo Is Nothing Then
                MessageBox.Show("No fue posible obtener un estatus.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf String.IsNullOrWhiteSpace(cfdiStatusInfo.EstatusCancelacion) OrElse Funciones.RemoveSpecialCharacters(cfdiStatusInfo.EstatusCancelacion.Trim.ToUpper.Replace(" ", "_")) <> "EN_PROCESO" Then
                With cfdiStatusInfo
                    MessageBox.Show($"El comprobante no se encuentra en proceso de cancelación, el estatus actual del comprobante es el siguiente:{vbCrLf}{vbCrLf}RfcEmisor: {.RfcEmisor}{vbCrLf}RfcReceptor: {.RfcReceptor}{vbCrLf}Total: {.Total}{vbCrLf}UUID: {.UUID}{vbCrLf}CodigoEstatus: {.CodigoEstatus}{vbCrLf}Estado: {.Estado}{vbCrLf}EsCancelable: {.EsCancelable}{vbCrLf}EstatusCancelacion: {.EstatusCancelacion}", "Estatus CFDI", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End With
                Exit Sub
            End If

            Dim Email As String = Me.FacturasGridView.GetRowCellValue(IndexSelected, "EmailEmisor".ToUpper).ToString
            ' A blank grid email falls back to the supplier email found by issuer RFC.
            If String.IsNullOrWhiteSpace(Email) Then Email = LoadSupplierEmail(FacturasCancelacionInfo.RFCEmisor)

            Dim QuestionMssg As String = $"¿RECHAZAR la cancelación del comprobante [Serie: {FacturasCancelacionInfo.FolioSerie}] [Folio: {FacturasCancelacionInfo.FolioNumber}] [Proveedor: {FacturasCancelacionInfo.RFCEmisor}]?"

            ' The dialog receives the email and question; only a Yes result continues, and its
            ' Email and Comments are read back afterwards.
            Dim RechazarCancelacionFrom As New LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Forms.CancelacionRespuestaForm With {.Email = Email, .QuestionMssg = QuestionMssg}
            If RechazarCancelacionFrom.ShowDialog = System.Windows.Forms.DialogResult.Yes Then

                ' The wait form is shown only once the user has confirmed.
                splash.ShowWaitForm()
                splash.SetWaitFormCaption("Espere un momento...")
                splash.SetWaitFormDescription("Enviando respuesta...")

                ' Asignar motivo de rechazo
                FacturasCancelacionInfo.MotivoCancelacion = RechazarCancelacionFrom.Comments.ToString.Trim

                ' The object is passed to InstanceCancelacionCFDI before any call on it.
                Dim CancelacionCFDI As New CLS_CancelacionCFDI
                InstanceCancelacionCFDI(CancelacionCFDI)

                ' Rechaza la cancelación
                CancelacionCFDI.RechazarCancelacion(FacturasCancelacionInfo.UUID, FacturasCancelacionInfo.MotivoCancelacion)

                ' An exception from RechazarCancelacion goes to the outer Catch and skips
                ' notification and reload; notification errors are instead collected here because
                ' the rejection has already been sent.
                Dim ErrorLog As String = Nothing
                Try
                    FacturasCancelacionInfo.EmailEmisor = RechazarCancelacionFrom.Email
                    If Me.CancelacionConfigInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.CancelacionConfigInfo.GeneralConfig.AdminEmail) Then
                        ' The admin address is appended with a semicolon separator, e.g. "A"
                        ' becomes "A;B".
                        FacturasCancelacionInfo.EmailEmisor &= $";{Me.CancelacionConfigInfo.GeneralConfig.AdminEmail}"
                    End If

                    ' The supplier is notified with the dialog comments after the rejection.
                    CancelacionCFDI.NotificarRespuestaAProveedor(FacturasCancelacionInfo, True, RechazarCancelacionFrom.Comments)
                Catch ex As Exception
                    ErrorLog &= ex.Message
                End Try

                ' Volver cargar la grilla
                Me.FacturasGridControl.DataSource = LoadPendientes(False)

                ' Closed before the result message so the wait form does not stay over the dialog.
                If splash.IsSplashFormVisible Then splash.CloseWaitForm()

                If String.IsNullOrWhiteSpace(ErrorLog) Then
                    MessageBox.Show("Proceso finalizado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show($"Proceso finalizado, sin embargo ocurrieron algunos errores: {ErrorLog}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            End If

        Catch ex As Exception
            If splash.IsSplashFormVisible Then splash.CloseWaitForm()
            MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If splash.IsSplashFormVisible Then splash.CloseWaitForm()
            MyBase.SetProgramMessage(String.Empty)
            Me.Cursor = Cursors.Default
            Me.bEnableEvents = True
        End Try

    End Sub

    ''' <summary>
    ''' Rows with a blank issuer RFC get a salmon gradient; rows in process whose request is 24
    ''' hours old or more get a yellow one.
    ''' </summary>
    Private Sub FacturasGridView_RowStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs) Handles FacturasGridView.RowStyle

        ' Errors are swallowed because RowStyle fires for every row on every repaint, and a
        ' message box here would repeat.
        Try

            Dim strRFC As String = Me.FacturasGridView.GetRowCellValue(e.RowHandle, "RFCEmisor".ToUpper).ToString()
            If String.IsNullOrWhiteSpace(strRFC) Then

                e.Appearance.BackColor = Color.Salmon
                e.Appearance.BackColor2 = Color.SeaShell

            End If

            ' The stored integer status is converted to the enum for comparison.
            Dim intEstatus As CLS_ComprobanteInfo.eEstatusCancelacion = CInt(Me.FacturasGridView.GetRowCellValue(e.RowHandle, "EstatusCancelacion".ToUpper))
            If intEstatus = CLS_ComprobanteInfo.eEstatusCancelacion.En_proceso_de_cancelación Then
                Dim FechaSolicitudCancelacion As Date = CDate(Me.FacturasGridView.GetRowCellValue(e.RowHandle, "FechaSolicitudCancelacion".ToUpper))
                If Not String.IsNullOrEmpty(FechaSolicitudCancelacion) Then
                    Dim ts As TimeSpan = Now.Subtract(FechaSolicitudCancelacion)
                    ' Example: a request made 25 hours ago gives a span of 25:00:00, which is at
                    ' least 24:00:00, so the row turns yellow.
                    If ts >= New TimeSpan(24, 0, 0) Then
                        e.Appearance.BackColor = Color.Yellow
                        e.Appearance.BackColor2 = Color.LightYellow
                        ' The message is written only while MENSAJE is blank, so repeated repaints
                        ' do not overwrite an existing message.
                        If String.IsNullOrWhiteSpace(Me.FacturasGridView.GetRowCellValue(e.RowHandle, "MENSAJE").ToString) Then
                            Me.FacturasGridView.SetRowCellValue(e.RowHandle, "MENSAJE", $"Ya pasaron más de 24 horas sin responder.")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            '' No mostrar error
        End Try

    End Sub

    Private Sub BuscarBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BuscarBarButtonItem.ItemClick
        ' The same button toggles the find panel on and off.
        If Me.FacturasGridView.IsFindPanelVisible Then
            Me.FacturasGridView.HideFindPanel()
        Else
            Me.FacturasGridView.ShowFindPanel()
        End If
    End Sub

    Private Sub FacturasGridView_SelectionChanged(sender As Object, e As DevExpress.Data.SelectionChangedEventArgs) Handles FacturasGridView.SelectionChanged
        ' https://www.devexpress.com/Support/Center/Question/Details/Q503442
        Try

            ' Keeps a single selection: when a row is added, every other selected row is
            ' unselected, leaving only the controller row.
            If e.Action = System.ComponentModel.CollectionChangeAction.Add Then
                For Each i As Integer In Me.FacturasGridView.GetSelectedRows()
                    If Not i = e.ControllerRow Then
                        Me.FacturasGridView.UnselectRow(i)
                    End If
                Next
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles background task responses by the StepCustom text; SHOWLOADING and HIDELOADING also
    ''' clear and set bEnableEvents, blocking the button handlers while the task runs.
    ''' </summary>
    Private Sub callback_GralCallBack(sender As Object, e As LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundResponse)

        Try

            Select Case e.Response.StepCustom
                Case "ERROR"
                    ' Mostrar mensaje
                    MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Case "CANCEL"
                    MessageBox.Show("Proceso cancelado por el usuario.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "SHOWLOADING"
                    Me.bEnableEvents = False
                    ' Progress is reset to zero before the splash appears so a previous run's
                    ' value is not shown.
                    LoadingSplash.SetProgressValue(0)
                    LoadingSplash.Show("Espere un momento", "procesando...")
                Case "HIDELOADING"
                    LoadingSplash.Hide()
                    Me.bEnableEvents = True
                Case "PROGRESS"
                    LoadingSplash.SetCaption(e.Response.MssgGral)
                    LoadingSplash.SetDescription(e.Response.MssgDet)
                    LoadingSplash.SetProgressValue(e.Response.IntValue)
                Case "SETROWMESSAGE"
                    ' Actualizar el estatus de la fila
                    Dim CurrentRow As DataRow = TryCast(e.Response.Obj, DataRow)
                    If CurrentRow IsNot Nothing Then
                        CurrentRow("MENSAJE") = e.Response.StrValue
                    End If
                Case "UPDATEROW"
                    ' Actualizar el estatus de la fila
                    Dim CurrentRow As DataRow = TryCast(e.Response.Obj, DataRow)
                    If CurrentRow IsNot Nothing Then
                        ' IntValue is stored both as the numeric status and, through
                        ' GetEstatusCancelacion, as the ESTATUS text.
                        CurrentRow("EstatusCancelacion".ToUpper) = e.Response.IntValue
                        CurrentRow("MENSAJE") = e.Response.StrValue
                        CurrentRow("ESTATUS") = CLS_CancelacionCFDI.GetEstatusCancelacion(e.Response.IntValue)
                    End If
                Case "FINISHED"
                    ' Mensaje de finalizado
                    MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select

        Catch ex As Exception
            MessageBox.Show($"callback_GralCallBack: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' Evento encargado de exportar el grid a formato Excel.
    ''' </summary>
    ''' <param name="sender">Objeto que genera el evento.</param>
    ''' <param name="e">Argumentos del evento.</param>
    Private Sub ExportarExcelBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportarExcelBarButtonItem.ItemClick

        ' Por si el usuario le da muchas veces al botón
        If Not Me.bEnableEvents Then Exit Sub
        ' Uses the same guard as rejection, cleared in Finally.
        Me.bEnableEvents = False

        Me.Cursor = Cursors.WaitCursor
        Try
            ' Export runs only when the grid has a data source; otherwise the click does nothing.
            If Me.FacturasGridControl IsNot Nothing AndAlso Me.FacturasGridControl.DataSource IsNot Nothing Then
                CLS_Excel.ExportAndOpenExcelFile(Me.FacturasGridControl)
            End If

        Catch ex As Exception
            MessageBox.Show($"ExportarExcelBarButtonItem_ItemClick: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
            Me.bEnableEvents = True
        End Try

    End Sub

    Private Sub PendingCancellationsForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            Dim xtraGridControl As New CLS_xtraGridControl
            ' The layout is saved under the form name and TipoPendiente, so each pending type
            ' keeps its own column layout; errors are ignored so closing is never blocked.
            xtraGridControl.SaveDevexpressLayout(Me.Name, CStr(Me.TipoPendiente), Me.FacturasGridView)
        Catch ex As Exception
            ' No mostrar error
        End Try

    End Sub

    Private Sub PendingCancellationsForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Entries queued in ProjectandUUIDs are processed once when the form appears, and the
        ' table is then refreshed.
        If ProjectandUUIDs.Count > 0 Then
            ' Each project and UUID pair is sent only when the configured data source matches this
            ' value, compared upper-cased.
            If CancelacionConfigInfo.GeneralConfig.DataSource.ToUpper = "AUDITANET" Then

                For Each item As KeyValuePair(Of String, String) In Me.ProjectandUUIDs
                    EnviarUUIDAuditaNEt(item.Key, item.Value)
                Next

            End If
            ' Cleared whatever the data source, so the same entries are not processed again.
            Me.ProjectandUUIDs.Clear()

            ' ContAuto is set to 1 before ActualizarTabla runs.
            Me.ContAuto = 1
            Me.ActualizarTabla()
        End If


    End Sub

    ''' <summary>
    ''' Each finished page moves the CLS_SATProcess.CurrentStep machine forward one step: 1 opens
    ''' the pending cancellations page, 2 scrapes it and logs out, 10 saves the scraped data and may
    ''' close the form.
    ''' </summary>
    Private Sub SATWebBrowser_DocumentCompleted2(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles SatBrowserHide.DocumentCompleted

        Try
            If SatBrowserHide.Document Is Nothing Then
                Exit Sub
            End If

            ' These login pages mean the session dropped, except in step 10, where step 2's logout
            ' navigation leads to them.
            If SatBrowserHide.Url.ToString.Contains("https://cfdiau.sat.gob.mx/nidp/lofc.jsp") Or SatBrowserHide.Url.ToString.Contains("https://cfdiau.sat.gob.mx/nidp/wsfed/ep?id=SATUPCFDiCon") Then

                If CLS_SATProcess.CurrentStep = CLS_SATProcess.SATStep._10 Then
                    ' Si estamos en el Step 10, continuamos el ciclo, ya que estamos consultando los CDFIs una tras otro
                Else
                    ' De lo contrario ocurrió un error
                    Throw New Exception("La sesión con el SAT expiró, el SAT no respondió.")
                End If

            End If

            Select Case CLS_SATProcess.CurrentStep

                Case CLS_SATProcess.SATStep._1 ' Ir a la página de login
                    ' Step 1 acts only once the portal root has loaded; it opens the query page,
                    ' moves to step 2 and shows the form-level wait form.
                    If CLS_SATProcess.CurrentLink = "https://portalcfdi.facturaelectronica.sat.gob.mx/" Then
                        Me.SatBrowserHide.Navigate("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaCancelacion.aspx")
                        CLS_SATProcess.CurrentStep = CLS_SATProcess.SATStep._2
                        If Not Me.splash.IsSplashFormVisible Then Me.splash.ShowWaitForm()
                        LOG("consulta las cancelaciones pendientes")
                    End If

                Case CLS_SATProcess.SATStep._2 ' Iniciar sesion 

                    Dim SATProcess As New CancelaNET.Classes.CLS_SATProcess

                    LOG("antes de obtener las cancelaciones pendientes")

                    '' Obtener las cancelaciones pendientes
                    Me.dtCancelacionesPendientes = SATProcess.GetCancelacionesPendientes(Me.SatBrowserHide, Me.SATProgress)

                    ' Cerrar sesión
                    Me.SatBrowserHide.Navigate("https://portalcfdi.facturaelectronica.sat.gob.mx/logout.aspx?salir=y")

                    LOG("DESPUES de obtener las cancelaciones pendientes")

                    ' Ir al siguiente paso
                    CLS_SATProcess.CurrentStep = CLS_SATProcess.SATStep._10

                Case CLS_SATProcess.SATStep._10

                    Dim ComprobantesACancelar_BAL As New LORVAVEX.MINETRA.Satelites.CancelaNET.BusinessLayer.CLS_ComprobantesACancelar_BAL

                    LOG("antes de actualizar la informacion")

                    '' Actualizar la información
                    ComprobantesACancelar_BAL.ActualizaCancelacionesPendientes(Me.dtCancelacionesPendientes)

                    LOG("despues de actualizar la informacion")

                    ' The form closes itself in automatic mode or when isWSC is set; otherwise it
                    ' stays open.
                    If Me.ProcessAuto Then
                        Me.Close()
                    Else
                        If Me.isWSC Then
                            LOG("antes de cerrar")
                            Me.Close()
                        End If
                    End If

                    If Me.splash.IsSplashFormVisible Then Me.splash.CloseWaitForm()

            End Select

        Catch ex As Exception
            ' In automatic mode the error is logged through BitProcessAutomatic and the form
            ' closes; interactively the step becomes _6, which no case here handles, so later page
            ' loads do nothing in this handler.
            If Me.ProcessAuto Then
                BitProcessAutomatic("Ocurrio un error: " & " SATWebBrowser_DocumentCompleted2:" & ex.Message)
                Me.Close()
            Else
                CLS_SATProcess.CurrentStep = CLS_SATProcess.SATStep._6
                MessageBox.Show($"SATWebBrowser_DocumentCompleted2: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally

            ' Runs on every path, so the form-level wait form never stays open after a step.
            If Me.splash.IsSplashFormVisible Then Me.splash.CloseWaitForm()

        End Try

    End Sub

End Class
