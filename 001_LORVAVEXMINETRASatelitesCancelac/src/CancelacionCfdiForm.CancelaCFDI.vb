' Lists a month's CFDI invoices in a DevExpress master-detail grid and cancels a selected one
' through the configured PAC. LoadCFDIs never touches controls. It reports each step as a
' CLS_BackgroundResponseInfo through CallBack, and EventCallBackGral acts on its StepCustom code:
' it fills the grid, shows or hides the splash, shows messages and toggles the shared
' bEnableEvents flag. A grid row becomes a CLS_gMaestraInfo through GetMaestraFromGrid, which
' CancelaCFDI then sends to the PAC inside one SQL transaction that it commits or rolls back
' itself. ActDesButton disables the file and print buttons when the general configuration names an
' import source.
Imports System.Net.Mail
Imports CFDLib
Imports CFDLib.Bussines
Imports CancelaNETCore.v4.BusinessLayer
Imports CancelaNETCore.v4.EntityObjects
Imports CancelacionesCore.v1.BusinessLayer
Imports CancelacionesCore.v1.EntityObjects
Imports MinetraCore.v5.BusinessLogic.Procnasa
Imports MinetraPresentation.v5.Controls.DataGridControl.HandlerCheckMarkSelection
Imports eFacturasCore.v4.EntityObjects
Imports Guardata.v4.BusinessLayer
Imports Guardata.v4.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.Print.ReportesFabrica
Imports LORVAVEX.MINETRA.Satelites.Cancelaciones.WinForms.Objects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.GuardataArchivos.FTP.BusinessLayer
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid
Imports MinetraData.v5.DataAccess
Imports DevExpress.XtraReports.UI
Imports MinetraPresentation.v5.Reports.Xtra
Imports CrystalDecisions.CrystalReports.Engine
Imports LORVAVEX.MINETRA.Satelites.DiasFestivos.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.DiasFestivos.EntityObjects
Imports DevExpress.Utils
Imports MinetraPresentation.v5.Utils
Imports DevExpress.Data.Filtering
Imports eFacturasWinForms
Imports eFacturasWinForms.Classes.EntityObjects
Imports MinetraCore.v5.DataLayer.procnasa
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Controls

Partial Public Class CancelacionCfdiForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm

    #Region " VARIABLES "

    #End Region

    #Region " METODOS / FUNCIONES "

    ''' <summary>
    ''' Loads the month's invoices, their payment complements and credit notes from every source
    ''' into one DataSet and hands it to the grid through the callback. The connection is opened
    ''' inside the Try, so an open failure reaches the Catch's message.
    ''' </summary>
    Private Sub LoadCFDIs(
        ByVal _anio As Integer,
        ByVal _mes As String,
        ByVal _mesNumero As Integer,
        _origen As String,
        _showCancelled As Boolean,
        _FieldsMaestra As CLS_gMaestraInfo.FieldNames,
        _FieldsPago As CLS_Pago.FieldNames,
        _FieldsDocto As CLS_DoctoRelacionado.FieldNames,
        _FieldsComprobante As CLS_gComprobanteInfo.FieldNames,
        _ReportInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo,
        _ReportBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL,
        _m_gMaestraBAL As CLS_gMaestraBAL,
        _PagosBAL As CLS_ComplementosPagosBAL,
        _ReportNameGenericPayments As String)

        ' Declared before the Try so the Finally block can close it whichever step fails,
        ' including the Open itself.
        Dim conn As New SqlClient.SqlConnection(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_BOOK)

        Try
            conn.Open()

            ' Times the whole load; the elapsed time is reported only on success, because that
            ' report sits inside the Try.
            Dim Stopw As New Stopwatch()
            Stopw.Start()

            'MOSTRAR LOADING
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "LOADGRID", .TableValue = Nothing})
            ' Coming after a LOADGRID that carries Nothing and empties the grid, WAITGRID clears
            ' bEnableEvents while the data source is rebuilt; the Finally sends NOWAITGRID, so the
            ' flag comes back on even after a failure.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "WAITGRID"})
            ' The splash stays up across all the loading steps, and each step changes only
            ' MssgDet; the Finally's HIDESPLASH closes it on every path.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo datos del mes seleccionado"})

            'GET DATA OF AUDITANET
            gMaestraSAT_BAL.GetDTbyMesAñoCalculado2(_mes, _anio, _showCancelled, _origen, _FieldsMaestra, conn)

            'GET DATA OF Guardata
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo datos del mes (Guardata)"})
            ' Uses the same month, year, cancelled-filter and origin arguments as the previous
            ' call. None of these loading calls' return values is kept here; the DataSet is built
            ' only from the three tables returned further down.
            gMaestraSAT_BAL.GetComprobantesGuardata(_mes, _anio, _showCancelled, _origen, _FieldsMaestra, conn)

            'GET PAGOS AUDITANET
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo los complementos de pagos"})
            ' The two payment loaders receive only the connection, with no month or year.
            gMaestraSAT_BAL.GetPagosAuditaNet(conn)

            'GET PAGOS GUARDATA
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo complementos pagos (Guardata)"})
            gMaestraSAT_BAL.GetPagosGuardata(conn)

            'GET PAGOS CANCELACIONES
            Dim dtPagos = gMaestraSAT_BAL.GetPagosCancelaciones(conn)

            'GET NOTAS DE CREDITO AUDITANET
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo notas de crédito (AuditaNet)"})
            ' The credit-note loaders take the numeric month (_mesNumero), while the invoice
            ' loaders take the month as text (_mes).
            gMaestraSAT_BAL.GetNotasCreditoAuditaNet(_anio, _mesNumero, conn)

            'GET NOTAS DE CREDITO Guardata
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo notas de crédito (Guardata)"})
            gMaestraSAT_BAL.GetNotasCreditoGuardata(_anio, _mesNumero, conn)

            'GET NOTAS DE CREDITO CANCELACIONES
            Dim dtNotasCreditos = gMaestraSAT_BAL.GetNotasCreditoCancelaciones(conn)

            ' The balances table from _m_gMaestraBAL becomes the grid's master level; payments and
            ' credit notes hang off it as details.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Obteniendo saldos"})

            'GET SALDOS
            Dim dtSaldos = _m_gMaestraBAL.GetDtTotalesCalculado(conn)


            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWSPLASH", .MssgGral = "Espere un momento porfavor...", .MssgDet = "Estableciendo origen de datos"})

            ' Builds a master-detail DataSet, so the grid can reach payments and credit notes
            ' through relations instead of through extra columns.
            Dim dsInitial As New DataSet()

            ' LOADGRID below looks the master table up by the name "gMaestra", so these names and
            ' that lookup must change together.
            dtSaldos.TableName = "gMaestra"
            dtPagos.TableName = "Pag"
            dtNotasCreditos.TableName = "DocRel"

            ' A DataTable can belong to only one DataSet, so Add throws if any of these tables
            ' already sits in another; the Catch would then show that message.
            dsInitial.Tables.Add(dtSaldos)
            dsInitial.Tables.Add(dtPagos)
            dsInitial.Tables.Add(dtNotasCreditos)

            ' createConstraints is False, so uuid need not be unique and child rows need not have
            ' a matching parent. For example, two payment rows whose UUIDDoctoRel equals one
            ' invoice's uuid appear as two detail rows under it. Each named column must exist, or
            ' the constructor throws.
            Dim Rel1 As DataRelation = New DataRelation("Pagos", dtSaldos.Columns("uuid"), dtPagos.Columns("UUIDDoctoRel"), False)
            ' The relation names "Pagos" and "Notas de Crédito" are what the grid shows as the
            ' detail level names.
            Dim Rel2 As DataRelation = New DataRelation("Notas de Crédito", dtSaldos.Columns("uuid"), dtNotasCreditos.Columns("UUIDDoctoRelNC"), False)
            dsInitial.Relations.Add(Rel1)
            dsInitial.Relations.Add(Rel2)

            ' Only the master table is sent; the grid finds the detail tables through the
            ' relations of that table's DataSet.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "LOADGRID", .TableValue = dsInitial.Tables("gMaestra")})

            Stopw.Stop()
            ' Duration() gives the absolute TimeSpan, formatted for example as "Tiempo:
            ' 00:00:04.5123456".
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "PROGRAMMESSAGE", .MssgGral = String.Format("Tiempo: {0}", Stopw.Elapsed.Duration().ToString())})

        Catch ex As Exception
            ' Any failure ends up here, an open failure included. The grid stays empty from the
            ' first LOADGRID, and SHOWMSSG puts the text in both the status bar and a message box.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "SHOWMSSG", .MssgGral = ex.Message})
        Finally
            ' Closes the connection first, then hides the splash, then turns grid events back on.
            conn.Close()
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "HIDESPLASH"})
            CallBack.FireEvent(New CLS_BackgroundResponseInfo() With {.StepCustom = "NOWAITGRID", .MssgGral = String.Empty})
        End Try

    End Sub


    ''' <summary>
    ''' Runs each step that LoadCFDIs reports. A response of Nothing and any unknown StepCustom code
    ''' are ignored.
    ''' </summary>
    Private Sub EventCallBackGral(sender As Object, e As CLS_BackgroundResponse)

        If e.Response IsNot Nothing Then

            Select Case e.Response.StepCustom

                Case "LOADGRID"
                    ' CheckAllDetails makes the expand button of a master row depend on whether
                    ' its Pagos or Notas de Crédito details hold data.
                    ImportGrid2Control1.DataSource = e.Response.TableValue
                    ImportGrid1View.OptionsDetail.SmartDetailExpandButtonMode = DetailExpandButtonMode.CheckAllDetails
                Case "WAITGRID"
                    ' bEnableEvents is the flag the form's grid handlers consult; LoadCFDIs turns
                    ' it off during a load and back on in its Finally.
                    bEnableEvents = False
                Case "NOWAITGRID"
                    bEnableEvents = True
                Case "CLEARSELECTION"
                    ' LoadCFDIs never sends CLEARSELECTION; this code clears the check-mark
                    ' selection only for other senders.
                    TempGridCheckMarkSelection.ClearSelection()
                Case "PROGRAMMESSAGE"
                    SetProgramMessage(e.Response.MssgGral)
                Case "SHOWMSSG"
                    SetProgramMessage(e.Response.MssgGral)
                    ' Unlike PROGRAMMESSAGE, this code also blocks on a modal box until the user
                    ' confirms.
                    MessageBox.Show(e.Response.MssgGral, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "SHOWSPLASH"
                    LoadingSplash.Show(e.Response.MssgGral, e.Response.MssgDet)
                Case "HIDESPLASH"
                    LoadingSplash.Hide()
                Case Else

            End Select

        End If

    End Sub

    ''' <summary>
    ''' If no general configuration comes back, the buttons are left as they are. Any ImportSource
    ''' other than NOSOURCE disables viewing XML, downloading PDF or XML, and the print format;
    ''' nothing here turns them back on.
    ''' </summary>
    Private Sub ActDesButton()

        Dim cls = New CLS_GeneralConfigBAL()
        Dim elcls = cls.GetGeneralConfig()

        If elcls IsNot Nothing Then
            If elcls.ImportSource <> CLS_GeneralConfigInfo.eImportSource.NOSOURCE Then
                VerXMLBarButtonItem.Enabled = False
                DownloadPDFBarButtonItem.Enabled = False
                DownloadXMLBarButtonItem.Enabled = False
                VerPrintFormatBarButtonItem.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the row's ID, then pulls every field from the first table row whose ID matches. If IDs
    ''' repeat, the first match wins; if none matches, indexing (0) throws. CDate and CDbl throw on
    ''' DBNull, so a null date or amount fails the whole conversion.
    ''' </summary>
    Private Function GetMaestraFromGrid(RowObject As Object) As CLS_gMaestraInfo
        Try
            Dim _cfdi = New CLS_gMaestraInfo()

            Dim row = CType(RowObject, DataRowView)
            ' Assumes the ID is the first column of the row's table; a different column order
            ' would put some other value here.
            _cfdi.ID = Convert.ToInt32(row.Row.ItemArray(0).ToString())
            ' Produces a filter such as "ID=42" for DataTable.Select.
            Dim find As String = String.Format("ID={0}", _cfdi.ID)
            _cfdi.uuid = row.Row.Table.Select(find)(0)("UUID").ToString()
            _cfdi.Serie = row.Row.Table.Select(find)(0)("Serie").ToString()
            _cfdi.Folio = row.Row.Table.Select(find)(0)("Folio").ToString()
            _cfdi.RFCEmisor = row.Row.Table.Select(find)(0)("RFCEmisor").ToString()
            _cfdi.RazonSocialEmisor = row.Row.Table.Select(find)(0)("RazonSocialEmisor").ToString()
            _cfdi.RFCReceptor = row.Row.Table.Select(find)(0)("RFCReceptor").ToString()
            _cfdi.RazonSocialReceptor = row.Row.Table.Select(find)(0)("RazonSocialReceptor").ToString()
            _cfdi.Origen = row.Row.Table.Select(find)(0)("Origen").ToString()
            _cfdi.TipoComprobante = row.Row.Table.Select(find)(0)("TipoComprobante").ToString()
            _cfdi.FechaFacturacion = CDate(row.Row.Table.Select(find)(0)("FechaFacturacion"))
            _cfdi.FechaTimbrado = CDate(row.Row.Table.Select(find)(0)("FechaTimbrado"))
            _cfdi.FormaDePago = row.Row.Table.Select(find)(0)("FormaDePago").ToString()
            _cfdi.MetodoDePago = row.Row.Table.Select(find)(0)("MetodoDePago").ToString()
            _cfdi.Moneda = row.Row.Table.Select(find)(0)("Moneda").ToString()
            _cfdi.TipoDeCambio = CDbl(row.Row.Table.Select(find)(0)("TipoCambio"))
            _cfdi.Subtotal = CDbl(row.Row.Table.Select(find)(0)("Subtotal"))
            _cfdi.Iva = CDbl(row.Row.Table.Select(find)(0)("Iva"))
            _cfdi.Total = CDbl(row.Row.Table.Select(find)(0)("Total"))
            _cfdi.Año = Convert.ToInt32(row.Row.Table.Select(find)(0)("Anio").ToString())
            _cfdi.Mes = row.Row.Table.Select(find)(0)("Mes").ToString()

            Dim _FechaPago As Date
            ' TryParse is used here alone, so a null or unparseable FechaPago leaves the default
            ' Date value instead of throwing.
            Date.TryParse(Convert.ToString(row.Row.Table.Select(find)(0)("FechaPago")), _FechaPago)
            _cfdi.FechaPago = _FechaPago

            _cfdi.ClaveNomina = row.Row.Table.Select(find)(0)("ClaveNomina").ToString()
            _cfdi.TipoNomina = row.Row.Table.Select(find)(0)("TipoNomina").ToString()
            _cfdi.PeriodicidadPago = row.Row.Table.Select(find)(0)("PeriodicidadPago").ToString()
            _cfdi.VersionCFDI = row.Row.Table.Select(find)(0)("Version").ToString()
            _cfdi.AgrupacionId = Convert.ToInt32(row.Row.Table.Select(find)(0)("AgrupacionId").ToString())
            ' Only the exact text "1" gives True; "True", "0", or an empty value from DBNull all
            ' give False. IsValid below follows the same rule.
            _cfdi.Cancelado = If(row.Row.Table.Select(find)(0)("Cancelado").ToString() = "1", True, False)
            _cfdi.Descuento = CDbl(row.Row.Table.Select(find)(0)("Descuento"))
            _cfdi.IdPDF = Convert.ToInt32(row.Row.Table.Select(find)(0)("IdPDF").ToString())
            _cfdi.ISHImporte = CDbl(row.Row.Table.Select(find)(0)("ISHImporte"))
            _cfdi.ISHPorcentaje = CDbl(row.Row.Table.Select(find)(0)("ISHPorcentaje"))
            _cfdi.IsValid = If(row.Row.Table.Select(find)(0)("IsValid").ToString() = "1", True, False)

            Return _cfdi
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Cancels one CFDI inside a single transaction. It locks the CANC and CONS series, checks
    ''' folios for CFDI 3.3, calls the configured PAC, and then re-queries the status. It takes the
    ''' next folio from CANC if the CFDI is cancelled, otherwise from CONS, and registers the result
    ''' unless EsNomima is set. Returns True only when the status query reports "CANCELADO".
    ''' </summary>
    Private Function CancelaCFDI(gMaestraInfo As CLS_gMaestraInfo, generalConfigInfo As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo, motivoCancelacionSAT As String, uuidSustitucionSAT As String, folioCancelacionInterna As String, MotivoCancelacionInterna As String, Optional EsNomima As Boolean = False) As Boolean
        Dim sqlCmnd As CLS_SqlCommandWithTransaction = Nothing
        Try

            Dim CompaniaBal = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL

            'Obtenemos la Compañía
            Dim Compania = CompaniaBal.GetCompaniaInfo()

            'Obtenemos el certificado activo
            Dim CertificadoBAL = New LORVAVEX.MINETRA.Satelites.Facturak.CLS_CertificadoBAL()
            ' The certificate in force at the current moment signs the request; each PAC branch
            ' uses either its pfx or its key and certificate bytes.
            Dim Certificado = CertificadoBAL.GetCertificadoActivo(Date.Now)

            'GET PAC CREDENTIALS
            Dim confPacBal = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_ConfiguracionPacBAL()
            Dim confPac = confPacBal.GetConfiguracionPAC()

            '-------------------------------------------------------------------------------------------------

            Dim clienteConf = New LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration

            Dim clienteEstuderInfo As LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_EstuderConfigurationInfo =
                clienteConf.GetConfig()

            Dim estuder As String = String.Empty

            ' The sender login comes from the client configuration; when that configuration is
            ' missing or the login is blank, a fixed fallback address is used.
            If clienteEstuderInfo IsNot Nothing Then
                estuder = clienteEstuderInfo.SmtpLogin
            End If

            If String.IsNullOrWhiteSpace(estuder) Then
                estuder = "facturacion@empresa.example"
            End If

            ' estuder and EmailAddress always hold the same value when they reach the PAC calls.
            Dim EmailAddress = estuder
            ' Takes the upper-cased first letter of TipoComprobante, so "ingreso" gives "I". An
            ' empty TipoComprobante makes Substring throw, and the outer Catch reports it as
            ' "CancelaCFDI: …".
            Dim serieobserver = gMaestraInfo.TipoComprobante.Substring(0, 1).ToUpper()

            '-------------------------------------------------------------------------------------------------

            Dim SerieBal = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_SerieBAL()
            ' This transaction carries the series lookups, the locks, the folio read and the
            ' registration, and is committed only after all of them.
            sqlCmnd = New CLS_SqlCommandWithTransaction(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            ' A missing CANC or CONS series stops everything before any PAC call, with a message
            ' naming that series.
            Dim foliosSerieDest = SerieBal.GetSeriesBySerieWithTransact("CANC", sqlCmnd)

            If foliosSerieDest Is Nothing Then
                Throw New Exception(String.Format("No se encontró la Serie para cancelaciones: {0}", "CANC"))
            End If

            ' Both series rows are passed to LockBookByUpdate inside the transaction before the
            ' PAC is contacted, whatever the outcome turns out to be.
            LORVAVEX.MINETRA.Satelites.Facturak.MOD_Funciones.LockBookByUpdate(LORVAVEX.MINETRA.Satelites.Facturak.DataLayer.CLS_SerieDAO.BookName.ToString(), foliosSerieDest.Id, sqlCmnd)

            foliosSerieDest = SerieBal.GetSeriesBySerieWithTransact("CONS", sqlCmnd)

            If foliosSerieDest Is Nothing Then
                Throw New Exception(String.Format("No se encontró la Serie para consultas de Estatus de cancelación: {0}", "CONS"))
            End If

            LORVAVEX.MINETRA.Satelites.Facturak.MOD_Funciones.LockBookByUpdate(LORVAVEX.MINETRA.Satelites.Facturak.DataLayer.CLS_SerieDAO.BookName.ToString(), foliosSerieDest.Id, sqlCmnd)

            'FOLIOS CONTROL
            Dim folioscontrolbal = New LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_FoliosControlBAL With {.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString}

            Dim foliosControlFacturakInfo As LORVAVEX.MINETRA.Satelites.Facturak.CLS_FoliosControlInfo

            ' The folio balance is checked only for CFDI 3.3. The check fails only when consumed
            ' exceeds purchased: 100 of 100 still passes, while 101 of 100 throws.
            If generalConfigInfo.CFDVersion = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion.VERSION_CFDI33 Then
                foliosControlFacturakInfo = folioscontrolbal.GetFoliosControl(sqlCmnd)

                If foliosControlFacturakInfo Is Nothing OrElse foliosControlFacturakInfo.FolioConsumidos > foliosControlFacturakInfo.FoliosComprados Then
                    Throw New Exception("No hay folios disponibles. Favor de verificar.")
                End If

            End If

            Dim FacturaHandler = New CFDLib.Bussines.FacturaHandler

            Dim cancelaResponse As CFDLib.Bussines.FacturaHandler.CfdiStatusInfo = Nothing

            ' These credentials are fetched for one fixed ePSECFDI member, not for
            ' generalConfigInfo.PSECFDI, and only the last Case uses them.
            Dim pacCredentials = LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_PAC_BAL.GetPacCredentials(LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.INVOICEONE)

            Try

                ' A PSECFDI value with no Case leaves cancelaResponse as Nothing. Reading its
                ' EstatusCancelacion further down then throws, and the outer Catch reports that
                ' failure.
                Select Case generalConfigInfo.PSECFDI

                    Case LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.EDICOM, LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.EDICOM_NOMINA

                        ' This branch authenticates with the user name and password from
                        ' generalConfigInfo, and signs with the pfx file.
                        cancelaResponse = FacturaHandler.EdicomCancelaCFDI(generalConfigInfo.CFDIEnProduccion, generalConfigInfo.UserName,
                                                                    generalConfigInfo.Password, gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor,
                                                                    gMaestraInfo.uuid, gMaestraInfo.Total, Certificado.PfxFile, Certificado.PfxPassword,
                                                                           motivoCancelacionSAT, uuidSustitucionSAT)

                    Case LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.COMERCIODIGITAL

                        If generalConfigInfo.CFDVersion = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion.VERSION_CFDI33 Then

                            ' Builds the endpoint from the CFDI version; for example, Version
                            ' "3.3" gives "cfdi3.3".
                            Dim EndPoint = String.Format("cfdi{0}", gMaestraInfo.Version)

                            ' Sends the key and the certificate as Base64 text, together with the
                            ' sender login and the first-letter code from serieobserver.
                            cancelaResponse = FacturaHandler.ComercioDigitalCancelaCFDI33(generalConfigInfo.CFDIEnProduccion,
                                                                                                  confPac.Usuario, confPac.Password,
                                                                                                  EndPoint,
                                                                                            gMaestraInfo.RFCEmisor,
                                                                                            gMaestraInfo.uuid,
                                                                                            Certificado.Password,
                                                                                            Convert.ToBase64String(Certificado.KeyFileBytes),
                                                                                            Convert.ToBase64String(Certificado.CetificateFileBytes),
                                                                                                                                  estuder,
                                                                                        EmailAddress,
                                                                                                            gMaestraInfo.RFCReceptor, gMaestraInfo.Total, serieobserver)

                        Else
                            ' For versions other than 3.3, this branch uses the same confPac
                            ' credentials but signs with the pfx file, as the other branches do.
                            cancelaResponse = FacturaHandler.InvoiceOneCancelaCFDI(generalConfigInfo.CFDIEnProduccion,
                                                  confPac.Usuario, confPac.Password, gMaestraInfo.RFCEmisor,
                                           gMaestraInfo.RFCReceptor, gMaestraInfo.Total,
                                           gMaestraInfo.uuid, Certificado.PfxFile, Certificado.PfxPassword, motivoCancelacionSAT, uuidSustitucionSAT)

                        End If
                    Case LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.KONESH, LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.KRFI, LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.PACBOOK_NOMINA, LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.INVOICEONE
                        cancelaResponse = FacturaHandler.InvoiceOneCancelaCFDI(generalConfigInfo.CFDIEnProduccion, pacCredentials.Username, pacCredentials.Password, gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total, gMaestraInfo.uuid, Certificado.PfxFile, Certificado.PfxPassword, motivoCancelacionSAT, uuidSustitucionSAT)

                End Select

            Catch ex As Exception
                ' Every PAC failure is prefixed "PAC: ", and the repeated method-name prefix is
                ' stripped from the message.
                Throw New Exception(String.Format("PAC: {0}", ex.Message.Replace("InvoiceOneCancelaCFDI: InvoiceOneCancelaCFDI: ", "")))
            End Try


            ' The status is queried whether or not the PAC returned a response; when it returns a
            ' result, its values override the PAC's own status fields.
            Dim CfdiStatusInfo = LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_ComprobanteBAL.GetCfdiStatus(gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.Total, gMaestraInfo.uuid)

            If cancelaResponse IsNot Nothing Then

                Logs(gMaestraInfo.uuid, String.Format("Proceso Cancelacion:PAC: {0} Fecha: {1} Estatus: {2} CodigoEstatus: {3}: EstatusCancelación: {4}, EsCancelable: {5} Acuse: {6}", cancelaResponse.PAC, cancelaResponse.Fecha, cancelaResponse.Estatus, cancelaResponse.CodigoEstatus, cancelaResponse.EstatusCancelacion, cancelaResponse.EsCancelable, cancelaResponse.AcuseXml))

                ' The acknowledgement is saved when one is present. A failure while saving it is
                ' only logged and does not stop the cancellation.
                If Not String.IsNullOrWhiteSpace(cancelaResponse.AcuseXml) Then
                    gMaestraInfo.AcuseCancelado = cancelaResponse.AcuseXml

                    Try
                        gMaestraSAT_BAL.ActualizarAcuseSolicitudCancelacion(gMaestraInfo)
                    Catch ex As Exception
                        Logs(gMaestraInfo.uuid, String.Format("Guardando Acuse: {0}", ex.Message))
                    End Try

                End If

                If CfdiStatusInfo IsNot Nothing Then
                    ' From here on, the status query's code, cancelability, state and cancellation
                    ' status replace what the PAC reported.
                    cancelaResponse.CodigoEstatus = CfdiStatusInfo.CodigoEstatus
                    cancelaResponse.EsCancelable = CfdiStatusInfo.EsCancelable
                    cancelaResponse.Estatus = CfdiStatusInfo.Estado
                    cancelaResponse.EstatusCancelacion = CfdiStatusInfo.EstatusCancelacion
                End If

            End If

            ' Starts as cancelable. Only the "cancelable within term with acceptance" case can
            ' make it False, and only then when the reason is not "01" or no substitution UUID is
            ' given. For example, reason "02" gives False.
            Dim ComprobanteEsCancelable As Boolean = True

            If CfdiStatusInfo IsNot Nothing Then
                Dim esCancelable As LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEsCancelable =
                    LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEnumEsCancelable(CfdiStatusInfo.EsCancelable)

                Select Case esCancelable

                    Case (LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEsCancelable.CancelableEnPlazoConAceptacion)

                        Try
                            Select Case esCancelable

                                Case (LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEsCancelable.CancelableEnPlazoConAceptacion)
                                    ComprobanteEsCancelable = (motivoCancelacionSAT = "01" And Not String.IsNullOrWhiteSpace(uuidSustitucionSAT))

                            End Select
                        Catch ex As Exception
                            Throw New Exception(String.Format("PAC: Consulta de Estatus: {0}", ex.Message.Replace("InvoiceOneConsultaCFDI:", "")))
                        End Try

                End Select

                ' The status fields of gMaestraInfo are updated only when a status query result
                ' exists.
                setgMaestraInfoEstatusCancelacion(gMaestraInfo, cancelaResponse, generalConfigInfo.PSECFDI)

            End If

            ' Reads the cancellation status after the override above, so the status query's value
            ' wins whenever it returned something.
            Dim _EstatusCancelacion As LORVAVEX.MINETRA.Satelites.Facturak.CLS_ComprobanteInfo.eEstatusCancelacion =
                LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI.GetEnumEstatusCancelacion(cancelaResponse.EstatusCancelacion)

            Dim NextFolio As Long

            ' A cancelled CFDI takes its folio from the CANC series; any other status takes it
            ' from CONS. Both were locked earlier.
            If Convert.ToBoolean(LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.CLS_CancelacionCFDI.IsCancelled(_EstatusCancelacion)) Then
                foliosSerieDest = SerieBal.GetSerieFolio("CANC", "0", sqlCmnd, False)
                NextFolio = foliosSerieDest.NextFolio
                Dim PAC As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI = generalConfigInfo.PSECFDI
                [Enum].TryParse(Of LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI)(cancelaResponse.PAC, PAC)
            Else
                foliosSerieDest = SerieBal.GetSerieFolio("CONS", "0", sqlCmnd, False)
                NextFolio = foliosSerieDest.NextFolio
            End If

            ' For nómina nothing is registered, but the transaction is still committed, which ends
            ' it without recording the folio.
            If Not EsNomima Then

                Dim pac_aux As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI =
                    generalConfigInfo.PSECFDI

                ' Registers using the configured PAC from generalConfigInfo, together with the
                ' chosen series, its next folio, and both the SAT and the internal reasons.
                RegistrarCancelacionPendiente(gMaestraInfo, _EstatusCancelacion, pac_aux,
                                          estuder, EmailAddress, serieobserver, cancelaResponse,
                                          foliosSerieDest, NextFolio, motivoCancelacionSAT, uuidSustitucionSAT, folioCancelacionInterna, MotivoCancelacionInterna)
            End If

            ' Setting sqlCmnd to Nothing after the commit makes the Catch skip the rollback and
            ' the Finally skip a second Dispose.
            sqlCmnd.CommitTransaction()
            sqlCmnd.Dispose()
            sqlCmnd = Nothing

            ' This check runs after the commit, so the registration stays saved. The exception
            ' reaches the outer Catch and comes out as "CancelaCFDI: El comprobante …".
            If Not ComprobanteEsCancelable Then
                Throw New Exception(String.Format("El comprobante Serie: {0} Folio: {1} No es cancelable. Primero cancele los documentos relacionados.", gMaestraInfo.Serie, gMaestraInfo.Folio))
            End If

            ' A cancellation still waiting for acceptance returns False even though it was
            ' registered. The state comparison ignores case.
            Return (CfdiStatusInfo IsNot Nothing AndAlso CfdiStatusInfo.Estado.ToUpper() = "CANCELADO")

        Catch ex As Exception

            ' Any failure before the commit undoes the series locks and the registration.
            If sqlCmnd IsNot Nothing Then
                sqlCmnd.RollBackTransaction()
            End If

            ' Any message that contains "312" anywhere gets the "UUID Inválido:" prefix instead;
            ' for example, "PAC: …312…" becomes "UUID Inválido: PAC: …312…".
            If ex.Message.Contains("312") Then
                Throw New Exception(String.Format("UUID Inválido: {0}", ex.Message.Replace("InvoiceOneCancelaCFDI: InvoiceOneCancelaCFDI: ", "")))
            Else
                Throw New Exception(String.Format("CancelaCFDI: {0}", ex.Message))
            End If

        Finally
            ' Reached with a live command only on the failure path, after the rollback.
            If sqlCmnd IsNot Nothing Then
                sqlCmnd.Dispose()
            End If
        End Try
    End Function


    #End Region

End Class
