' Handles ribbon commands and grid row coloring for the CFDI cancellation form. The PDF download
' handler takes the checked rows from TempGridCheckMarkSelection and asks for a destination
' folder. For each row it either writes a stored PDF attachment or exports one of two Crystal
' reports, both loaded once before the loop and released in a Finally afterwards. The
' bEnableEvents flag is cleared on entry to the download and Excel handlers and restored in their
' Finally blocks, so a click while one is running is ignored. Three RowStyle handlers paint
' cancelled rows salmon in the main, payments and credit-note views, and the main view uses an
' orange tint for cancelled rows whose status is "En proceso".
Imports DevExpress.XtraEditors.Repository

Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Imports LORVAVEX.MINETRA.Satelites.AuditaNET.Core.BusinessLayer

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects


Imports LORVAVEX.PROCNASA.BusinessLayer


Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.MINETRA.WinForms.eBook

Partial Public Class CancelacionCfdiForm
    Inherits LORVAVEX.MINETRA.WinForms.eBookGeneralRibbonForm


    ''' <summary>
    ''' Exports one PDF per checked row into a single folder chosen by the user. If the dialog is
    ''' cancelled, the folder stays empty, so nothing is exported and no message appears.
    ''' </summary>
    Private Sub DownloadPDFBarButtonItem_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles DownloadPDFBarButtonItem.ItemClick
        ' A click that arrives while bEnableEvents is False does nothing, and no message is shown.
        If bEnableEvents Then
            bEnableEvents = False
            Cursor.Current = Cursors.WaitCursor


            Try
                Dim mensaje As String = ""

                ' With no selection object or zero checked rows, control falls through to the
                ' outer Finally without any message.
                If (Not TempGridCheckMarkSelection Is Nothing) AndAlso TempGridCheckMarkSelection.SelectedCount > 0 Then
                    Dim strSaveToFolder As String = ""

                    Dim saveFileDialog1 As New SaveFileDialog()
                    ' The dialog is only used to pick a folder: the typed file name is discarded
                    ' and its directory is kept, so choosing C:\Out\Save Here yields C:\Out.
                    saveFileDialog1.FileName = "Save Here"
                    If saveFileDialog1.ShowDialog() = DialogResult.OK Then
                        strSaveToFolder = IO.Path.GetDirectoryName(saveFileDialog1.FileName)
                    End If

                    If Not String.IsNullOrEmpty(strSaveToFolder) Then
                        ' The wait form is shown only if it is not already visible. It is closed
                        ' after the loop and again in the outer Finally, and each close is guarded
                        ' by IsSplashFormVisible.
                        If Not splashScreenManager1.IsSplashFormVisible Then
                            splashScreenManager1.ShowWaitForm()
                            splashScreenManager1.SetWaitFormCaption("Exportando PDF")
                            splashScreenManager1.SetWaitFormDescription("...")
                        End If

                        Dim cfdiBAL As New CLS_gMaestraSAT_BAL

                        Dim reportBAL As New CLS_ReportBAL
                        ' Both report templates are resolved and loaded once, before the loop.
                        ' Every row then reuses the same two ReportDocument objects, changing only
                        ' the @gMaestraIds parameter.
                        Dim gReportInfo As CLS_ReportInfo = reportBAL.GetReport(ReportNameComprobante)
                        Dim gReportInfo_Recibo As CLS_ReportInfo = reportBAL.GetReport(ReportNameRecibo)
                        Dim RPTAbsoluteFilePath_Recibo = reportBAL.GetRPTFilePath(IO.Path.Combine(Application.StartupPath, "RPT"), gReportInfo_Recibo.Id)
                        Dim RPTAbsoluteFilePath = reportBAL.GetRPTFilePath(IO.Path.Combine(Application.StartupPath, "RPT"), gReportInfo.Id)

                        Dim cryRpt_Recibo As ReportDocument = CLS_Report.LoadRPT(RPTAbsoluteFilePath_Recibo, Nothing)
                        Dim cryRpt As ReportDocument = CLS_Report.LoadRPT(RPTAbsoluteFilePath, Nothing)

                        ' The inner Try makes sure both reports are closed and disposed even if a
                        ' row fails. The exception then reaches the outer Catch, which means the
                        ' remaining rows are not processed.
                        Try
                        For i = 0 To TempGridCheckMarkSelection.SelectedCount - 1
                            ' Progress shows a one-based position; for example, the third of five
                            ' rows reads "3 de 5".
                            splashScreenManager1.SetWaitFormDescription(String.Format("{0} de {1}", i + 1, TempGridCheckMarkSelection.SelectedCount))
                            Dim gMaestraInfo As CLS_gMaestraInfo = GetMaestraFromGrid(TempGridCheckMarkSelection.GetSelectedRow(i))

                            ' The file name comes from m_gMaestraBAL using OutputNameFormat, with
                            ' a .PDF extension appended.
                            Dim sFileName As String = String.Format("{0}.PDF", m_gMaestraBAL.GetMaestraOutputFileName(gMaestraInfo, OutputNameFormat))

                            Dim strFullPath = IO.Path.Combine(strSaveToFolder, sFileName)

                            'inicia
                            Dim QRCodeView As Integer
                            Dim gComprobanteInfo As CLS_gComprobanteInfo
                            Dim qr_bal As New CLS_QRCodeBAL

                            ' The same QRCodeView value and record ID are passed here and to
                            ' DeleteQRCode after the export, which pairs the insert with its
                            ' removal once the row's PDF has been produced. The QR code is built
                            ' only when the comprobante record is found.
                            QRCodeView = 99
                            gComprobanteInfo = New CLS_gComproanteSAT_BAL().GetEntityObject(gMaestraInfo.ID)
                            If gComprobanteInfo IsNot Nothing Then
                                qr_bal.BuildAndInsertQRCode(QRCodeView, gMaestraInfo.ID, gMaestraInfo.Total, gMaestraInfo.TipoDeCambio, gMaestraInfo.VersionCFDI, gComprobanteInfo.SelloCFD, gMaestraInfo.RFCEmisor, gMaestraInfo.RFCReceptor, gMaestraInfo.uuid, 2)
                            End If
                            'Termina

                            If gMaestraInfo.IdPDF > 0 Then
                                ' A positive IdPDF means a stored PDF exists, so its bytes are
                                ' written directly and no report is run. If the attachment is
                                ' missing or has Id 0, no file is written for that row and nothing
                                ' is logged.
                                Dim FileAttachInfo As New CLS_FileAttachInfo
                                Dim FileAttachBAL As New CLS_FileAttach
                                FileAttachInfo = FileAttachBAL.GetFileAttach(gMaestraInfo.IdPDF, True)
                                If FileAttachInfo IsNot Nothing Then
                                    If FileAttachInfo.Id > 0 Then
                                        LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.WriteFile(strFullPath, FileAttachInfo.FileData)
                                        ' Only the attachment path writes a bitacora entry; the
                                        ' report export path does not.
                                        CLS_BitacoraBAL.PushBitacora("Descargas de PDF", String.Format("{0}{1}.xml", gMaestraInfo.Serie, gMaestraInfo.Folio), "", 0, "Descarga OK", gMaestraInfo.TipoComprobante, "")
                                    End If
                                End If
                            Else
                                Dim cryRptEx As ReportDocument
                                ' Payroll receipts are matched by exact Origen text after
                                ' trimming, using a case-sensitive comparison. Any other origin
                                ' uses the general voucher report.
                                If String.Equals(gMaestraInfo.Origen.Trim(), "Recibos de Nómina".Trim()) Then
                                    cryRptEx = cryRpt_Recibo
                                Else
                                    cryRptEx = cryRpt
                                End If

                                ' Each export is driven by a single record ID, passed to the
                                ' report as text.
                                cryRptEx.SetParameterValue("@gMaestraIds", gMaestraInfo.ID.ToString())
                                cryRptEx.ExportToDisk(ExportFormatType.PortableDocFormat, strFullPath)
                            End If


                            ' This runs for both branches, including rows where no QR code was
                            ' built because the comprobante record was missing.
                            qr_bal.DeleteQRCode(QRCodeView, gMaestraInfo.ID)


                        Next i

                        Finally
                            cryRpt_Recibo.Close()
                            cryRpt_Recibo.Dispose()
                            cryRpt_Recibo = Nothing

                            cryRpt.Close()
                            cryRpt.Dispose()
                            cryRpt = Nothing
                        End Try

                        If splashScreenManager1.IsSplashFormVisible Then
                            splashScreenManager1.CloseWaitForm()
                        End If

                        ' The success message appears only when the loop finishes, because any
                        ' exception skips it and goes to the Catch.
                        If Not String.IsNullOrEmpty(mensaje) Then
                            Throw New Exception(mensaje)
                        Else
                            MessageBox.Show("Archivos descargados correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any failure, including one from a single row, shows the message plus the stack
                ' trace. Files already written for earlier rows stay in the folder.
                MessageBox.Show(ex.Message & Chr(10) & ex.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                ' Restores event handling and the cursor and closes any remaining wait form,
                ' whether the export succeeded, failed or was cancelled.
                bEnableEvents = True
                Cursor = Cursors.Default
                If splashScreenManager1.IsSplashFormVisible Then
                    splashScreenManager1.CloseWaitForm()
                End If
            End Try

        End If
    End Sub

    Private Sub FilterBarButtonItem_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles FilterBarButtonItem.ItemClick
        ' Toggles the auto-filter row of the main grid view on each click.
        ImportGrid1View.OptionsView.ShowAutoFilterRow = Not ImportGrid1View.OptionsView.ShowAutoFilterRow
    End Sub

    Private Sub SearchBarButtonItem_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles SearchBarButtonItem.ItemClick
        ' The same button shows or hides the find panel depending on whether it is currently
        ' visible.
        If ImportGrid1View.IsFindPanelVisible Then
            ImportGrid1View.HideFindPanel()
        Else
            ImportGrid1View.ShowFindPanel()
        End If
    End Sub


    ''' <summary>
    ''' Exports ImportGrid2Control1 through CLS_Excel. Errors are reported with the handler name
    ''' prefixed, and the flag is restored either way.
    ''' </summary>
    Private Sub ExportExcelBarButtonItem_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles ExportExcelBarButtonItem.ItemClick
        If bEnableEvents Then
            bEnableEvents = False
            Try
                CLS_Excel.ExportAndOpenExcelFile(ImportGrid2Control1)

            Catch ex As Exception
                MessageBox.Show(String.Format("ExportExcelbarButtonItem_ItemClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Finally
                bEnableEvents = True
            End Try
        End If
    End Sub



    ''' <summary>
    ''' Only data rows are styled, since negative handles belong to group and special rows, and only
    ''' those whose Cancelado cell is true.
    ''' </summary>
    Private Sub ImportGrid1View_RowStyle(sender As Object, e As RowStyleEventArgs) Handles ImportGrid1View.RowStyle

        If e.RowHandle >= 0 Then
            ' Convert.ToBoolean turns a Nothing cell into False, so such rows keep the default
            ' colors.
            Dim Cancelado As Boolean = Convert.ToBoolean(ImportGrid1View.GetRowCellValue(e.RowHandle, ImportGrid1View.Columns("Cancelado")))
            If Cancelado Then
                ' The double negation reduces to this: paint salmon when the status equals any of
                ' the five listed states, or when IsCancelledGridColumn is true. A cancelled row
                ' with any other status and IsCancelled false keeps the default colors.
                If Not (Not Object.Equals("Cancelado sin aceptación", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn)) AndAlso
                    Not Object.Equals("Cancelado con aceptación", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn)) AndAlso
                    Not Object.Equals("Cancelado", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn)) AndAlso
                    Not Object.Equals("Aceptación cancelación", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn)) AndAlso
                    Not Object.Equals("Plazo vencido", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn))) OrElse
                    Convert.ToBoolean(ImportGrid1View.GetRowCellValue(e.RowHandle, IsCancelledGridColumn)) Then
                    e.Appearance.BackColor = Color.Salmon
                    e.Appearance.BackColor2 = Color.SeaShell
                End If

                ' This is checked after the salmon rule, so an "En proceso" status overrides it
                ' with orange. Both rules apply only when Cancelado is true.
                If Object.Equals("En proceso", ImportGrid1View.GetRowCellValue(e.RowHandle, EstatusCancelaciongridColumn)) Then
                    e.Appearance.BackColor = System.Drawing.Color.FromArgb(255, 200, 100)
                    e.Appearance.BackColor2 = Color.LightYellow
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the main view, payment rows are painted solely on their own cancelled flag, read
    ''' through the view that raised the event.
    ''' </summary>
    Private Sub PagosGridView_RowStyle(sender As Object, e As RowStyleEventArgs) Handles PagosGridView.RowStyle
        Dim view As GridView = CType(sender, GridView)
        If e.RowHandle >= 0 Then
            Dim Cancelado_pago As Boolean = Convert.ToBoolean(view.GetRowCellValue(e.RowHandle, Me.CanceladoPagoGridColumn))
            If Cancelado_pago Then
                e.Appearance.BackColor = Color.Salmon
                e.Appearance.BackColor2 = Color.SeaShell
            End If
        End If
    End Sub

    ''' <summary>
    ''' Credit-note rows follow the same rule as payments, using CanceladoNCGridColumn as the only
    ''' condition.
    ''' </summary>
    Private Sub NotasDeCreditoGridView_RowStyle(sender As Object, e As RowStyleEventArgs) Handles NotasDeCreditoGridView.RowStyle
        Dim view As GridView = CType(sender, GridView)
        If e.RowHandle >= 0 Then
            Dim Cancelado_NC As Boolean = Convert.ToBoolean(view.GetRowCellValue(e.RowHandle, Me.CanceladoNCGridColumn))
            If Cancelado_NC Then
                e.Appearance.BackColor = Color.Salmon
                e.Appearance.BackColor2 = Color.SeaShell
            End If
        End If
    End Sub


End Class
