' Runs the screen that searches SAT-issued invoices into a grid with check-box row selection, and
' lets the user view, print or download the XML of the selected rows. It also maps a CFDI status
' into a master record and stores cancellation requests. The Load handler creates the selector,
' business-layer objects, field-name sets and report names that every later handler reads, so it
' has to run first. Search packs those objects into a LoadCfdisState and hands its loader to
' CallBack on a new thread. Most handlers use bEnableEvents as a re-entry guard and restore it in
' Finally.
Imports System.Xml
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Data
Imports LORVAVEX.MINETRA.Data.Security
Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects.Complementos.Pagos
Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.eFacturasWinForms
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.MINETRA.WinForms
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.MINETRA.WinForms.eBook
Imports LORVAVEX.MINETRA.WinForms.Forms
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.Controls
Imports LORVAVEX.PROCNASA.EntityObjects
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Partial Public Class CancelacionCfdiForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

#Region " Methods "

    ''' <summary>
    ''' Cleans each status string by trimming it, turning spaces into underscores, uppercasing it
    ''' and passing it through RemoveSpecialCharacters, so " En proceso " reaches that call as
    ''' "EN_PROCESO". Returns False only when EsCancelable cleans to NO_CANCELABLE, and then also
    ''' clears Cancelado. Otherwise it returns True, even when no field was changed.
    ''' </summary>
    Private Function setgMaestraInfoEstatusCancelacion(ByRef gMaestraInfo As CLS_gMaestraInfo, cfdiStatusInfo As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo, pSECFDI As CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI) As Boolean

        ' When EsCancelable is null or empty, the record is left untouched and True is returned,
        ' even if Estatus says cancelled.
        If Not String.IsNullOrEmpty(cfdiStatusInfo.EsCancelable) Then
            Dim estatusCancelableValueName As String = PROCNASA.Funciones.RemoveSpecialCharacters(cfdiStatusInfo.EsCancelable.Trim.Replace(" ", "_").ToUpper())
            If estatusCancelableValueName = "NO_CANCELABLE" Then
                gMaestraInfo.Cancelado = False
                Return False
            End If

            Dim valueName As String

            ' EstatusCancelacion takes precedence. Estatus is read only when EstatusCancelacion is
            ' empty.
            If Not String.IsNullOrEmpty(cfdiStatusInfo.EstatusCancelacion) Then

                valueName = PROCNASA.Funciones.RemoveSpecialCharacters(cfdiStatusInfo.EstatusCancelacion.Trim.Replace(" ", "_").ToUpper())

                Select Case valueName

                    ' These four values count as a finished cancellation, so the SAT status date
                    ' becomes the cancellation date.
                    Case "CANCELADO", "CANCELADO_SIN_ACEPTACION", "CANCELADO_CON_ACEPTACION", "PLAZO_VENCIDO"
                        gMaestraInfo.FechaCancelacion = cfdiStatusInfo.Fecha
                        gMaestraInfo.Cancelado = True
                    ' A cancellation still in progress does not mark the record cancelled, and
                    ' FechaCancelacion keeps its previous value.
                    Case "EN_PROCESO"
                        gMaestraInfo.Cancelado = False
                    ' Every rejection spelling leaves the invoice active.
                    Case "RECHAZO", "RECHAZADO", "RECHAZO_CANCELACION", "RECHAZO_DE_CANCELACION", "SOLICITUD_RECHAZADA"
                        gMaestraInfo.Cancelado = False
                    ' An unrecognised value leaves Cancelado and FechaCancelacion exactly as they
                    ' were.
                    Case Else
                        'Futuras elaboraciones distintas o dudosas de validar
                End Select

            ElseIf cfdiStatusInfo.Estatus.ToUpper.Trim = "CANCELADO" Then
                gMaestraInfo.FechaCancelacion = cfdiStatusInfo.Fecha
                gMaestraInfo.Cancelado = True
            ElseIf cfdiStatusInfo.Estatus.ToUpper.Trim = "VIGENTE" Then
                gMaestraInfo.Cancelado = False
            End If
        End If

        ' True means only that the invoice was not reported as non-cancellable.
        Return True

    End Function


    ''' <summary>
    ''' Loads the cancellation record for the UUID, or creates a new one if none exists. It
    ''' overwrites the header fields from gMaestraInfo and the arguments, appends one detail entry
    ''' and saves the record. Calling it again for the same UUID refreshes the header and adds
    ''' another detail to whatever Details the loaded record carries.
    ''' </summary>
    Private Sub RegistrarCancelacionPendiente(gMaestraInfo As CLS_gMaestraInfo, eEstatusCancelacion As CLS_ComprobanteInfo.eEstatusCancelacion, ePSECFDI As CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI, EmailEmisor As String, EmailReceptor As String, TipoComprobante As String, cfdiStatusInfo As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo, serieInfo As Facturak.EntityObjects.CLS_SerieInfo, folio As Int64, motivoCancelacionSAT As String, UUIDSustitucionSAT As String, folioCancelacionInterna As String, motivoCancelacionInterna As String)

        Try


            Dim m_CancelacionBAL As New CLS_FacturasCancelacion_BAL
            Dim m_CancelacionInfo As CLS_FacturasCancelacion_Info = m_CancelacionBAL.GetCancelacionInfo(gMaestraInfo.uuid)
            If m_CancelacionInfo Is Nothing Then
                m_CancelacionInfo = New CLS_FacturasCancelacion_Info
            End If

            ' Only Cancelada maps to the Cancelada type. Any other status value is stored as
            ' Aceptada.
            If eEstatusCancelacion = CLS_ComprobanteInfo.eEstatusCancelacion.Cancelada Then
                m_CancelacionInfo.Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.Cancelada
            Else
                'Será con Aceptación
                m_CancelacionInfo.Tipo = CLS_FacturasCancelacion_Info.eTipoCancelacion.Aceptada
            End If
            m_CancelacionInfo.RFCEmisor = gMaestraInfo.RFCEmisor
            m_CancelacionInfo.RFCReceptor = gMaestraInfo.RFCReceptor
            m_CancelacionInfo.EmisorRazonSocial = gMaestraInfo.RazonSocialEmisor
            m_CancelacionInfo.ReceptorRazonSocial = gMaestraInfo.RazonSocialReceptor
            m_CancelacionInfo.EmailEmisor = EmailEmisor
            m_CancelacionInfo.EmailReceptor = EmailReceptor
            m_CancelacionInfo.UUID = gMaestraInfo.uuid
            m_CancelacionInfo.FolioNumber = gMaestraInfo.Folio
            m_CancelacionInfo.FolioSerie = gMaestraInfo.Serie
            m_CancelacionInfo.Total = gMaestraInfo.Total
            m_CancelacionInfo.TipoComprobante = TipoComprobante
            m_CancelacionInfo.FechaEmision = gMaestraInfo.FechaFacturacion
            ' This comparison is case-sensitive, so only the exact text "Cancelado" copies the
            ' date. A status of "CANCELADO" leaves FechaCancelacion unset.
            If cfdiStatusInfo.Estatus = "Cancelado" Then
                m_CancelacionInfo.FechaCancelacion = cfdiStatusInfo.Fecha
            End If
            ' The request time is reset on every call, including for an existing record. The
            ' detail below copies it, so header and detail share one timestamp.
            m_CancelacionInfo.FechaSolicitud = Date.Now
            m_CancelacionInfo.EstatusCancelacion = eEstatusCancelacion
            ' The four link ids are zeroed on every save, including when an existing record was
            ' loaded.
            m_CancelacionInfo.ComprobanteBookId = 0
            m_CancelacionInfo.ComprobanteId = 0
            m_CancelacionInfo.OperacionBookId = 0
            m_CancelacionInfo.OperacionId = 0

            m_CancelacionInfo.MotivoCancelacionSAT = motivoCancelacionSAT
            m_CancelacionInfo.UUIDSustitucionSAT = UUIDSustitucionSAT
            m_CancelacionInfo.FolioCancelacionERP = folioCancelacionInterna
            m_CancelacionInfo.MotivoCancelacionERP = motivoCancelacionInterna

            Dim detalleInfo As CLS_FacturasCancelacion_Info.DetailsInfo = New CLS_FacturasCancelacion_Info.DetailsInfo
            With detalleInfo
                .FechaConsulta_ = m_CancelacionInfo.FechaSolicitud
                .Usuario_ = PROCNASA.GLOBAL.gUsuario.Login
                .UUID_ = m_CancelacionInfo.UUID
                ' Serie and folio come from the arguments, not from gMaestraInfo, so the detail
                ' can differ from the header's FolioSerie and FolioNumber.
                .FolioSerie_ = serieInfo.Serie
                .FolioNumber_ = folio.ToString
                ' The provider enum is stored as its integer value.
                .PSECFDI_ = CInt(ePSECFDI)
            End With
            If m_CancelacionInfo.Details Is Nothing Then
                m_CancelacionInfo.Details = New List(Of CLS_FacturasCancelacion_Info.DetailsInfo)
            End If
            m_CancelacionInfo.Details.Add(detalleInfo)
            m_CancelacionBAL.Save(m_CancelacionInfo)
        Catch ex As Exception
            ' The rethrown exception keeps only the inner message, prefixed with the method name.
            ' The original type and stack trace are lost.
            Throw New Exception(String.Format("RegistrarCancelacionPendiente: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line of the form "yyyy-MM-dd HH:mm:ss &gt;&gt;&gt; text" to
    ''' Logs/year/month/day/&lt;nombreArchivo&gt;.txt under the current directory. Month and day are
    ''' not zero-padded, so the fifth day of March goes into folders "3" and "5", not "03" and "05".
    ''' </summary>
    Public Shared Sub Logs(nombreArchivo As String, descripcion As String)

        Try

            Dim directory As String = String.Format("{0}/{1}/{2}/{3}/{4}", Environment.CurrentDirectory, "Logs", DateTime.Now.Year.ToString, DateTime.Now.Month.ToString, DateTime.Now.Day.ToString)
            ' CreateDirectory also builds any missing parent folders, so one call creates the
            ' whole year/month/day chain.
            If Not IO.Directory.Exists(directory) Then
                IO.Directory.CreateDirectory(directory)
            End If
            Dim archivoLog As String = String.Format("{0}/{1}.txt", directory, nombreArchivo)
            Dim log As String = String.Format("{0} >>> {1}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), descripcion)

            ' Append mode creates the file if it is missing and otherwise adds to its end. Using
            ' closes the file even if the write fails.
            Using sw As IO.StreamWriter = New IO.StreamWriter(archivoLog, True)
                sw.WriteLine(log)
            End Using
        Catch ex As Exception
            Throw New Exception(String.Format("Logs: {0}", ex.Message))
        End Try

    End Sub
#End Region

#Region " Event "

    ''' <summary>
    ''' Formats only the Total, Subtotal and Iva columns as en-US currency with two decimals.
    ''' CurrencyNegativePattern 14 puts negatives in parentheses with a space after the symbol, so
    ''' -1234.5 shows as "($ 1,234.50)".
    ''' </summary>
    Private Sub ImportGrid1View_CustomColumnDisplayText(sender As Object, e As DevExpress.XtraGrid.Views.Base.CustomColumnDisplayTextEventArgs)
        Dim us As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        Dim NPus As NumberFormatInfo = DirectCast(us.NumberFormat.Clone(), NumberFormatInfo)
        NPus.CurrencyNegativePattern = 14
        Dim formato As String = String.Format(NPus, "{0:c2}", e.Value)

        If e.Column.FieldName = "Total" OrElse e.Column.FieldName = "Subtotal" OrElse e.Column.FieldName = "Iva" Then
            e.DisplayText = formato
        End If
    End Sub

    ''' <summary>
    ''' Saves the main grid's layout under the form name with key "1". An error is shown in a
    ''' message box, but closing is not cancelled.
    ''' </summary>
    Private Sub CancelacionCfdiForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Try
                Me.Cursor = Cursors.WaitCursor
                SetProgramMessage("Guardando el layout del grid principal...")
                Dim xtraGridControl As New CLS_xtraGridControl
                xtraGridControl.SaveDevexpressLayout(Me.Name, 1.ToString, Me.ImportGrid1View)
            Catch eX As Exception

                MessageBox.Show(eX.Message + Environment.NewLine + eX.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
                Me.SetProgramMessage("")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared state that later handlers depend on. Because the bEnableEvents guard is
    ''' off meanwhile, other handlers ignore events raised during loading.
    ''' </summary>
    Private Sub CancelacionCfdiForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Try
                SetProgramMessage("Cargando información")
                ' The View, Print and Download handlers all read the user's selection from this
                ' check-box selector on ImportGrid1View.
                TempGridCheckMarkSelection = New GridCheckBoxRowSelector(ImportGrid1View)
                FormNameBarStaticItem.Caption = Me.Name
                loadActualDate()
                ActDesButton()
                LoadUserPermissions()

                'Task.. Cargar BD Info
                CallBack = New CLS_BackgroundCallBack()
                ' EventCallBackGral is attached to the callback that Search later uses to run the
                ' background load.
                AddHandler CallBack.GralCallBack, AddressOf EventCallBackGral
                LoadingSplash = New CTRL_LoadingSplash(Me)

                Me.Text = "Facturas Emitidas con sus Documentos Relacionados - Clientes [SAT]"
                FieldsComprobante = New CLS_gComprobanteSATFieldNames
                FieldsMaestra = New CLS_gMaestraSATFieldNames
                FieldsPago = New CLS_PagoSATFieldsName()
                FieldsDocto = New CLS_DoctoRelacionadoSATFieldsName()

                m_gMaestraBAL = New AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL
                m_gmaestraGuardataBAL = New CLS_gMaestraBAL
                gMaestraSAT_BAL = New Cancelaciones.Core.BusinessLayer.CLS_gMaestraSAT_BAL
                PagosBAL = New CLS_ComplementosPagosSATBAL

                Dim m_GeneralConfig_BAL = New AuditaNET.Core.BusinessLayer.CLS_GeneralConfig_BAL()
                Dim generalConfigInfo As AuditaNET.Core.EntityObjects.CLS_GeneralConfig_Info = m_GeneralConfig_BAL.GetGeneralConfigInfo()
                ' The download handler uses this format to build each saved XML file name.
                OutputNameFormat = generalConfigInfo.FormatOutputName

                ReportNameComprobante = "GetComprobantesSAT"
                ReportNameRecibo = "GetRecibosSAT"
                ReportNameGenericPayments = "AuditaNET_GetGenericPayments"
                ' The generic-payments report is looked up once here and then handed to every
                ' search through loadState.
                ReportInfo = ReportBal.GetReport(ReportNameGenericPayments)

            Catch eX As Exception
                MessageBox.Show(eX.Message + Environment.NewLine + eX.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Me.bEnableEvents = True
                Me.SetProgramMessage("")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Validates the inputs, clears the detail grid and starts the load. Validation failures are
    ''' raised as exceptions so the catch shows them. This handler never clears bEnableEvents, so
    ''' the form stays usable while the thread runs.
    ''' </summary>
    Private Sub SearchSimpleButton_Click(sender As Object, e As EventArgs) Handles SearchSimpleButton.Click
        If Me.bEnableEvents Then
            Try
                Dim loadState As New LoadCfdisState()
                loadState.Owner = Me
                If String.IsNullOrEmpty(OrigenlabelControl.Text) Then
                    ' An empty origin label is treated as a missing permission. When filled, its
                    ' text becomes the load filter.
                    Throw New Exception("Para poder visualizar los datos, debe tener el permiso en AuditaNET: " & Environment.NewLine & "-Clientes")
                End If
                ' Years up to 2010 are rejected. An empty spin edit converts to 0, so it is
                ' rejected too.
                If (Convert.ToInt32(AnioSpinEdit.EditValue) < 2011) Then
                    Throw New Exception("Debe establecer un año superior al 2010")
                End If
                If (String.IsNullOrEmpty(MonthComboBoxEdit.SelectedItem.ToString())) Then
                    Throw New Exception("Debe establecer un mes")
                End If
                ImportGrid2Control1.DataSource = Nothing
                ImportGrid2Control1.RefreshDataSource()
                ImportGrid1View.BestFitColumns()

                loadState.Year = Convert.ToInt32(AnioSpinEdit.EditValue)
                loadState.Period = MonthComboBoxEdit.SelectedItem.ToString()
                ' PageIndex is the 1-based position of the month, so the first item in the list
                ' gives 1.
                loadState.PageIndex = MonthComboBoxEdit.SelectedIndex + 1
                loadState.Filter = OrigenlabelControl.Text
                loadState.IsActive = True
                loadState.MaestraFields = FieldsMaestra
                loadState.PagoFields = FieldsPago
                loadState.DoctoRelacionadoFields = FieldsDocto
                loadState.ComprobanteFields = FieldsComprobante
                loadState.ReportInfo2 = ReportInfo
                loadState.ReportBal2 = ReportBal
                loadState.MaestraBal = m_gMaestraBAL
                loadState.ComplementosBal = PagosBAL
                loadState.Caption = ReportNameGenericPayments

                ' loadState carries every input the loader needs, including Owner, and the thread
                ' starts through CallBack instead of blocking the click.
                CallBack.RunMethod(New Threading.Thread(AddressOf loadState.InvokeLoadCfdis))
            Catch eX As Exception
                MessageBox.Show(String.Format("SearchSimpleButton_Click {0}", eX.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows only the first selected row's XML in a modal viewer, even when several rows are
    ''' checked.
    ''' </summary>
    Private Sub VerXMLBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles VerXMLBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                If (TempGridCheckMarkSelection IsNot Nothing AndAlso TempGridCheckMarkSelection.SelectedCount > 0) Then
                    Dim gmaestraSinXMLinfo As CLS_gMaestraInfo = GetMaestraFromGrid(Me.TempGridCheckMarkSelection.GetSelectedRow(0))

                    ' The SAT master store is tried first. The Guardata store is tried only when
                    ' that returns blank.
                    gmaestraSinXMLinfo.XML = m_gMaestraBAL.GetGenericXML(gmaestraSinXMLinfo.uuid)
                    If String.IsNullOrWhiteSpace(gmaestraSinXMLinfo.XML) Then
                        gmaestraSinXMLinfo.XML = m_gmaestraGuardataBAL.GetGenericXML(gmaestraSinXMLinfo.uuid)
                    End If

                    ' Blank or whitespace-only XML is reported as missing instead of opening an
                    ' empty viewer.
                    If ((String.IsNullOrEmpty(gmaestraSinXMLinfo.XML)) OrElse String.Compare(gmaestraSinXMLinfo.XML.Trim, String.Empty, True) = 0) Then
                        Throw New Exception("El registro seleccionado no contiene el XML. Algunas ocaciones el SAT no regresa el XML verique el UUID seleccionado en el portal de contribuyente del SAT.")
                    End If

                    ' The viewer receives the XML wrapped in a CLS_ComprobanteInfo through its
                    ' CFDXML property.
                    Dim frm As New ComprobanteXmlForm(New Satelites.Facturak.CLS_ComprobanteInfo With {.CFDXML = gmaestraSinXMLinfo.XML})
                    frm.StartPosition = FormStartPosition.CenterParent
                    frm.ShowDialog()
                Else
                    MessageBox.Show("Favor de seleccionar un xml para visualizar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch eX As Exception
                MessageBox.Show(eX.Message + Environment.NewLine + eX.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
                ' The selection is cleared in every case, including after an error or when nothing
                ' was selected.
                Me.TempGridCheckMarkSelection.ClearSelection()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fills the dynamic tax columns named in columnasNuevas from dtFacturasImpuestos. For row ID
    ''' 25 and column "IVA" the filter is "ID= 25 AND IMP='IVA'". The first match's IMPORTE becomes
    ''' the cell value, and with no match the cell stays empty. Only reads are handled.
    ''' </summary>
    Private Sub ImportGrid1View_CustomUnboundColumnData(sender As Object, e As CustomColumnDataEventArgs)
        If Me.columnasNuevas.Contains(e.Column.FieldName) Then
            If e.IsGetData Then
                Dim gmaestraSinXMLinfo As CLS_gMaestraInfo = CType(e.Row, CLS_gMaestraInfo)
                If gmaestraSinXMLinfo IsNot Nothing Then
                    Dim resultados() As DataRow = Me.dtFacturasImpuestos.Select("ID= " & gmaestraSinXMLinfo.ID & " AND IMP='" & e.Column.FieldName.Trim & "'")
                    If resultados.Count > 0 Then
                        e.Value = Convert.ToDecimal(resultados(0).Item("IMPORTE").ToString())
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints one report for all selected rows while a temporary QR code exists for the first
    ''' selected row. The code is inserted before printing and deleted afterwards.
    ''' </summary>
    Private Sub VerPrintFormatBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles VerPrintFormatBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                If (TempGridCheckMarkSelection IsNot Nothing AndAlso TempGridCheckMarkSelection.SelectedCount > 0) Then
                    Dim gmaestraSinXMLinfo As CLS_gMaestraInfo = GetMaestraFromGrid(Me.TempGridCheckMarkSelection.GetSelectedRow(0))
                    Dim reportBal = New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL()

                    Dim reportInfo As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = reportBal.GetReport(ReportNameComprobante)

                    ' A missing report stops the handler before any QR code is inserted.
                    If reportInfo Is Nothing Then
                        Throw New Exception("No se ha encontrado el reporte.")
                    End If

                    Dim listOfParameters As New ArrayList()

                    Dim facturasValue As String = String.Empty

                    ' Joins the IDs of every selected row into one comma-separated parameter, so
                    ' rows 7, 12 and 30 give "7,12,30".
                    For rowCounter = 0 To TempGridCheckMarkSelection.SelectedCount - 1
                        gmaestraSinXMLinfo = GetMaestraFromGrid(TempGridCheckMarkSelection.GetSelectedRow(rowCounter))
                        If String.IsNullOrEmpty(facturasValue) Then
                            facturasValue = gmaestraSinXMLinfo.ID.ToString()
                        Else
                            facturasValue = String.Format("{0},{1}", facturasValue, gmaestraSinXMLinfo.ID)
                        End If
                    Next
                    listOfParameters.Add(facturasValue)

                    Dim reportFactura As New CLS_Report()
                    reportFactura.connectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                    'QR Insert
                    Dim serviceQRBAL As New CLS_QRCodeBAL
                    ' The loop left the last selected row in the variable, so the first row is
                    ' read again for the QR code.
                    gmaestraSinXMLinfo = GetMaestraFromGrid(TempGridCheckMarkSelection.GetSelectedRow(0))
                    ' The same type id 99 is used for both insert and delete, so the delete
                    ' removes exactly the temporary entry.
                    Dim tmpQR_gComprobanteTypeId As Integer = 99

                    Dim gComprobanteBaL As CLS_gComprobanteBAL = New AuditaNET.Core.BusinessLayer.CLS_gComproanteSAT_BAL

                    Dim gcomprobanteInfo = CType(gComprobanteBaL.GetEntityObject(gmaestraSinXMLinfo.ID), CLS_gComprobanteInfo)
                    ' Without a matching comprobante no QR code is inserted, although the delete
                    ' below still runs.
                    If gcomprobanteInfo IsNot Nothing Then
                        serviceQRBAL.BuildAndInsertQRCode(tmpQR_gComprobanteTypeId, gmaestraSinXMLinfo.ID, gmaestraSinXMLinfo.Total, gmaestraSinXMLinfo.TipoDeCambio, gmaestraSinXMLinfo.VersionCFDI, gcomprobanteInfo.SelloCFD, gmaestraSinXMLinfo.RFCEmisor, gmaestraSinXMLinfo.RFCReceptor, gmaestraSinXMLinfo.uuid, 2)
                    End If


                    ' Finally makes sure the temporary QR code is deleted even when the report
                    ' fails.
                    Try
                        reportFactura.PerformReport(reportInfo.Id, listOfParameters, 0)
                    Finally
                        serviceQRBAL.DeleteQRCode(tmpQR_gComprobanteTypeId, gmaestraSinXMLinfo.ID)
                    End Try

                    ' The selection is cleared only after a successful print. On an error the
                    ' checked rows stay checked.
                    TempGridCheckMarkSelection.ClearSelection()
                End If
            Catch eX As Exception
                MessageBox.Show(eX.Message + Environment.NewLine + eX.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves the XML of every selected row into one folder the user picks. A failing row does not
    ''' stop the others, and only the last failure's message is shown after the loop.
    ''' </summary>
    Private Sub DownloadXMLBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles DownloadXMLBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim xmlXMlError As String = ""
                Dim bal = New AuditaNET.Core.BusinessLayer.CLS_gMaestraSAT_BAL
                If (TempGridCheckMarkSelection IsNot Nothing AndAlso TempGridCheckMarkSelection.SelectedCount > 0) Then
                    Dim downloadPath As String = ""
                    Dim myDialog As New SaveFileDialog
                    ' The dialog is used only to choose a folder. The typed file name is discarded
                    ' and only its directory is kept.
                    myDialog.FileName = "Save Here"
                    If myDialog.ShowDialog() = DialogResult.OK Then
                        downloadPath = IO.Path.GetDirectoryName(myDialog.FileName)
                    End If

                    ' Cancelling the dialog leaves the path empty, so nothing is written and no
                    ' message appears.
                    If Not String.IsNullOrEmpty(downloadPath) Then
                        For i = 0 To TempGridCheckMarkSelection.SelectedCount - 1
                            Dim gMaestraGuardataInfo As CLS_gMaestraInfo = GetMaestraFromGrid(TempGridCheckMarkSelection.GetSelectedRow(i))

                            If gMaestraGuardataInfo IsNot Nothing Then
                                Try
                                    ' Same lookup order as the viewer: SAT master store first,
                                    ' then Guardata.
                                    gMaestraGuardataInfo.XML = m_gMaestraBAL.GetGenericXML(gMaestraGuardataInfo.uuid)
                                    If (String.IsNullOrWhiteSpace(gMaestraGuardataInfo.XML)) Then
                                        gMaestraGuardataInfo.XML = m_gmaestraGuardataBAL.GetGenericXML(gMaestraGuardataInfo.uuid)
                                    End If

                                    Dim xmlVariableCreation As String
                                    ' If both stores return Nothing, Trim throws here, and that
                                    ' row is reported through the per-row catch.
                                    xmlVariableCreation = gMaestraGuardataInfo.XML.Trim
                                    ' Removes whitespace that lies only between a closing and an
                                    ' opening bracket, so "<a>" followed by a newline and "<b>"
                                    ' becomes "<a><b>". Text inside elements is left unchanged.
                                    xmlVariableCreation = Regex.Replace(xmlVariableCreation, ">\s+<", "><")

                                    ' The name comes from GetMaestraOutputFileName with
                                    ' OutputNameFormat. StreamWriter overwrites an existing file
                                    ' of the same name.
                                    Dim sw As New System.IO.StreamWriter(IO.Path.Combine(downloadPath, String.Format("{0}.xml", m_gMaestraBAL.GetMaestraOutputFileName(gMaestraGuardataInfo, OutputNameFormat))))
                                    sw.Write(xmlVariableCreation)
                                    sw.Close()

                                    ' Each successful save is logged to the SAT bitácora as
                                    ' "serie-folio.xml" with the row's origin.
                                    AuditaNET.Core.BusinessLayer.CLS_Bitacora_BAL.pushBitacoraSAT("Descargas de XML", String.Format("{0}-{1}.xml", gMaestraGuardataInfo.Serie, gMaestraGuardataInfo.Folio), "", 0, "Descarga OK", gMaestraGuardataInfo.Origen, "")
                                Catch eX As Exception
                                    ' Each failure overwrites this message, so only the last
                                    ' failing UUID is reported.
                                    xmlXMlError = $"La factura con UUID [{gMaestraGuardataInfo.uuid}] no contiene XML. Algunas veces el SAT no devuelve el XML de las facturas. Favor de revisar en el portal de contribuyente del SAT. {eX.Message}"
                                End Try
                            End If
                        Next
                        If Not String.IsNullOrEmpty(xmlXMlError) Then
                            ' The error is raised only after all rows are processed, so files
                            ' already written stay on disk and the success message is skipped.
                            Throw New Exception(xmlXMlError)
                        End If
                        MessageBox.Show("Archivos descargados correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            Catch eX As Exception
                MessageBox.Show(eX.Message)
            Finally
                ' Unlike the viewer, this handler never clears the selection.
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

#End Region

End Class
